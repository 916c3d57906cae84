Imports Microsoft.Win32
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>The rules every unit shares: PreTest's checks of Word and of the exercise document, TestComplete's
''' restore of the user's settings, and the component Manager's jobs (BeforeQuit, show/hide, layout, dispose).</summary>
<Collection("Word")>
Public Class SharedRules

    ''' <summary>
    ''' Runs the unit with the learner's step and expects exactly four recorded phases (PreInit,
    ''' Init, InitComplete, PreTest), which means PreTest stopped the run. It returns that PreTest
    ''' state so each test can check the ReadyState and the learner's message.
    ''' </summary>
    Private Shared Function PreTestOf(ByVal unit As String, ByVal learner As Action(Of MsWord.Application)) As ReadyState
        Dim oRun = Run(unit, learner)
        ' A run that gets past PreTest records all six phases. Four is the only count that proves
        ' the stop came at PreTest.
        Assert.Equal(4, oRun.States.Count)
        Return oRun.States("PreTest")
    End Function

    ''' <summary>
    ''' The Find and Replace dialogs are opened through their ribbon command names with ExecuteMso.
    ''' Both must give the same wait message.
    ''' </summary>
    <Theory>
    <InlineData("FindDialog", "Please close the dialog box open in Word.")>
    <InlineData("ReplaceDialog", "Please close the dialog box open in Word.")>
    Public Sub PreTest_WaitsWhileADialogIsOpen(ByVal command As String, ByVal message As String)
        ' The learner leaves the dialog open, so PreTest finds Word busy and waits instead of
        ' starting over.
        Dim oState = PreTestOf("AU3x4110", Sub(w) w.CommandBars.ExecuteMso(command))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oState.ReadyState)
        Assert.Equal(message, oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTest_StartsAgainWhenWordWasClosed()
        ' Quitting Word in the learner's step means PreTest finds no Word at all. That restarts
        ' the exercise; the learner is not asked to act.
        Dim oState = PreTestOf("AU3x4110", Sub(w) w.Quit())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
        Assert.Equal("Word was closed. The exercise starts again.", oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTest_StartsAgainWhenTheDocumentWasClosed()
        ' Close(False) closes the exercise document without saving, so PreTest can no longer find
        ' it open.
        Dim oState = PreTestOf("AU3x4110", Sub(w) w.ActiveDocument.Close(False))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
        Assert.Equal("The exercise document is not open. The exercise starts again.", oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTest_WaitsWhileAnotherDocumentIsActive()
        ' Documents.Add makes a new blank document active while the exercise document stays open.
        ' That is a case to wait on, not to restart.
        Dim oState = PreTestOf("AU3x4110", Sub(w) w.Documents.Add())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oState.ReadyState)
        Assert.Equal("Please make the exercise document the active document.", oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTest_StartsAgainWhenAParagraphWasAdded()
        ' InsertAfter with a trailing vbCr adds one paragraph mark, so the paragraph count goes up
        ' by exactly one.
        Dim oState = PreTestOf("AU3x4110", Sub(w) w.ActiveDocument.Content.InsertAfter("A new paragraph" & vbCr))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
        Assert.Equal("The number of paragraphs of the document changed. The exercise starts again.", oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTest_StartsAgainWhenABookmarkWasDeleted()
        ' Deleting the bookmark e01 is enough for PreTest to judge the document as changed too
        ' much.
        Dim oState = PreTestOf("AU3x4110", Sub(w) w.ActiveDocument.Bookmarks("e01").Delete())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
        Assert.Equal("The exercise document was changed too much. The exercise starts again.", oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTest_StartsAgainWhenTheTableChanged()
        ' Only the ReadyState is checked here; the message for a changed table is not compared.
        Dim oState = PreTestOf("AU3x4505", Sub(w) w.ActiveDocument.Tables(1).Rows.Add())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
    End Sub

    <Fact>
    Public Sub PreTest_StartsAgainWhenTheThemeChanged()
        ' The theme file is found by going one folder up from Word's program path into Document
        ' Themes. Applying the Office theme to AU3x4113 counts as a theme change.
        Dim oState = PreTestOf("AU3x4113", Sub(w) w.ActiveDocument.ApplyDocumentTheme(w.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdProgramPath) & "\..\Document Themes\Office.thmx"))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oState.ReadyState)
        Assert.Equal("The document theme was changed.", oState.MessageBoxContent.Message)
    End Sub

    ''' <summary>
    ''' The key under the current user where Word's options live. The test below watches the
    ''' SQLSecurityCheck value there.
    ''' </summary>
    Private Const WordOptions As String = "Software\Microsoft\Office\12.0\Word\Options"

    <Fact>
    Public Sub TestComplete_RestoresTheUsersSettingsAndEmptiesTheWorkingFolder()
        ' Prepare runs first, so the one-time Office setup happens before the value is deleted.
        ' The deletion below is then the state the unit starts from.
        Prepare()
        ' CreateSubKey opens the key or creates it. DeleteValue with False does not throw when the
        ' value is already absent, so the run always starts without the value.
        Registry.CurrentUser.CreateSubKey(WordOptions).DeleteValue("SQLSecurityCheck", False)
        Dim sDuring As String = Nothing
        Dim sWorkingFolder As String = Nothing
        ' The learner's step records the value while the exercise is running, notes the exercise
        ' document's folder, and changes a user setting (UserAddress) for TestComplete to deal
        ' with.
        Dim oRun = Run("AU3x4110", Sub(w)
                                       sDuring = Registry.CurrentUser.OpenSubKey(WordOptions).GetValue("SQLSecurityCheck").ToString()
                                       sWorkingFolder = w.ActiveDocument.Path
                                       w.UserAddress = "Somewhere else"
                                   End Sub)
        ' All six phases ran, so TestComplete's restore and cleanup have happened by the asserts
        ' below.
        Assert.Equal(6, oRun.States.Count)
        ' While the exercise ran, the value was "0". After TestComplete, it must be absent again,
        ' as it was before, and the working folder must have no files left.
        Assert.Equal("0", sDuring)
        Assert.Null(Registry.CurrentUser.OpenSubKey(WordOptions).GetValue("SQLSecurityCheck"))
        Assert.Empty(Directory.GetFiles(sWorkingFolder))
    End Sub

    ''' <summary>With Word closed before TestComplete, TestComplete empties the folders and still reports Word gone.</summary>
    <Theory>
    <InlineData("AU3x4312"), InlineData("AU3x4506"), InlineData("AU3x4910")>
    Public Sub TestComplete_ReportsWordClosed(ByVal unit As String)
        ' TestCompleteAfterWordQuits runs PreInit, Init and InitComplete, quits Word, then calls
        ' TestComplete. With Word gone, the expected state is None, not Ok.
        Assert.Equal(ReadyState.EnuReadyState.None, TestCompleteAfterWordQuits(unit).ReadyState)
    End Sub

    ''' <summary>The runner hands Word to the learner with its screen updating again, and asks BeforeQuit when the
    ''' learner quits: with a dialog box left open in Word, the Manager refuses.</summary>
    <Fact>
    Public Sub Manager_BeforeQuitRefusesWhileWordShowsADialog()
        ' Captures what the runner writes, so the BeforeQuit answer and its message box can be
        ' checked as text.
        Dim oOutput As New StringWriter
        Dim bUpdating As Boolean
        ' In the learner's step, ScreenUpdating is read first. Opening the Find dialog afterwards
        ' cannot affect what was recorded, and the dialog stays open when the runner asks
        ' BeforeQuit.
        HostRunner.Run(Part, "AU3x4110", Sub()
                                             bUpdating = Word.ScreenUpdating
                                             Word.CommandBars.ExecuteMso("FindDialog")
                                         End Sub, oOutput)
        Assert.True(bUpdating)
        ' Only the end of the output is compared. The last two lines must be the refused
        ' BeforeQuit and the indented box message, each ending with Environment.NewLine.
        Assert.EndsWith("BeforeQuit: False" & Environment.NewLine & "  box: Please close the dialog box open in Word." & Environment.NewLine, oOutput.ToString())
    End Sub

    ''' <summary>
    ''' The Word process the component's ApplicationManager holds. It lets the test check that the
    ''' process has ended after the Manager is disposed.
    ''' </summary>
    Private Shared ReadOnly Property AppManagerProcess As Process
        Get
            Return Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.ApplicationManager.getProcess
        End Get
    End Property

    <Fact>
    Public Sub Manager_BeforeQuitClosesTheFindBoxOfTheFindUnits()
        ' The Manager is disposed at the end of the Using block whatever the asserts do.
        Using oManager = HostRunner.LoadManager(Part)
            ' AU3x4306 is one of the find units. The same open Find dialog that makes AU3x4110
            ' refuse in the test above is closed here instead.
            HostRunner.RunPhases(HostRunner.CreateUnit(oManager, "AU3x4306"), Sub() Word.CommandBars.ExecuteMso("FindDialog"))
            Dim oContent As MessageBoxContent = Nothing
            ' The message box content comes back through oContent but is not checked. Only the
            ' True answer and the missing window matter here.
            Assert.True(oManager.BeforeQuit(oContent))
            ' No dialog window titled "Find and Replace" may remain after BeforeQuit.
            Assert.Equal(IntPtr.Zero, OfficeStandIn.Desktop.FindWindow(OfficeStandIn.Desktop.DialogClass, "Find and Replace"))
        End Using
    End Sub

    <Fact>
    Public Sub Manager_ShowsHidesAndSuspendsWordThenQuitsItOnDispose()
        ' Declared outside the Using block so the process can still be checked after the Manager
        ' is disposed.
        Dim oProcess As Process
        Using oManager = HostRunner.LoadManager(Part)
            HostRunner.RunPhases(HostRunner.CreateUnit(oManager, "AU3x4102"))
            ' Each call is paired with the Word property it must change: HideApplication and
            ' ShowApplication set Visible, while Suspend and ResumeApplicationLayout set
            ' ScreenUpdating.
            oManager.HideApplication()
            Assert.False(Word.Visible)
            oManager.ShowApplication()
            Assert.True(Word.Visible)
            oManager.SuspendApplicationLayout()
            Assert.False(Word.ScreenUpdating)
            oManager.ResumeApplicationLayout()
            Assert.True(Word.ScreenUpdating)
            ' Taken before disposal, because afterwards Word is Nothing and there is no process
            ' left to ask for.
            oProcess = AppManagerProcess
            Assert.False(oProcess.HasExited)
        End Using
        ' Disposing the Manager must end Word's process and clear the Application the host hands
        ' out.
        Assert.True(oProcess.HasExited)
        Assert.Null(Word)
    End Sub

End Class
