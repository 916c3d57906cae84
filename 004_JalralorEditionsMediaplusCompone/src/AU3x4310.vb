#Region "Imports"
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Microsoft.Win32
#End Region

Friend Class AU3x4310
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables"
    ''' <summary>
    ''' UserParameters
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Snapshot of one registry value: its name, kind and data, which is enough to write it
    ''' back with SetValue.
    ''' </summary>
    Private Class RegistryValue
        Public Sub New(ByVal newName As String, ByVal newType As RegistryValueKind, ByVal newValue As Object)
            Me.Name = newName
            Me.Type = newType
            Me.Value = newValue
        End Sub
        'type of the registry key
        Private pieType As RegistryValueKind
        Public Property Type() As RegistryValueKind
            Get
                Return pieType
            End Get
            Set(ByVal value As RegistryValueKind)
                pieType = value
            End Set
        End Property
        'Name of the registry key
        Private pisName As String
        Public Property Name() As String
            Get
                Return pisName
            End Get
            Set(ByVal value As String)
                pisName = value
            End Set
        End Property
        'Value of the registry key
        Private pioValue As Object
        Public Property Value() As Object
            Get
                Return pioValue
            End Get
            Set(ByVal value As Object)
                pioValue = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' List that contains all the items of the old dictionnaries present in the user profile 
    ''' </summary>
    ''' <remarks></remarks>
    Private pioRegistryOldDictionnaries As List(Of RegistryValue)
    ''' <summary>
    ''' List that contains all the items of the new dictionnaries written in the user profile 
    ''' </summary>
    ''' <remarks></remarks>
    Private pioRegistryNewDictionnaries As List(Of RegistryValue)
#End Region

#Region "Properties"
    ''' <summary>
    ''' The GUID of the Assigned Unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            '##BEGIN_NO_TRANS
            'This property contains the Assigned Unit's GUID.
            Return Nothing
            '##END_NO_TRANS
        End Get
    End Property
    ''' <summary>
    ''' Paths of the Assigned Unit
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
        Get
            Return MyBase.pioPaths
        End Get
    End Property
#End Region

#Region "Methods"

