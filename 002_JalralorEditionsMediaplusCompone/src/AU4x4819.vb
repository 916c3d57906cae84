' Runs one graded Excel exercise through the base manager's lifecycle: PreInit checks the
' application and saves user settings, Init copies the source workbook into the destination folder
' and opens it, InitComplete saves it and clicks a command bar control, PreTest checks the
' workbook's state, sheets and two cell comments, Test runs a macro and scores the outcome, and
' TestComplete closes files and restores the saved settings. The settings saved in PreInit are
' held in a field until TestComplete hands them back. The Paths view shares the base field
' pioPaths. Every phase traces its start and end. Every phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with that phase's number from enuExceptionNumber.
#Region "Imports"
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

#End Region

Friend Class AU4x4819
    Inherits V1.AssignedUnit.Manager

#Region "Variables membres"
    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and passed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early on an invalid application or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Excel-specific type, which exposes SourceFilePath,
    ''' PersonalFolder and TemplateFolder; getter and setter both go through the inherited pioPaths
    ''' field, so this view and the base always see the same object.
    ''' </summary>
    Protected Shadows Property Paths() As V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As V2007.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes publiques"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' When the validity check gives a non-Ok status, that status is returned at once, so
        ' CommonTasks, the settings save and the base PreInit are all skipped.
        Try

            Dim status As ReadyState

            status = My.Component.PreInit.IsValidApplication(Resources)

            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return status
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Must run after CommonTasks and only on a valid application, since its result is what
            ' TestComplete later restores.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            ' Already a WindowsApplicationException, so it is rethrown as is to keep its own error
            ' number; only the trace end is written.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with this phase's number and logged before the trace
            ' end is written, so callers see one exception type for every phase.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4819_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when no step returned or threw; the base result then becomes this phase's
        ' result.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim wfiFileInfos As FileInfos
        Dim wfiFolderInfos As FolderInfos
        Dim wobjWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' Défintion des dossiers source et destination
            wfiFolderInfos = New FolderInfos()

            wfiFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the destination folder used by Init, PreTest and
            ' TestComplete, so all three phases work on the same copied workbook.
            wfiFolderInfos.DestinationFolder = Paths(Resources)

            ' Définition du fichier
            wfiFileInfos = New FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ' Only one source/destination file pair is listed, so FileCopy handles exactly this
            ' workbook.
            wfiFolderInfos.FileInfosList.Add(wfiFileInfos)

            ' Copy des fichiers
            FileSystem.FileCopy(wfiFolderInfos)

            ' Opens the copy, not the source: the path joins the destination folder with the
            ' destination file name, and GetFullPath turns it into an absolute path for Excel.
            wobjWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(wfiFolderInfos.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            wobjWorkbook.Activate()
            ' Comment indicators are turned off for the whole Excel application, not just this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not wobjWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            ' FinalTasks gets the source path and the exercise folder under the personal folder,
            ' built with the same Combine and GetFullPath steps as above.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4819_Init_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wex

        Finally

            ' Runs on success and on both error paths, dropping the local references to the
            ' workbook and the file descriptors.
            wobjWorkbook = Nothing
            wfiFileInfos = Nothing
            wfiFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState


        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Saves only when at least one workbook is open, so an empty Workbooks collection
            ' cannot lead to a save on a missing ActiveWorkbook.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            ' The command bar named by Var_ToolStopMacro is made visible, its first control is
            ' run, and then the bar is hidden again; the same bar and control are used again in
            ' Test.
            My.Component.ApplicationManager.Application.CommandBars(CType(Resources, V1.ResourceManager).GetStringValue("Var_ToolStopMacro")).Visible = True

            Try
                My.Component.ApplicationManager.Application.CommandBars(CType(Resources, V1.ResourceManager).GetStringValue("Var_ToolStopMacro")).Controls(1).Execute()
            Catch erreur1 As Exception
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            End Try

            My.Component.ApplicationManager.Application.CommandBars(CType(Resources, V1.ResourceManager).GetStringValue("Var_ToolStopMacro")).Visible = False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4819_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim status As ReadyState
        Dim wobjWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' Each check below returns its status at the first non-Ok result, so later checks
            ' never run on a workbook that failed an earlier one.
            status = My.Component.PreTest.CommonTasks(Resources)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            ' Brings the application forward before the edit-mode and workbook checks.
            My.Component.ApplicationManager.Activate()

            status = My.Component.PreTest.IsInEditMode(Resources)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            ' Looks up the workbook by the same destination path that Init opened; the same
            ' wobjWorkbook variable is then passed to every later check.
            status = My.Component.PreTest.GetWorkBook(Resources, wobjWorkbook, Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            ' Checked by file name rather than by workbook object, unlike the checks that follow.
            status = My.Component.PreTest.IsWorkBookHide(Resources, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            status = My.Component.PreTest.IsWorkBookActive(Resources, wobjWorkbook)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            status = My.Component.PreTest.IsSheetNumberOK(Resources, wobjWorkbook)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            status = My.Component.PreTest.IsSheetsNameOK(Resources, wobjWorkbook, 0)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            ' The comment checks use two cell addresses, L13 then J16, paired with the numbers 1
            ' and 2; J16 is checked only if L13 passes.
            status = My.Component.PreTest.IsCommentOK(Resources, wobjWorkbook, 1, "L13")
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If

            status = My.Component.PreTest.IsCommentOK(Resources, wobjWorkbook, 2, "J16")
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return status
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4819_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wex

        Finally

            ' Clears the local workbook reference on every exit path, including the early returns
            ' inside the Try.
            wobjWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing


        ' The result is replaced before anything else, so the caller always gets a fresh Result
        ' even if this phase throws.
        result = New Result()
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")


        Try

            Dim wstrMyMacro As String

            Try
                ' Builds an Application.Run target of the form 'workbook'!Module.Macro; the single
                ' quotes let the workbook name contain spaces.
                wstrMyMacro = "'" & CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1") & "'!" & CType(Resources, V1.ResourceManager).GetStringValue("Var_ModuleName") & "." & CType(Resources, V1.ResourceManager).GetStringValue("Var_MacroName")

                My.Component.ApplicationManager.Application.Run(wstrMyMacro)

            Catch erreur As Exception
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End Try

            Try
                ' Clicking the first stop-macro control right after the macro is the next check.
                ' If the click succeeds, the result is score 0 with response B.
                My.Component.ApplicationManager.Application.CommandBars(CType(Resources, V1.ResourceManager).GetStringValue("Var_ToolStopMacro")).Controls(1).Execute()

                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch

            End Try


            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4819_Test_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wex

        Finally

            oWb = Nothing

        End Try

        ' Reached only on the success path; the early graded returns write their own response key
        ' to the trace instead of "Ok".
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' A successful run returns a new Ok status directly instead of the base Test result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim status As ReadyState

            ' When CommonTasks is not Ok, the phase ends there; only the None case also closes the
            ' files first, as the existing comment describes.
            status = My.Component.TestComplete.CommonTasks(Resources)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' In Edit state, all files in the Jalralor folders are closed first. A failed
                ' close is returned in place of the Edit status; otherwise the Edit status itself
                ' is returned.
                If status.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim statusClose As ReadyState
                    statusClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If statusClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return statusClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return status
            End If

            ' Uses the same edit-mode check as PreTest, before any file is closed.
            status = My.Component.PreTest.IsInEditMode(Resources)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return status
            End If
            ' Its return value is ignored, so a failed close of the working file does not stop the
            ' steps that follow.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok result here returns before the user settings are restored.
            status = My.Component.TestComplete.CloseOtherFiles(Resources)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return status
            End If

            ' Restores the settings saved in PreInit. It runs after the exercise files are closed
            ' and before the final close of every file in the Jalralor folders. pioUserParameters
            ' is only set if PreInit got past its validity check.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' The last close covers both the destination folder and the template folder; a non-Ok
            ' status is returned instead of the base result.
            status = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If status.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return status
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4819_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only after all closes succeeded and the settings were restored.
        Return MyBase.TestComplete

    End Function


#End Region

#Region "Enumérations"

    ''' <summary>
    ''' One distinct number per lifecycle phase, set on the wrapping exception in that phase's catch
    ''' block; the six values are consecutive, and a new phase needs its own unused value.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4819_PreInit_Error = 2005747
        AU4x4819_Init_Error = 2005748
        AU4x4819_InitComplete_Error = 2005749
        AU4x4819_PreTest_Error = 2005750
        AU4x4819_Test_Error = 2005751
        AU4x4819_TestComplete_Error = 2005752
    End Enum

#End Region

End Class
