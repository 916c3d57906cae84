' Runs one Excel checkbox exercise through the plugin's lifecycle overrides. PreInit validates the
' application and saves the user's settings into pioUserParameters. Init copies the exercise file
' into the destination folder and opens it, and InitComplete saves it. PreTest checks the workbook
' state, Test scores four checkboxes on the first sheet, and TestComplete closes files and
' restores the settings PreInit saved, so PreInit must run before TestComplete. Every override
' traces its start and end and wraps unexpected exceptions in a WindowsApplicationException
' carrying a phase-specific number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Phase methods hand back a ReadyState, and a non-Ok state is returned to the caller instead of
''' thrown, so the host can report it and stop the sequence.
''' </summary>
Friend Class AU4x4820
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and passed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned or failed before that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base member of the same name, so code in this class reads and writes
    ''' pioPaths through this accessor.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim moErreur As ReadyState

            ' The application check runs first; a non-Ok result returns at once, so common tasks
            ' and the settings save are skipped for an invalid application.
            moErreur = My.Component.PreInit.IsValidApplication(Resources)
            If moErreur.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return moErreur
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The settings are taken before Init opens the exercise workbook, and they are only
            ' restored at the end of TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch plEx As WindowsApplicationException
            ' A bare Throw rethrows with the original stack, so an exception already wrapped by a
            ' helper keeps its own error number instead of being wrapped again.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch pEx As Exception
            Dim plNewEx As WindowsApplicationException

            ' Any other failure is wrapped with the original as inner exception, tagged with this
            ' phase's number and logged through Trace.TraceError before being thrown.
            plNewEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), pEx)
            plNewEx.ErrorNumber = enuExceptionNumber.AU4x4820_PreInit_Error

            Trace.TraceError("Error : " & plNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw plNewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base implementation decides the final state only after every step here has
        ' succeeded.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim psFolders As Client.Plugin.Base.Component.FolderInfos
        Dim psFiles As Client.Plugin.Base.Component.FileInfos

        Dim poWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            psFolders = New Client.Plugin.Base.Component.FolderInfos
            psFolders.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from the indexed Paths value, the same path PreTest and
            ' TestComplete use to find the copied workbook.
            psFolders.DestinationFolder = Me.Paths(Resources)

            ' Exactly one file pair is registered, mapping the resource source name to the
            ' resource destination name, so FileCopy copies a single exercise file.
            psFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            psFolders.FileInfosList.Add(psFiles)

            Client.Plugin.Base.Component.FileSystem.FileCopy(psFolders)

            ' The path is built from the same destination folder and file name used by the copy,
            ' and GetFullPath turns it into an absolute path before Excel opens it.
            poWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(psFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            poWorkBook.Activate()

            ' Comment indicators are turned off for the whole Excel application, not just this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not poWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives both the source path and the exercise folder under the personal
            ' folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch plEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch pEx As Exception
            Dim plNewEx As WindowsApplicationException

            plNewEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), pEx)
            plNewEx.ErrorNumber = enuExceptionNumber.AU4x4820_Init_Error

            Trace.TraceError("Error : " & plNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw plNewEx
        Finally
            poWorkBook = Nothing
            psFiles = Nothing
            psFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The count guard avoids calling Save when no workbook is open, in which case
            ' ActiveWorkbook would be Nothing.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch plEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch pEx As Exception
            Dim plNewEx As WindowsApplicationException

            plNewEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), pEx)
            plNewEx.ErrorNumber = enuExceptionNumber.AU4x4820_InitComplete_Error

            Trace.TraceError("Error : " & plNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw plNewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim piProblem As ReadyState

        Dim poWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' The checks run in a fixed order and the first non-Ok result is returned, so the user
            ' is told about only one problem at a time.
            piProblem = My.Component.PreTest.CommonTasks(Resources)

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return piProblem
            End If

            ' Excel is brought to the foreground before the edit-mode check and the workbook
            ' checks that follow.
            My.Component.ApplicationManager.Activate()

            piProblem = My.Component.PreTest.IsInEditMode(Resources)

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return piProblem
            End If


            ' The workbook is looked up by the same destination path Init opened; the later checks
            ' are given poWorkBook.
            piProblem = My.Component.PreTest.GetWorkBook(Resources, poWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return piProblem
            End If

            piProblem = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return piProblem
            End If

            piProblem = My.Component.PreTest.IsWorkBookActive(Resources, poWorkBook)

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return piProblem
            End If

            piProblem = My.Component.PreTest.IsSheetNumberOK(Resources, poWorkBook)

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return piProblem
            End If

            ' The checkbox arguments below, 1 and 4, match Test, which reads four checkboxes on
            ' worksheet 1.
            piProblem = My.Component.PreTest.IsSheetsNameOK(Resources, poWorkBook, 0)
            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return piProblem
            End If

            piProblem = My.Component.PreTest.IsCheckBoxOK(Resources, poWorkBook, 1, 4)
            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return piProblem
            End If

        Catch plEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch pEx As Exception
            Dim plNewEx As WindowsApplicationException

            plNewEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), pEx)
            plNewEx.ErrorNumber = enuExceptionNumber.AU4x4820_PreTest_Error

            Trace.TraceError("Error : " & plNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw plNewEx

        Finally
            ' Clears the local workbook reference on every exit path, including the early returns
            ' inside the Try.
            poWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iEtat1 As Integer
        Dim iEtat2 As Integer
        Dim iEtat3 As Integer
        Dim iEtat4 As Integer
        Dim poshape1 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim poshape2 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim poshape3 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim poshape4 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim poSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim poWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' A fresh Result is created before anything else, so the caller gets a new object even
        ' when an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Test relies on PreTest having confirmed that the exercise workbook is the active one.
        poWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Worksheets is 1-based in Excel interop, so this is the first sheet.
            poSheet = poWorkBook.Worksheets(1)
            ' Shape names are built from the resource prefix plus a digit, 1 to 4; a missing shape
            ' throws and is wrapped as a Test error.
            poshape1 = poSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "1").ControlFormat
            iEtat1 = poshape1.Value

            poshape2 = poSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "2").ControlFormat
            iEtat2 = poshape2.Value

            poshape3 = poSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "3").ControlFormat
            iEtat3 = poshape3.Value

            poshape4 = poSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "4").ControlFormat
            iEtat4 = poshape4.Value

            ' All four unchecked means no answer was given: score 0 with response A.
            If iEtat1 = Microsoft.Office.Interop.Excel.XlChecked.xlUnchecked And iEtat2 = Microsoft.Office.Interop.Excel.XlChecked.xlUnchecked And iEtat3 = Microsoft.Office.Interop.Excel.XlChecked.xlUnchecked And iEtat4 = Microsoft.Office.Interop.Excel.XlChecked.xlUnchecked Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only the exact pattern of boxes 1 and 4 checked and boxes 2 and 3 unchecked passes.
            ' For example, 1 and 4 checked scores 100, while 1 alone or 1, 2 and 4 gives response
            ' B with score 0.
            If Not (iEtat1 = Microsoft.Office.Interop.Excel.XlChecked.xlChecked And iEtat2 = Microsoft.Office.Interop.Excel.XlChecked.xlUnchecked And iEtat3 = Microsoft.Office.Interop.Excel.XlChecked.xlUnchecked And iEtat4 = Microsoft.Office.Interop.Excel.XlChecked.xlChecked) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the pattern matched; the method then returns Ok after the Finally
            ' block clears the references.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch plEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch pEx As Exception
            Dim plNewEx As WindowsApplicationException

            plNewEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), pEx)
            plNewEx.ErrorNumber = enuExceptionNumber.AU4x4820_Test_Error

            Trace.TraceError("Error : " & plNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw plNewEx

        Finally
            poWorkBook = Nothing
            poSheet = Nothing
            poshape1 = Nothing
            poshape2 = Nothing
            poshape3 = Nothing
            poshape4 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim piProblem As ReadyState

            ' When the common tasks report None, every file in the plugin folders is closed before
            ' returning. A failure of that close is returned in place of the original result.
            piProblem = My.Component.TestComplete.CommonTasks(Resources)

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If piProblem.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim piCloseProblem As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If piCloseProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return piCloseProblem
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return piProblem
            End If

            ' The same edit-mode check used in PreTest guards the closing steps that follow.
            piProblem = My.Component.PreTest.IsInEditMode(Resources)

            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return piProblem
            End If


            ' Its result is not checked, so a failure to close the working file does not stop the
            ' remaining steps.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            piProblem = My.Component.TestComplete.CloseOtherFiles(Resources)
            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return piProblem
            End If

            ' The settings saved in PreInit are restored before the final close of the plugin
            ' folders' files.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            piProblem = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If piProblem.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return piProblem
            End If

        Catch plEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch pEx As Exception
            Dim plNewEx As WindowsApplicationException

            plNewEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), pEx)
            plNewEx.ErrorNumber = enuExceptionNumber.AU4x4820_TestComplete_Error

            Trace.TraceError("Error : " & plNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw plNewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Each phase's catch block sets one of these numbers on ErrorNumber, so a logged error
    ''' identifies the class and the phase it failed in.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4820_PreInit_Error = 2005753
        AU4x4820_Init_Error = 2005755
        AU4x4820_InitComplete_Error = 2005756
        AU4x4820_PreTest_Error = 2005757
        AU4x4820_Test_Error = 2005758
        AU4x4820_TestComplete_Error = 2005759
    End Enum

End Class
