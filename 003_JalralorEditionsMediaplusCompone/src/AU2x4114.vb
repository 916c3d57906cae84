' Runs one graded PowerPoint exercise through the plugin's phases. PreInit checks the application
' and saves user settings. Init copies the exercise file into the template folder and opens it,
' InitComplete resets and saves it, PreTest validates it, Test scores slide 2, and TestComplete
' restores settings, closes files and cleans custom dictionaries. The settings kept in
' pioUserParameters are the shared state, so PreInit must run before Init and TestComplete. A
' WindowsApplicationException passes through unchanged; any other exception is wrapped with this
' phase's number from enuExceptionNumber, logged with Trace.TraceError and rethrown.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports System.Environment
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry

Friend Class AU2x4114
    Inherits V1.AssignedUnit.Manager

#Region "Constantes"


    ''' <summary>
    ''' One error number per phase or helper, set on the WindowsApplicationException that wraps any
    ''' other exception caught there; the values run consecutively from 2031399 to 2031408.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4114_PreInit_Error = 2031399
        AU2x4114_Init_Error = 2031400
        AU2x4114_InitComplete_Error = 2031401
        AU2x4114_PreTest_Error = 2031402
        AU2x4114_Test_Error = 2031403
        AU2x4114_TestComplete_Error = 2031404
        AU2x4114_FindWord_Error = 2031405
        AU2x4114_RestoreDictionnaries_Error = 2031406
        AU2x4114_GetDicRegistryValues_Error = 2031407
        AU2x4114_DeleteDicoWords_Error = 2031408
    End Enum

#End Region

#Region "RegistryValues"

    ''' <summary>
    ''' Snapshot of one value under the custom dictionaries registry key; RestoreDictionnaries reads
    ''' only Value, which it appends to the UProof folder path to locate a dictionary file.
    ''' </summary>
    Private Class RegistryValue
        ''' <summary>
        ''' RegistryValue
        ''' </summary>
        ''' <remarks></remarks>

        Private pieType As RegistryValueKind
        Private pisName As String
        Private pioValue As Object

        Public Sub New(ByVal name As String, ByVal type As RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As RegistryValueKind
            Get
                Return pieType
            End Get
            Set(ByVal value As RegistryValueKind)
                pieType = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return pisName
            End Get
            Set(ByVal value As String)
                pisName = value
            End Set
        End Property
        Public Property Value() As Object
            Get
                Return pioValue
            End Get
            Set(ByVal value As Object)
                pioValue = value
            End Set
        End Property
    End Class

#End Region

#Region "Variables"

    ''' <summary>
    ''' User settings captured by SaveParamApplication in PreInit; Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands them to
    ''' RestoreParamPresentation and RestoreParamApplication. The field stays unset when PreInit
    ''' returns early on a non-Ok check.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

#Region "Accessors"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Folder locations for the exercise: Init copies from SourceFilePath into
    ''' FullTemplatePath(Resources), and PreTest and TestComplete rebuild that same template path to
    ''' find and close the copy.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Checks that the application is installed, empties the template folder, checks that no dialog
    ''' box is open, runs the common setup and saves the user settings. A non-Ok state from either
    ''' check is returned before any later step runs.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim oReadyState As ReadyState
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If
            ' Clearing comes after the install check but before the dialog check, so a PreInit
            ' that stops at the dialog check has already emptied the folder.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If


            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Only reached when both checks are Ok; these settings are the ones TestComplete later
            ' restores.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_PreInit_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class result becomes the phase result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise source file into the template folder under its destination name, opens
    ''' that copy in PowerPoint and records the presentation settings.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
            ' The destination name from File_DestinationName_1 is reused below and in PreTest to
            ' build the full path to the copy, so all three must agree.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' The Presentations.Open arguments are the file name, ReadOnly false, Untitled false
            ' and WithWindow true, so the copy opens editable under its own name in a visible
            ' window; GetFullPath makes the combined path absolute.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the copy is open; TestComplete restores these settings with
            ' RestoreParamPresentation before closing the working file.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_Init_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oException
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Acts only when PowerPoint has at least one open presentation; with none it skips straight to
    ''' the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Works on ActivePresentation, which after Init is the copy just opened.
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                My.Component.InitComplete.CommonTasks(oPresentation)

                My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal
                My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()
                ' ExecuteMso runs PowerPoint's built-in FileSave command on the active
                ' presentation, after the view is switched to normal and the selection cleared.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            End If

        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_InitComplete_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks that PowerPoint is ready and that the exercise copy is open, active, tagged and has
    ''' acceptable slides before Test may run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim oReadyState As ReadyState
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' The path is built exactly as in Init, template folder plus File_DestinationName_1,
            ' so the lookup targets the copy Init opened.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullTemplatePath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Every check must return Ok before Test runs, and the first failure is
            ' returned as is.
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_PreTest_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oException
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the active presentation by counting, over every text-bearing shape on slide 2, the
    ''' matches of two wrong words and two correct words taken from resources. A fresh Result
    ''' receives the score and an HTML message, and the returned ReadyState is Ok whatever the
    ''' score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState

        Dim oCommon As New Tools.Common
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim correctWord1Number As Integer
        Dim correctWord2Number As Integer
        Dim wrongWord1Number As Integer
        Dim wrongWord2Number As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        result = New AssignedUnit.Result()
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            ' Slides and Shapes are 1-based PowerPoint collections, so Item(2) is the second slide
            ' and the loop visits each of its shapes; the counts are summed across shapes.
            For i As Integer = 1 To oPresentation.Slides.Item(2).Shapes.Count
                ' TextFrame is only read for shapes that report msoTrue; others add nothing to any
                ' count.
                If oPresentation.Slides.Item(2).Shapes.Item(i).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then
                    wrongWord1Number += oCommon.FindText(oPresentation.Slides.Item(2).Shapes.Item(i).TextFrame.TextRange, Me.Resources.GetStringValue("Var_WrongWord1"), False)
                    wrongWord2Number += oCommon.FindText(oPresentation.Slides.Item(2).Shapes.Item(i).TextFrame.TextRange, Me.Resources.GetStringValue("Var_WrongWord2"), False)
                    correctWord1Number += oCommon.FindText(oPresentation.Slides.Item(2).Shapes.Item(i).TextFrame.TextRange, Me.Resources.GetStringValue("Var_CorrectWord1"), False)
                    correctWord2Number += oCommon.FindText(oPresentation.Slides.Item(2).Shapes.Item(i).TextFrame.TextRange, Me.Resources.GetStringValue("Var_CorrectWord2"), False)
                End If
            Next

            ' Any wrong word outweighs the correct ones: counts wrong1=1, wrong2=0, correct1=3,
            ' correct2=2 still give score 0 with Html_Response_A.
            If wrongWord1Number > 0 Or wrongWord2Number > 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Response B applies only once both wrong words are gone but Var_CorrectWord1 or
            ' Var_CorrectWord2 is not found, for example when the words were removed without
            ' the correct one being kept.
            If correctWord1Number = 0 Or correctWord2Number = 0 Then
                ' Example: wrong counts 0 and 0 with correct1=2 and correct2=0 end here with score
                ' 0.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks need both wrong counts at 0 and both correct counts at least 1, e.g. 0,
            ' 0, 1, 2 gives 100 with the HtmlWellDone message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_Test_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oException
        Finally
            oPresentation = Nothing
            oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Undoes the exercise: restores settings, closes the working copy and other files, cleans the
    ''' custom dictionaries, then calls QuitAppForHiddenPresentation. Each close step that returns
    ''' non-Ok stops the phase and returns that state.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim oReadyState As ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, files in the working folder are still closed. If that close
                ' fails, its state is returned instead of the original one.
                If oReadyState.readyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyStateClose.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oReadyStateClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings saved in Init are restored while the working file is still
            ' open; application settings saved in PreInit are restored only after the other files
            ' are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If


            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A non-Ok state here returns before the dictionaries are cleaned.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.readyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Dictionary cleanup runs only when every earlier close step returned Ok.
            RestoreDictionnaries()

            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_TestComplete_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Reads the current user's Office custom dictionary registrations and removes Var_WrongWord1
    ''' and Var_WrongWord2, the same words Test penalizes, from each registered dictionary file.
    ''' </summary>
    Private Sub RestoreDictionnaries()
        'Suppresion des mots du dictionnaire
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        Dim oRegistryValueList As New List(Of RegistryValue)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "RestoreDictionnaries")
        Try

            ' Opened read-only; when the key does not exist OpenSubKey gives Nothing and no
            ' dictionary is touched.
            oRegistryKey = CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", False)
            If oRegistryKey IsNot Nothing Then
                oRegistryValueList = GetDicRegistryValues(oRegistryKey)
                For Each oRegistryValue As RegistryValue In oRegistryValueList
                    ' Each value's data is appended to the roaming ApplicationData folder plus
                    ' \Microsoft\UProof\; a file that does not exist at that path is skipped by
                    ' DeleteDicoWords.
                    DeleteDicoWords(GetFolderPath(SpecialFolder.ApplicationData) + "\Microsoft\UProof\" + oRegistryValue.Value.ToString(), Me.Resources.GetStringValue("Var_WrongWord1"), Me.Resources.GetStringValue("Var_WrongWord2"))
                Next
                oRegistryKey.Close()
            End If

        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreDictionnaries")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la fonction RestoreDictionnaries", ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_RestoreDictionnaries_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreDictionnaries")
            Throw oException
        Finally
            ' The key is closed here on every path, including when a helper throws.
            If oRegistryKey IsNot Nothing Then oRegistryKey.Close()
            oRegistryKey = Nothing
            oRegistryValueList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreDictionnaries")
    End Sub

    ''' <summary>
    ''' Copies every value under regKey into a RegistryValue with its name, kind and data, in the
    ''' order GetValueNames returns them; a key without values gives an empty list.
    ''' </summary>
    Private Function GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey) As List(Of RegistryValue)

        Dim oReturnList As New List(Of RegistryValue)
        Dim sErrorString As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString(), "GetDicRegistryValues")

        Try

            For Each value As String In regKey.GetValueNames()
                oReturnList.Add(New RegistryValue(value, regKey.GetValueKind(value), regKey.GetValue(value)))
            Next

            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues", "oReturnList")
            Return oReturnList

        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_GetDicRegistryValues_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetDicRegistryValues")
            Throw oException
        End Try

    End Function

    ''' <summary>
    ''' Removes each given word from a UTF-16 dictionary file in place by string replacement; a
    ''' missing file is left alone and nothing is created.
    ''' </summary>
    Private Sub DeleteDicoWords(ByVal FileDico As String, ByVal ParamArray WordsToDelete() As String)

        Dim oStreamReader As System.IO.StreamReader = Nothing
        Dim oStreamWriter As System.IO.StreamWriter = Nothing
        Dim errChaine As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString(), "DeleteDicoWords")
        Try
            'lecture du fichier contenant les mots binomes
            If System.IO.File.Exists(FileDico) = False Then
                Return
            End If
            ' Read and later written with Encoding.Unicode, UTF-16 little-endian, so the rewritten
            ' file keeps the same encoding.
            oStreamReader = New StreamReader(FileDico, System.Text.Encoding.Unicode)
            errChaine = oStreamReader.ReadToEnd
            oStreamReader.Close()
            'nettoyage du dico
            errChaine.Replace(Chr(10), "")

            For i As Integer = 0 To WordsToDelete.Length - 1
                ' Only an occurrence followed by a carriage return is removed, together with that
                ' Chr(13); matching is case-sensitive. With content "alpha" CR LF "beta" CR LF and
                ' word "beta", the result is "alpha" CR LF LF, the line feed after beta remaining.
                errChaine = errChaine.Replace(WordsToDelete(i) & Chr(13), "")
            Next

            ' Append is False, so the file is overwritten with the cleaned text.
            oStreamWriter = New System.IO.StreamWriter(FileDico, False, System.Text.Encoding.Unicode)
            oStreamWriter.Write(errChaine)
            oStreamWriter.Close()
        Catch oException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "DeleteDicoWords")
            Throw
        Catch ex As Exception

            Dim oException As Common.Exceptions.WindowsApplicationException
            oException = New WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " + Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4114_DeleteDicoWords_Error
            Trace.TraceError("Error : " + oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "DeleteDicoWords")
            Throw oException
        Finally
            oStreamReader = Nothing
            errChaine = Nothing
            oStreamWriter = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "DeleteDicoWords")
    End Sub
#End Region

End Class