#Region "PreInit"
    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            'Check the prerequisites
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' When the state is not Ok, the method returns at once and MyBase.PreInit is not
            ' called.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                'End method
                Return (oReadyState)
            End If

            'Empty AU folder in the ExProfessor folder
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Do some common tasks.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save Word Application parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' An exception already of this type is rethrown unchanged so its error number is
            ' kept. Any other exception is wrapped and tagged with this method's own number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_PreInit_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oEx
        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        'Declare objects and variables
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim objTemplateFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try

            'Copy working files in the ExProfessor folder
            'The source path of the file is the file specific to the learner and the destination is the path of the working folder
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths(Resources)
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            FileSystem.FileCopy(objFolderInfos)

            'Copy template files in the ExProfessor folder
            'The path of the source file and the destination is the path of the template folder
            objTemplateFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            objTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
            objTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(objTemplateFolderInfos)

            'Open working file into Word Application
            objDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objDocument.Activate()

            'Maximize the Word window
            If Not objDocument Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            'Set Word Application parameters
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Do some common tasks.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_Init_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oEx
        Finally
            'Destroy local object

            objFolderInfos = Nothing
            objFileInfos = Nothing

            objTemplateFolderInfos = Nothing

            objDocument = Nothing

        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        'Call the MyBase.Init method, this instruction must be the last one before the return
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const cisDicoPath As String = ""
        Const cisDicoName As String = ""
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try


            'Dictionnary verification : if there is a problem just continue...
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then My.Component.ApplicationManager.Application.ActiveDocument.Save()
            Dim i As Integer
            Dim sDicoPath As String = ""
            Dim sDicoName As String = cisDicoName
            Dim sDicoFullPath As String = cisDicoPath
            ' The two required words are removed from every other custom dictionary, so they
            ' can only count when they are found in the dictionary the learner must create.
            ' The upper bound of the loop is read once, when the loop starts.
            For i = 1 To My.Component.ApplicationManager.Application.CustomDictionaries.Count
                ' On boucle avant d'arriver a celui cree
                sDicoPath = GetDicoPath(i)
                sDicoName = GetDicoName(i)
                'Check if Dico exist
                If sDicoPath = "" Or sDicoName = "" Then Continue For

                'Copy de la valeur du path use de la copy a la suite
                sDicoFullPath = sDicoPath & "\" & sDicoName

                'Verifie que cela n'est pas le dico a creer donc 
                'celui qu'il ne faut pas supprimer a 90%
                If GetDicoName(i).ToUpper <> Resources.GetStringValue("Var_DicoToCreate").ToUpper Then
                    DeleteDicoWords(sDicoFullPath, Resources.GetStringValue("Var_WordToAdd1"), Resources.GetStringValue("Var_WordToAdd2"))
                End If
            Next

            'delete the working dictionnary if exists
            If My.Component.ApplicationManager.Application.CustomDictionaries.Count > 0 Then DeleteDictionnary(GetDicoPath(1) & "\" & Resources.GetStringValue("Var_DicoToCreate"))

            ' The key is opened writable because its values are deleted and rewritten. When
            ' the key is absent, OpenSubKey returns Nothing, no backup lists are created and
            ' the registry is left as it is.
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
            If Not regKey Is Nothing Then

                'create list for compare Registry
                pioRegistryOldDictionnaries = New List(Of RegistryValue)
                pioRegistryNewDictionnaries = New List(Of RegistryValue)

                Try
                    'recover and clear the dictionnaries keys in the registry
                    GetDicRegistryValues(regKey)

                    ClearDicRegistryValues(regKey)


                    'set the new key in the registry
                    Try
                        SetNewDicRegistryValues(regKey, True)
                    Catch
                        ClearDicRegistryValues(regKey)
                        RestoreDicRegistryValues(regKey)
                        Throw
                    End Try
                Finally
                    regKey.Close()
                End Try
            End If


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_InitComplete_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " + oEx.ToString())
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oEx
        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        'Call the MyBase.InitComplete method, this instruction must be the last one before the return
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            'Do some common tasks.
            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                'End method
                Return (oState)
            End If

            'Activates the instance that has been launched by the AU.
            My.Component.ApplicationManager.Activate()

            'Change the actif document.
            oState = My.Component.PreTest.GetDocument(Resources, objDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                'End method
                Return (oState)
            End If

            'Check if the document is the active one.
            oState = My.Component.PreTest.IsDocumentActive(Resources, objDocument)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                'End method
                Return (oState)
            End If

            'Check if the number of the paragraph is correct.
            oState = My.Component.PreTest.IsNumberparagraphOK(Resources, objDocument, pioUserParameters)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                'End method
                Return (oState)
            End If

            'Declare a variable that contains the bookmarked text which must be used for the test step.
            Dim vTab() As String = {"e01"}

            'Check if the cursor is at the bookmark.
            oState = My.Component.PreTest.IsBookmarkOK(Resources, objDocument, vTab)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                'End method
                Return (oState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_PreTest_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oEx
        Finally
            'Detroy the local objects of the method.
            objDocument = Nothing
        End Try
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        'Call the MyBase.PreTest method, this instruction must be the last one before the return.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        'create local variables
        Dim boFindDico As Boolean = False
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim objDictionary As Microsoft.Office.Interop.Word.Dictionary = Nothing
        '   Test que le point de vue utilisateur est respecte
        Dim sDicoPath As String = ""
        Dim sDicoName As String = ""

        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' result is replaced before the Try, so the caller holds a new Result even when an
        ' exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        'Get the active document again
        objDocument = My.Component.ApplicationManager.Application.ActiveDocument
        Try

            'Check that there is a choosen dictionnary 
            For i = 1 To My.Component.ApplicationManager.Application.CustomDictionaries.Count
                Try
                    'Copy de la valeur du path use de la copy a la suite
                    sDicoName = GetDicoName(i)

                    ' test du nom du dico
                    If sDicoName.ToLower = Resources.GetStringValue("Var_DicoToCreate").ToLower Then
                        sDicoPath = GetDicoPath(i)
                        boFindDico = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            'Test if Dico has been found
            If Not boFindDico Then
                ' A missing dictionary or missing words gives a score of 0 with its own
                ' message. The step still reports Ok, because only exceptions make it fail.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Test if Dico contains necessary informations. 
            If Not Me.HasWordsAdded(sDicoPath & "\" & Resources.GetStringValue("Var_DicoToCreate"), Resources.GetStringValue("Var_WordToAdd1"), Resources.GetStringValue("Var_WordToAdd2")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Set a value for the result
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_Test_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw oEx
        Finally
            objDocument = Nothing
            objDictionary = Nothing
        End Try
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Declare object and variables
        Dim State As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim CloseState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing

        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            'Some common tasks
            State = My.Component.TestComplete.CommonTasks(Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a NotOk state closes the files in the working and template folders
                ' before returning. Any other state that is not Ok returns at once.
                If State.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all Word files present in ExProfessor folder
                    CloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If CloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'End trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        'End method
                        Return (CloseState)
                    End If
                    'restore the registry dictionnaries keys saved in InitComplete here, as the steps below are skipped
                    RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
                    If Not RegKey Is Nothing AndAlso Not pioRegistryOldDictionnaries Is Nothing Then
                        ClearDicRegistryValues(RegKey)
                        RestoreDicRegistryValues(RegKey)
                    End If
                End If
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return State
            End If

            'Restore user word parameters
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Close Word working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close other Word files
            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                'End method
                Return (State)
            End If

            'Restore user Word parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Close all Word files present in ExProfessor folder and in template part
            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If State.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                'End method
                Return (State)
            End If

            'restore the registry dictionnaries keys
            RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
            If Not RegKey Is Nothing Then
                ' Clearing before restoring removes the renumbered values written in
                ' InitComplete and any value added while the exercise ran. Restoring alone
                ' would leave those values beside the original ones.
                ClearDicRegistryValues(RegKey)
                RestoreDicRegistryValues(RegKey)
                RegKey.Close()
                ' The backup lists are dropped only after they have been written back. If the
                ' key cannot be opened, the lists are kept.
                pioRegistryOldDictionnaries = Nothing
                pioRegistryNewDictionnaries = Nothing
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_TestComplete_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oEx
        Finally
            If Not RegKey Is Nothing Then RegKey.Close()
            RegKey = Nothing
        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        'Call the MyBase.TestComplete method, this instruction must be the last one before the return
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "GUI METHODS"
    ''' <summary>
    ''' Delete words in the dictionnary file
    ''' </summary>
    ''' <param name="FileDico"></param>
    ''' <param name="WordsToDelete"></param>
    ''' <remarks></remarks>
    Private Sub DeleteDicoWords(ByVal FileDico As String, ByVal ParamArray WordsToDelete() As String)
        Dim ioRead As IO.StreamReader = Nothing
        Dim ioWrite As IO.StreamWriter = Nothing
        Dim sDico As String = ""
        Dim i As Integer

        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "DeleteDicoWords")

        Try
            ' A missing file is skipped without error, so a dictionary registered in Word but
            ' absent on disk is left alone.
            If IO.File.Exists(FileDico) = False Then
                'End trace
                TraceHelp.FinTrace(Me.GetType().ToString, "DeleteDicoWords", "False")
                'End method
                Exit Sub
            End If

            ' Dictionary files are read and written as UTF-16 (Encoding.Unicode), so the file
            ' keeps the same encoding after the rewrite.
            ioRead = New IO.StreamReader(FileDico, System.Text.Encoding.Unicode)

            sDico = ioRead.ReadToEnd
            ioRead.Close()

            Dim sLines As New List(Of String)(sDico.Split(New String() {vbCrLf}, StringSplitOptions.None))

            ' Each line equal to a word is removed together with its line break. The
            ' comparison is case-sensitive and applies to whole lines only.
            For i = 0 To WordsToDelete.Length - 1
                While sLines.Remove(WordsToDelete(i))
                End While
            Next
            sDico = String.Join(vbCrLf, sLines.ToArray())

            ' Passing False overwrites the whole file with the edited text.
            ioWrite = New IO.StreamWriter(FileDico, False, System.Text.Encoding.Unicode)
            ioWrite.Write(sDico)
            ioWrite.Close()


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "DeleteDicoWords")
            Throw
        Catch ex As Exception
            Dim objEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " & Me.GetType().ToString, ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x4310_DeleteDicoWords_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & objEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "DeleteDicoWords")
            Throw objEx
        Finally
            ioRead = Nothing
            sDico = Nothing
            ioWrite = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Check if the words have been added in the dictionary file.
    ''' </summary>
    ''' <param name="DicoFile">The dictionary file to read.</param>
    ''' <param name="Words">The words that must be present.</param>
    ''' <returns>True if all the words are present in the file.</returns>
    ''' <remarks></remarks>
    Private Function HasWordsAdded(ByVal DicoFile As String, ByVal ParamArray Words() As String) As Boolean
        Dim ioRead As IO.StreamReader = Nothing
        Dim sLine As String = ""
        ' There is one flag per requested word. When no words are passed, the array is empty
        ' and TrueForAll returns True.
        Dim IsWord(Words.Length - 1) As Boolean
        Dim i As Integer

        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "HasWordsAdded")
        Try
            ' StreamReader detects a byte order mark, so a UTF-16 dictionary file is read
            ' correctly. Each line must equal a word exactly, with case and spaces included.
            ioRead = New IO.StreamReader(DicoFile)
            sLine = ioRead.ReadLine
            ' VB treats a Nothing string as equal to String.Empty, so reading stops at the end
            ' of the file or at the first empty line. Words after a blank line are not seen.
            Do While Not sLine = String.Empty
                For i = 0 To Words.Length - 1
                    If sLine = Words(i) Then
                        IsWord(i) = True
                        ' Each line can set at most one flag, the first word it matches.
                        Exit For
                    End If
                Next
                sLine = ioRead.ReadLine
            Loop
            ioRead.Close()
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "HasWordsAdded", "Array.TrueForAll(vTabOkWord, AddressOf WordValid)")
            Return Array.TrueForAll(IsWord, AddressOf WordValid)
        Catch ex As Exception
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "HasWordsAdded", "False")
            ' Any error, including a missing file, counts as missing words and does not fail
            ' the test step.
            Return False
        Finally
            ioRead = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Verification on the array of found words
    ''' </summary>
    ''' <param name="Word"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WordValid(ByVal Word As Boolean) As Boolean
        ' This is an identity predicate, so Array.TrueForAll is true only when every flag is
        ' set.
        Return Word
    End Function
#End Region

#Region "dictionnaries parameters Methods "
    ''' <summary>
    ''' Gets the path of a custom dictionary corresponding to an index in the application's CustomDictionaries collection.
    ''' </summary>
    ''' <param name="Index">The Index of the dictionary.</param>
    ''' <returns>Returns a string representing the path of a custom dictionary.</returns>
    ''' <remarks></remarks>
    Private Function GetDicoPath(ByVal Index As Integer) As String
        Dim objDico As Object = Nothing
        Dim sPath As String = ""
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "GetDicoPath")
        Try
            ' This is a late-bound call to Item with a 1-based index, as in Word collections.
            ' Any failure, including an index out of range, leaves sPath empty.
            objDico = My.Component.ApplicationManager.Application.CustomDictionaries.GetType().InvokeMember("Item", Reflection.BindingFlags.InvokeMethod, Nothing, My.Component.ApplicationManager.Application.CustomDictionaries, New Object(0) {Index})

            sPath = objDico.GetType().InvokeMember("Path", Reflection.BindingFlags.GetProperty, Nothing, objDico, New Object() {}).ToString
        Catch

        End Try
        objDico = Nothing
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "GetDicoPath", "sPath")
        Return sPath
    End Function
    ''' <summary>
    ''' Gets the name of a custom dictionary corresponding to an index in the application's CustomDictionaries collection.
    ''' </summary>
    ''' <param name="Index">The Index of the dictionary.</param>
    ''' <returns>Returns a string representing the name of the custom dictionary.</returns>
    ''' <remarks></remarks>
    Private Function GetDicoName(ByVal Index As Integer) As String
        Dim objDico As Object = Nothing
        Dim sName As String = ""
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "GetDicoName")
        Try
            ' This is the same lookup as in GetDicoPath. On failure the name stays empty,
            ' which callers treat as no dictionary at that index.
            objDico = My.Component.ApplicationManager.Application.CustomDictionaries.GetType().InvokeMember("Item", Reflection.BindingFlags.InvokeMethod, Nothing, My.Component.ApplicationManager.Application.CustomDictionaries, New Object(0) {Index})

            sName = objDico.GetType().InvokeMember("Name", Reflection.BindingFlags.GetProperty, Nothing, objDico, New Object() {}).ToString
        Catch

        End Try
        objDico = Nothing
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "GetDicoName", "sName")
        Return sName
    End Function

    ''' <summary>
    '''  Supprimer une dictionnaire.
    ''' </summary>
    ''' <param name="DicoName">The name of the dictionnary to delete.</param>
    ''' <remarks></remarks>
    Private Sub DeleteDictionnary(ByVal DicoName As String)
        Dim objDico As Object = Nothing
        Dim sName As String = ""
        Dim sPath As String = ""
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "DeleteDictionnary")
        Try
            ' Errors here are only traced, so a locked or missing file never stops
            ' InitComplete.
            If My.Computer.FileSystem.FileExists(DicoName) Then
                My.Computer.FileSystem.DeleteFile(DicoName)
            End If
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "DeleteDictionnary")
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
        End Try
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "DeleteDictionnary")
    End Sub
