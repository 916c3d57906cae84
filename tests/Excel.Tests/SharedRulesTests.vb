' The rules every unit of the spreadsheet part rests on: the checks PreTest makes before grading, what
' TestComplete puts back, and the component Manager's jobs (BeforeQuit, show/hide, layout, dispose).
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32

''' <summary>
''' Several tests here call HostRunner directly (LoadManager, CreateUnit, RunPhases, Run) rather
''' than RunUnit, so they can look at the application, the registry and the runner's transcript both
''' while the manager is loaded and after it is disposed.
''' </summary>
Public Class SharedRulesTests

    Private Shared ReadOnly Property Part As Reflection.Assembly
        Get
            OfficeStandIn.Installation.Ensure()
            Return GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Manager).Assembly
        End Get
    End Property

    ''' <summary>PreTest's state and message when the learner left the workbook as the action leaves it.</summary>
    Private Shared Function PreTestOf(ByVal learner As Action) As ReadyState
        ' A null Result shows that grading never took place once PreTest refused.
        Dim oRun As UnitRun = RunUnit("AU4x4108", learner)
        Assert.Null(oRun.Result)
        Return oRun.States("PreTest")
    End Function

    <Fact>
    Public Sub PreTestWaitsWhileTheLearnerIsStillAtWork()
        ' Two ways of leaving work unfinished give the wait state: edit mode left on gives
        ' "Message AL.", and an extra workbook added gives "Message A.".
        Dim oEditing As ReadyState = PreTestOf(Sub() App.SetEditMode(True))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oEditing.ReadyState)
        Assert.Equal("Message AL.", oEditing.MessageBoxContent.Message)
        Dim oOtherBook As ReadyState = PreTestOf(Sub() App.Workbooks.Add())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oOtherBook.ReadyState)
        Assert.Equal("Message A.", oOtherBook.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTestStartsAgainWhenTheWorkbookWasSpoilt()
        ' Each key is the message expected for its action, and each of these four cases must end
        ' PreTest with ShowDialogAndStartAgain rather than a wait.
        Dim tCases As New Dictionary(Of String, Action) From {
            {"Message C.", Sub() Book.Close(False)},
            {"Message D.", Sub() Book.Windows(1).Visible = False},
            {"Message B.", Sub() Book.Sheets.Add()},
            {"Message O.", Sub() Sheet(2).Name = "Other"}}
        For Each kv In tCases
            Dim oState As ReadyState = PreTestOf(kv.Value)
            Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
            Assert.Equal(kv.Key, oState.MessageBoxContent.Message)
        Next
        ' Deleting the D11 comment on sheet 2 gets the same "Message D." as hiding the window;
        ' only the message is checked here, not the state.
        Assert.Equal("Message D.", PreTestOf(Sub() Sheet(2).Range("D11").Comment.Delete()).MessageBoxContent.Message)
    End Sub

    Private Const ToolbarsKey As String = "Software\Microsoft\Office\12.0\Common\Toolbars"

    ''' <summary>
    ''' Reads the current user's ScreenTipScheme as an integer, so the test can compare the value
    ''' during the learner's work with the value after the run.
    ''' </summary>
    Private Shared Function ScreenTips() As Integer
        Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(ToolbarsKey)
            Return CInt(oKey.GetValue("ScreenTipScheme"))
        End Using
    End Function

    <Fact>
    Public Sub TestCompletePutsTheUserSettingsBackAndEmptiesTheExerciseFolder()
        OfficeStandIn.Installation.Ensure()
        ' Setting 2 beforehand lets the test tell the user's own value apart from the 0 seen
        ' during the work, and then check that 2 comes back.
        Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey(ToolbarsKey, True)
            oKey.SetValue("ScreenTipScheme", 2, RegistryValueKind.DWord)
        End Using
        ' The starting values -1 and xlCommentAndIndicator differ from the values the asserts
        ' below expect, so those asserts fail if the learner action never ran.
        Dim sDuringWork As String = Nothing, iTipsDuringWork As Integer = -1
        Dim eIndicatorDuringWork As XlCommentDisplayMode = XlCommentDisplayMode.xlCommentAndIndicator
        Using oManager = HostRunner.LoadManager(Part)
            Dim oRun As UnitRun = HostRunner.RunPhases(HostRunner.CreateUnit(oManager, "AU4x4106"),
                                                       Sub()
                                                           sDuringWork = App.DefaultFilePath
                                                           eIndicatorDuringWork = App.DisplayCommentIndicator
                                                           iTipsDuringWork = ScreenTips()
                                                       End Sub)
            Assert.Equal(ReadyState.EnuReadyState.Ok, oRun.States("TestComplete").ReadyState)
            ' Still inside the Using, after TestComplete: the default path is back to the
            ' Documents folder, the comment indicator is back to indicator-only and no workbook is
            ' left open.
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), App.DefaultFilePath)
            Assert.Equal(XlCommentDisplayMode.xlCommentIndicatorOnly, App.DisplayCommentIndicator)
            Assert.Equal(0, App.Workbooks.Count)
        End Using
        ' Checked after the manager is disposed: during the work the default path was
        ' ExerciseFolder, indicators were off and screen tips were 0, and afterwards the registry
        ' value is 2 again and the exercise folder holds no files.
        Assert.Equal(ExerciseFolder, sDuringWork)
        Assert.Equal(XlCommentDisplayMode.xlNoIndicator, eIndicatorDuringWork)
        Assert.Equal(0, iTipsDuringWork)
        Assert.Equal(2, ScreenTips())
        Assert.Empty(Directory.GetFiles(ExerciseFolder))
    End Sub

    <Fact>
    Public Sub TheRunnerMakesTheClientsCallsAndAsksBeforeQuit()
        ' Each run writes its transcript to its own writer; the first leaves edit mode on, and the
        ' second only keeps the application object.
        Dim oBusy As New StringWriter, oDone As New StringWriter
        Dim oApp As Application = Nothing, bUpdating As Boolean = False
        HostRunner.Run(Part, "AU4x4106", Sub()
                                             bUpdating = App.ScreenUpdating
                                             App.SetEditMode(True)
                                         End Sub, oBusy)
        HostRunner.Run(Part, "AU4x4106", Sub() oApp = App, oDone)
        Assert.True(bUpdating)
        ' The application object kept from the second run is no longer visible once that run is
        ' over, while bUpdating shows that screen updating was on during the first run's work.
        Assert.False(oApp.Visible)
        ' The transcript ends with the BeforeQuit answer: False followed by the "Message AL." box
        ' while edit mode is still on, and True right after "TestComplete: Ok" when the run is
        ' clean.
        Assert.EndsWith("BeforeQuit: False" & Environment.NewLine & "  box: Message AL." & Environment.NewLine, oBusy.ToString())
        Assert.EndsWith("TestComplete: Ok" & Environment.NewLine & "BeforeQuit: True" & Environment.NewLine, oDone.ToString())
    End Sub

    <Fact>
    Public Sub TheManagerShowsPausesAndClosesTheApplication()
        ' Records App.Visible after a hide and then a show, and ScreenUpdating after
        ' SuspendApplicationLayout, in that order.
        Dim tSeen As New List(Of Boolean)
        Using oManager = HostRunner.LoadManager(Part)
            HostRunner.RunPhases(HostRunner.CreateUnit(oManager, "AU4x4106"),
                                 Sub()
                                     oManager.HideApplication()
                                     oManager.ShowApplication()
                                     tSeen.Add(App.Visible)
                                     oManager.SuspendApplicationLayout()
                                     tSeen.Add(App.ScreenUpdating)
                                 End Sub)
        End Using
        Assert.Equal(New Boolean() {True, False}, tSeen.ToArray())
        ' After the manager is disposed, App, which reads AppManager.Application, is Nothing and
        ' no process is left with the name held in _Application.ProcessName.
        Assert.Null(App)
        Assert.Empty(Process.GetProcessesByName(Microsoft.Office.Interop.Excel._Application.ProcessName))
    End Sub

End Class
