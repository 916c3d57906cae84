' Drives one Excel exercise through its phases. PreInit checks the application, runs common tasks
' on its process and saves user parameters. Init copies the exercise workbook to the working
' folder and opens the copy. PreTest runs a chain of checks on that copy. Test grades how the
' panes of the active window are frozen and scrolled. TestComplete saves and closes the files and
' restores the saved parameters. State is shared through pioUserParameters, filled in PreInit and
' read in TestComplete, and through Paths(Resources), which locates the working copy in Init,
' PreTest and TestComplete. Test reads whatever workbook and window are active, so it relies on
' PreTest having activated the working workbook. Each phase pairs DebutTrace with FinTrace on
' every exit and wraps unexpected exceptions in a WindowsApplicationException numbered for that
' phase.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Overrides the manager's phases. Each override returns the first non-Ok ReadyState from a failed
''' check unchanged and otherwise ends by deferring to the base implementation. Test is the
''' exception: it builds its own Ok state.
''' </summary>
Friend Class AU4x4309
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Snapshot returned by SaveParamUser in PreInit and handed back to RestoreParamUser in
    ''' TestComplete. It stays unset if PreInit returned early because the application check was not
    ''' Ok.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Every instance reports the same empty Guid, so this value cannot tell units apart.
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Plain read/write wrapper over pioPaths with no validation. The indexed form Paths(Resources)
    ''' yields the folder Init copies into and PreTest and TestComplete look in, so all three must
    ''' see the same Resources.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Numbers attached to wrapped exceptions, one per method that can fail, running consecutively
    ''' from 2005162 for PreInit to 2005169 for HideColumn.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4309_PreInit_Error = 2005162
        AU4x4309_Init_Error = 2005163
        AU4x4309_InitComplete_Error = 2005164
        AU4x4309_PreTest_Error = 2005165
        AU4x4309_Test_Error = 2005166
        AU4x4309_TestComplete_Error = 2005167
        AU4x4309_FreezePanes_Error = 2005168
        AU4x4309_HideColumn_Error = 2005169
    End Enum
#End Region

#Region " Méthodes "