#End Region

#Region "Registry GUI Methods "
    ''' <summary>
    ''' Gets and backups the values of the registry key HKEY_CURRENT_USER\Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries.
    ''' </summary>
    ''' <param name="regKey">The registry key to get values from</param>
    ''' <remarks></remarks>
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim sName As String = ""
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "GetDicRegistryValues")

        Try
            ' Two separate RegistryValue objects are built for each value. One stays untouched
            ' for RestoreDicRegistryValues and the other is renamed by
            ' SetNewDicRegistryValues. If both lists shared one object, the restore would
            ' write the renumbered names instead of the learner's original ones.
            For Each sName In regKey.GetValueNames

                'add the registry key in the variable for restore it
                pioRegistryOldDictionnaries.Add(New RegistryValue(sName, regKey.GetValueKind(sName), regKey.GetValue(sName)))
                'add the registry key in the variable for changing it
                pioRegistryNewDictionnaries.Add(New RegistryValue(sName, regKey.GetValueKind(sName), regKey.GetValue(sName)))
            Next

        Catch ex As Exceptions.WindowsApplicationException
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_GetDicRegistryValues_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "GetDicRegistryValues")
            Throw oEx
        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "GetDicRegistryValues")
    End Sub
    ''' <summary>
    ''' Clears the values of the registry key HKEY_CURRENT_USER\Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries.
    ''' </summary>
    ''' <param name="regKey">The registry key to clear values from</param>
    ''' <remarks></remarks>
    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        'Declare variables
        Dim sName As String
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "ClearDicRegistryValues")

        Try

            ' Every value under the key is deleted, not only dictionary entries. GetValueNames
            ' returns an array filled before the loop, so deleting inside the loop does not
            ' disturb the enumeration.
            For Each sName In regKey.GetValueNames
                regKey.DeleteValue(sName)
            Next

        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_ClearDicRegistryValues_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "ClearDicRegistryValues")
            Throw oEx
        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "ClearDicRegistryValues")
    End Sub
    ''' <summary>
    '''Compare of two entries of the registry
    ''' </summary>
    ''' <param name="Registre1"></param>
    ''' <param name="Registre2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CompareRegistre(ByVal Registre1 As RegistryValue, ByVal Registre2 As RegistryValue) As Integer
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "CompareRegistre")
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "CompareRegistre", "Registre1.Name.CompareTo(Registre2.Name)")
        ' This is a culture-sensitive comparison of names. The resulting order decides the new
        ' numbers given out in SetNewDicRegistryValues.
        Return Registre1.Name.CompareTo(Registre2.Name)
    End Function
    ''' <summary>
    ''' Sets the values of the registry key HKEY_CURRENT_USER\Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries.
    ''' </summary>
    ''' <param name="regKey">The registry key to set values to</param>
    ''' <param name="WithoutReparateur">If true, the value corresponding to the dictionary used for the test is not set in the registry. By default, this value is false. </param>
    ''' <remarks></remarks>
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey, Optional ByVal WithoutReparateur As Boolean = False)
        ' The values in pioRegistryNewDictionnaries are written back into the cleared key and
        ' renumbered. String values get consecutive names starting at 1. A Binary value whose
        ' name starts with a number before "_" is renamed to the number last given to a String
        ' value, and it keeps its suffix. Example: 1, 1_state, 3, 3_state become 1, 1_state,
        ' 2, 2_state. This pairing holds only when sorting puts each "n_suffix" value right
        ' after its "n" value.
        Dim Sort() As String
        Dim intCompteur As Integer = 1
        Dim intIgnor As Integer = 0
        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "SetNewDicRegistryValues")
        Try


            'Sort list by name
            ' then change the name of the keys
            pioRegistryNewDictionnaries.Sort(AddressOf CompareRegistre)

            For Each reg As RegistryValue In pioRegistryNewDictionnaries
                ' With WithoutReparateur set, the String value naming the test dictionary is
                ' left out. Its number is kept in intIgnor, so that the matching "n_state"
                ' value is left out too. That state value must sort after its String entry,
                ' because intIgnor is 0 until the String entry has been read.
                If WithoutReparateur = True Then
                    'begin check the Ignor value
                    If reg.Value.ToString.ToUpper = Resources.GetStringValue("Var_DicoToCreate").ToUpper Then
                        ' CInt throws if the name of the matched entry is not numeric, and
                        ' that ends in the wrapped exception below.
                        intIgnor = CInt(reg.Name)
                        Continue For
                    ElseIf reg.Name = intIgnor.ToString & "_state" Then
                        Continue For
                    End If
                    'end of Ignor value
                End If

                Select Case reg.Type
                    Case RegistryValueKind.String
                        ' The counter starts at 1 and rises only on String values, so Binary
                        ' values take the number of the String value before them.
                        reg.Name = intCompteur.ToString
                        intCompteur = intCompteur + 1
                    Case RegistryValueKind.Binary
                        Sort = Split(reg.Name, "_")
                        ' A Binary name with no numeric prefix before "_" keeps its original
                        ' name.
                        If IsNumeric(Sort(0)) Then
                            Sort(0) = CInt(Sort(0)).ToString
                            reg.Name = (intCompteur - 1).ToString & "_" & Sort(1)
                        End If
                End Select

                ' Values of kinds other than String and Binary are written back under their
                ' original name.
                regKey.SetValue(reg.Name, reg.Value, reg.Type)
            Next

        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_SetNewDicRegistryValues_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "SetNewDicRegistryValues")
            Throw oEx
        End Try
        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "SetNewDicRegistryValues")
    End Sub

    ''' <summary>
    ''' Restores the values of the registry key HKEY_CURRENT_USER\Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries.
    ''' </summary>
    ''' <param name="regKey">The registry key to restore values to</param>
    ''' <remarks></remarks>
    Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)

        'Begin trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "RestoreDicRegistryValues")

        Try

            ' The values captured in InitComplete are written back under their original names
            ' and kinds. The key must be cleared first.
            For Each reg As RegistryValue In pioRegistryOldDictionnaries
                regKey.SetValue(reg.Name, reg.Value, reg.Type)
            Next

        Catch ex As Exception
            Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & Me.GetType().ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4310_RestoreDicRegistryValues_Error
            '##BEGIN_NO_TRANS
            Trace.TraceError("Error : " & oEx.ToString)
            '##END_NO_TRANS
            'End trace
            TraceHelp.FinTrace(Me.GetType().ToString, "RestoreDicRegistryValues")
            Throw oEx
        End Try

        'End trace
        TraceHelp.FinTrace(Me.GetType().ToString, "RestoreDicRegistryValues")
    End Sub
#End Region

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on the wrapped exception thrown by the method with the matching name.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4310_PreInit_Error = 2021432
        AU3x4310_Init_Error = 2021433
        AU3x4310_InitComplete_Error = 2021434
        AU3x4310_PreTest_Error = 2021436
        AU3x4310_Test_Error = 2021437
        AU3x4310_TestComplete_Error = 2021438
        AU3x4310_GetDicRegistryValues_Error = 2021439
        AU3x4310_ClearDicRegistryValues_Error = 2021441
        AU3x4310_SetNewDicRegistryValues_Error = 2021443
        AU3x4310_RestoreDicRegistryValues_Error = 2021445
        AU3x4310_DeleteDicoWords_Error = 2021447
    End Enum
#End Region

End Class