#Region " Public "
#Region "PreInit"
    ''' <summary>
    ''' If IsValidApplication is not Ok, its state is returned as is, before the process tasks or
    ''' the parameter save run, and the base PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Teste si le produit est capable de gérer l'activité en cours.
            Dim ioReadyState2 As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Only the Ok state continues; any other state, whatever its kind, is passed back to
            ' the caller untouched.
            If ioReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState2
            End If

            'Ferme Excel s'il est ouvert.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            'Sauvegarde les paramètres utilisateurs, et réaffecte la variable "Password" à sa valeur originale.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch ioEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own error number, so
            ' it is only rethrown after the trace is closed.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ioEx As System.Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged,
            ' and thrown in its place, with the original kept as the inner exception.
            Dim ioChildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioChildEx.ErrorNumber = enuExceptionNumber.AU4x4309_PreInit_Error
            Trace.TraceError("Error : " & ioChildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioChildEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base result becomes this phase's result.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioFilesInfo As FileInfos
        Dim ioFoldersInfo As FolderInfos

        Try
            ' Describes a one-file copy from the source path to the working folder given by
            ' Paths(Resources). The source and destination names come from the File_SourceName_1
            ' and File_DestinationName_1 resources.
            ioFoldersInfo = New FolderInfos
            ioFoldersInfo.SourceFolder = Me.Paths.SourceFilePath
            ioFoldersInfo.DestinationFolder = Me.Paths(Me.Resources)
            'Instantciation de la classe FileInfos
            ioFilesInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            'Ajout d'un nouveau fichier au dossier
            ioFoldersInfo.FileInfosList.Add(ioFilesInfo)

            'Copie les fichiers.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFoldersInfo)

            ' Opens the copy just made, not the source, by joining the destination folder and
            ' destination name and normalising the result to a full path. PreTest rebuilds the
            ' same path to find this workbook again.
            ioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFoldersInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ioWorkBook.Activate()
            ' This is set on the application, not the workbook, so it stays in effect for any
            ' workbook opened later in the session.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = 0
            If Not ioWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs only after the copy is open. It receives the source path and the exercise
            ' folder under the personal folder, combined and normalised the same way.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch ioEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ioEx As System.Exception
            Dim ioChildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioChildEx.ErrorNumber = enuExceptionNumber.AU4x4309_Init_Error
            Trace.TraceError("Error : " & ioChildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioChildEx
        Finally
            ' Only the local references are cleared; the workbook itself stays open for the user
            ' to work in.
            ioWorkBook = Nothing
            ioFilesInfo = Nothing
            ioFoldersInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Sauvegarde le classeur
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ioEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ioEx As System.Exception
            Dim ioChildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioChildEx.ErrorNumber = enuExceptionNumber.AU4x4309_InitComplete_Error
            Trace.TraceError("Error : " & ioChildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioChildEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state unchanged. Only when
    ''' every check passes does it fall through to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioReadyState As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Bascule sur Excel
            My.Component.ApplicationManager.Activate()

            ' Comes after Excel is brought to the front and before any workbook object is used.
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Looks up the working copy by the same full path Init opened. ioWorkBook starts as
            ' Nothing, and the later checks receive it after this call.
            ioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, ioWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Takes the destination file name rather than the workbook object, so it works from
            ' the same resource string as Init.
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test si le classeur de travail est actif, puis activation.
            ioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, ioWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, ioWorkBook)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' The sheet-name and comment checks take fixed arguments: 0, then sheet 1 and cell
            ' N22. Changing them changes what the exercise requires.
            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, ioWorkBook, 0)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, ioWorkBook, 1, "N22")
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
        Catch ioEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ioEx As System.Exception
            Dim ioChildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ioEx)
            ioChildEx.ErrorNumber = enuExceptionNumber.AU4x4309_PreTest_Error
            Trace.TraceError("Error : " & ioChildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioChildEx
        Finally
            ioWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Each failed rule sets Score to 0 and an Html_Response_ message, then still returns an Ok
    ''' ReadyState, so a wrong answer is reported through result and not through the return value.
    ''' The first failing rule wins, so the order of the checks decides which message the user sees.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim ioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ioWindow As Microsoft.Office.Interop.Excel.Window = Nothing

        ' result is created before the Try, so the caller holds a fresh Result even if an
        ' exception escapes.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Reads whatever is active at call time rather than looking up the working copy by path.
        ioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ioWindow = My.Component.ApplicationManager.Application.ActiveWindow
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Teste et initialise l'objet Worksheet.
            ioWorkSheet = ioWorkBook.Sheets(1)

            'Vérifie que la fonction "Figer les volets"
            If Me.FreezePanes(ioWindow) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que la fonction "Figer les volets"
            If ioWindow.FreezePanes = False AndAlso ioWindow.Split = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que le volet est figé sur la colonne
            If ioWindow.FreezePanes = True AndAlso ioWindow.SplitRow <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie s'il y a des colonnes masquées
            If Me.HideColumn(ioWorkSheet) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que le volet n'est pas figé sur la 1re colonne
            If ioWindow.FreezePanes = True And ioWindow.SplitColumn = 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que le volet est figé sur la 2e colonne
            If ioWindow.FreezePanes = True And ioWindow.SplitColumn > 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Checked regardless of freeze state. Example: frozen with SplitColumn 2 and SplitRow
            ' 0, no hidden columns, and ScrollColumn 11 passes every rule and reaches Score 100.
            If ioWindow.ScrollColumn <> 11 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            ' Unlike the failure messages, the success text comes from HtmlWellDone rather than a
            ' named string resource.
            result.Message = Resources.HtmlWellDone

        Catch ioEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ioEx As System.Exception
            Dim ioChildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ioEx)
            ioChildEx.ErrorNumber = enuExceptionNumber.AU4x4309_Test_Error
            Trace.TraceError("Error : " & ioChildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ioChildEx
        Finally
            ioWorkBook = Nothing
            ioWorkSheet = Nothing
            ioWindow = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As ReadyState
        Dim ioReadyState As ReadyState
        Dim ioReadyState2 As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When CommonTasks is not Ok, its state is returned. For the None state only, files in
            ' the working and template folders are closed first, and a non-Ok result from that
            ' close is returned instead.
            ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ioReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    ioReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    'S'il n'y a pas de classeurs en cours, on ferme Excel pour libérer de la mémoire.
                    If ioReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyState2
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Si le classeur de travail est toujours en cours d'édition
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            'Sauvegarde le classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Vérifie s'il y a d'autres classeurs ouverts. Si c'est le cas, demande à l'utilisateur s'il veut sauvegarder ses modifications. Si oui, les sauvegarde. Puis ferme ces classeurs.
            'Affiche, via une InfoBox, un message informant l'utilisateur du nom des documents ouverts.
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Réaffecte les valeurs userParameters sauvegardés aux paramètres utilisateurs.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Runs only after the parameters are restored. Its non-Ok state is returned; otherwise
            ' the base TestComplete decides the result.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            'S'il n'y a pas de classeurs en cours, on ferme Excel pour libérer de la mémoire.
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch ioEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ioEx As System.Exception
            Dim ioChildEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ioEx)
            ioChildEx.ErrorNumber = enuExceptionNumber.AU4x4309_TestComplete_Error
            Trace.TraceError("Error : " & ioChildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioChildEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

#Region " Private "

    ''' <summary>
    ''' Returns True whenever panes are frozen. When they are not, it returns False if SplitRow is
    ''' not 0, SplitColumn is not 0 or ScrollRow is above 1. Example: unfrozen with SplitRow 0,
    ''' SplitColumn 2 and ScrollRow 1 fails the second condition, and Test then shows
    ''' Html_Response_G.
    ''' </summary>
    Private Function FreezePanes(ByVal oWindow As Microsoft.Office.Interop.Excel.Window) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "FreezePanes")
        Try
            ' And and Or do not short-circuit, so every window property in the condition is read
            ' on each call.
            If oWindow.FreezePanes = False And (oWindow.SplitRow <> 0 Or oWindow.ScrollRow > 1) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FreezePanes", "False")
                Return False
            End If

            If oWindow.FreezePanes = False And (oWindow.SplitColumn <> 0 Or oWindow.ScrollRow > 1) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FreezePanes", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FreezePanes")
            Throw
        Catch ex As Exception
            Dim iochildEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FreezePanes du point : " & Me.GetType.ToString, ex)
            iochildEx.ErrorNumber = enuExceptionNumber.AU4x4309_FreezePanes_Error
            Trace.TraceError("Error : " & iochildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FreezePanes")
            Throw iochildEx
        End Try

        ' Reached both when the panes are frozen and when an unfrozen window has no split and is
        ' not scrolled down.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FreezePanes", "True")
        Return True
    End Function

    'Vérifie s'il y a une colonne masquée
    Private Function HideColumn(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim nColumn As Integer
        Dim ioRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HideColumn")
        Try
            ' Scans only columns 1 to 11. The first column that is hidden or grouped ends the scan
            ' with True.
            For nColumn = 1 To 11
                ioRange = oSheet.Columns(nColumn)
                ' The interop Range returns Hidden and OutlineLevel as Object, hence CBool and
                ' CInt. OutlineLevel 1 is the ungrouped level, so only grouped columns count here.
                If CBool(ioRange.Hidden) Or CInt(ioRange.OutlineLevel) > 1 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HideColumn", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HideColumn")
            Throw
        Catch ex As Exception
            Dim iochildEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HideColumn du point : " & Me.GetType.ToString, ex)
            iochildEx.ErrorNumber = enuExceptionNumber.AU4x4309_HideColumn_Error
            Trace.TraceError("Error : " & iochildEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HideColumn")
            Throw iochildEx
        Finally
            ' Only the last Range reference read is released here; earlier iterations simply
            ' overwrite it.
            ioRange = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HideColumn", "False")
        ' Reached only when all 11 columns are visible and ungrouped.
        Return False
    End Function


#End Region

#End Region

End Class
