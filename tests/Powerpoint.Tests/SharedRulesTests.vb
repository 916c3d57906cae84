' The rules every unit of the presentation part rests on: every unit runs its six phases from the host
' runner, the checks PreTest makes before grading (tags, slides), what TestComplete puts back, and the
' component Manager's jobs.
Imports System.Xml.Linq
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32

''' <summary>
''' These tests check behaviour common to all units through the same RunUnit host, reading expected
''' message texts from the part's Resources.xml so they follow its string table.
''' </summary>
Public Class SharedRulesTests

    ''' <summary>Every unit the part ships strings for.</summary>
    Public Shared Function AllUnits() As IEnumerable(Of Object())
        ' Reads Data/Resources.xml beside the Manager assembly and yields one single-item argument
        ' array per unit element, holding its name attribute, as MemberData needs.
        Dim sData As String = Path.Combine(Path.GetDirectoryName(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly.Location), "Data", "Resources.xml")
        Return XDocument.Load(sData).Root.Elements("unit").Select(Function(u) New Object() {u.Attribute("name").Value})
    End Function

    <Theory>
    <MemberData(NameOf(AllUnits))>
    Public Sub EveryUnitRunsItsPhasesFromTheHostRunner(ByVal unit As String)
        RunUnit(unit)
        ' After a run with no learner action, no process with the program's name may remain, so
        ' each unit must close the program it started.
        Assert.Empty(Process.GetProcessesByName(Application.ProcessName))
    End Sub

    ''' <summary>PreTest's state when the learner left the presentation of AU2x4112 (5 slides) as the action leaves it.</summary>
    Private Shared Function PreTestOf(ByVal learner As Action) As ReadyState
        ' Every case here must be stopped by PreTest, so no Result is produced; the PreTest state
        ' is returned for its ReadyState and message.
        Dim oRun As UnitRun = RunUnit("AU2x4112", learner)
        Assert.Null(oRun.Result)
        Return oRun.States("PreTest")
    End Function

    Private Shared Function Message(ByVal key As String) As String
        Dim sData As String = Path.Combine(Path.GetDirectoryName(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly.Location), "Data", "Resources.xml")
        ' Looks up the first string element whose name attribute equals the key; First throws on
        ' an unknown key, which fails the calling test.
        Return XDocument.Load(sData).Root.Elements("string").First(Function(e) e.Attribute("name").Value = key).Value
    End Function

    <Fact>
    Public Sub SlidesOkStartsAgainWhenSlidesWereAddedDeletedOrMoved()
        ' Adding slide 6 to the five-slide deck and deleting slide 2 both change the count and
        ' expect General_Message_B. Moving slide 1 to position 5 keeps five slides but changes
        ' their order, and expects General_Message_E instead.
        Dim oAdded As ReadyState = PreTestOf(Sub() Deck.Slides.AddSlide(6, Deck.SlideMaster.CustomLayouts(2)))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oAdded.ReadyState)
        Assert.Equal(Message("General_Message_B"), oAdded.MessageBoxContent.Message)
        Dim oDeleted As ReadyState = PreTestOf(Sub() Deck.Slides(2).Delete())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDeleted.ReadyState)
        Assert.Equal(Message("General_Message_B"), oDeleted.MessageBoxContent.Message)
        Dim oMoved As ReadyState = PreTestOf(Sub() Deck.Slides(1).MoveTo(5))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMoved.ReadyState)
        Assert.Equal(Message("General_Message_E"), oMoved.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub PreTestFindsTheTaggedActiveWorkingPresentation()
        ' Removing the Identite tag and closing the deck both ask the learner to start again, with
        ' messages D and C. Adding another presentation is the one case here that waits for a
        ' manual action instead, with message A.
        Dim oUntagged As ReadyState = PreTestOf(Sub() Deck.Tags.Delete("Identite"))
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oUntagged.ReadyState)
        Assert.Equal(Message("General_Message_D"), oUntagged.MessageBoxContent.Message)
        Dim oOther As ReadyState = PreTestOf(Sub() App.Presentations.Add())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oOther.ReadyState)
        Assert.Equal(Message("General_Message_A"), oOther.MessageBoxContent.Message)
        Dim oClosed As ReadyState = PreTestOf(Sub() Deck.Close())
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oClosed.ReadyState)
        Assert.Equal(Message("General_Message_C"), oClosed.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub TagChecksFindShapesByTagInsideGroups()
        Dim oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag
        RunUnit("AU2x4318", Sub()
                                ' After shapes 2 and 3 of slide 1 are grouped,
                                ' CheckPresentationShape with True finds the tagged shape at
                                ' ShapeLevel 1, and with False reports LessShape. The deck-wide
                                ' CountTag is 4, and it drops to 3 once slide 4 loses its Identite
                                ' tag.
                                Deck.Slides(1).Shapes.Range(New Object() {2, 3}).Group()
                                Dim oInGroup = oTag.CheckPresentationShape(Deck, 1, "JALRALOR3", True)
                                Assert.True(oInGroup.ShapeFound)
                                Assert.Equal(1, oInGroup.ShapeLevel)
                                Assert.True(oTag.CheckPresentationShape(Deck, 1, "JALRALOR3", False).LessShape)
                                Assert.Equal(1, oTag.CountTagShape(Deck, 1, "JALRALOR1"))
                                Assert.Equal(4, oTag.CountTag(Deck))
                                Deck.Slides(4).Tags.Delete("Identite")
                                Assert.Equal(3, oTag.CountTag(Deck))
                            End Sub)
    End Sub

    <Fact>
    Public Sub LayoutTagChecksFindAnUntaggedLayoutOnEveryMaster()
        ' AU2x4506's InitComplete tags the first shape of every layout of its two masters.
        Dim oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag
        ' On the deck as InitComplete leaves it, design 2's master passes CheckDesignLayoutSM.
        ' Removing the tag from the first shape of that master's first layout makes PreTest ask to
        ' start again, with message D.
        RunUnit("AU2x4506", Sub() Assert.True(oTag.CheckDesignLayoutSM(Deck, 2).SlideMasterOk))
        Dim oUntagged As ReadyState = RunUnit("AU2x4506", Sub() Deck.Designs(2).SlideMaster.CustomLayouts(1).Shapes(1).Tags.Delete("Identite")).States("PreTest")
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oUntagged.ReadyState)
        Assert.Equal(Message("General_Message_D"), oUntagged.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub TestCompletePutsTheUserSettingsBackAndEmptiesTheExerciseFolder()
        OfficeStandIn.Installation.Ensure()
        ' Seeds the recent-folder values in the current user's registry before the run. During the
        ' learner's step, PictureDir must point at the exercise folder. After TestComplete, both
        ' seeded values must be back, the exercise folder must be empty, and App must be Nothing.
        Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\12.0\Powerpoint\RecentFolderList")
            oKey.SetValue("Default", "/home/someone/Decks")
            oKey.SetValue("PictureDir", "/home/someone/Pictures")
        End Using
        ' Set inside the lambda so the value read during the learner's step can be checked after
        ' the run.
        Dim sDuring As String = Nothing
        Dim oRun As UnitRun = RunUnit("AU2x4103", Sub()
                                                      Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Powerpoint\RecentFolderList")
                                                          sDuring = CStr(oKey.GetValue("PictureDir"))
                                                      End Using
                                                  End Sub)
        Assert.Equal(ReadyState.EnuReadyState.Ok, oRun.States("TestComplete").ReadyState)
        Assert.Equal(ExerciseFolder, sDuring)
        Using oKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\12.0\Powerpoint\RecentFolderList")
            Assert.Equal("/home/someone/Decks", CStr(oKey.GetValue("Default")))
            Assert.Equal("/home/someone/Pictures", CStr(oKey.GetValue("PictureDir")))
        End Using
        Assert.Empty(Directory.GetFileSystemEntries(ExerciseFolder))
        Assert.Null(App)
    End Sub

    <Fact>
    Public Sub TheManagerSetsThePathsLetsTheClientQuitAndClosesTheApplication()
        OfficeStandIn.Installation.Ensure()
        ' Loads the Manager without running a unit: its paths object must be the part's Paths
        ' type, with SourceFilePath being the Data folder beside the assembly. BeforeQuit returns
        ' True with no box both before and after a unit's phases. One program process remains
        ' until Dispose ends it.
        Dim oManager = HostRunner.LoadManager(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly)
        Dim oPaths = Assert.IsType(Of Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)(oManager.pioPaths)
        Assert.Equal(Path.Combine(Path.GetDirectoryName(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly.Location), "Data"), oPaths.SourceFilePath)
        Dim oBox As MessageBoxContent = Nothing
        Assert.True(oManager.BeforeQuit(oBox))
        Assert.Null(oBox)
        Dim oUnit = HostRunner.CreateUnit(oManager, "AU2x4103")
        HostRunner.RunPhases(oUnit)
        Assert.True(oManager.BeforeQuit(oBox))
        Assert.Single(Process.GetProcessesByName(Application.ProcessName))
        oManager.Dispose()
        Assert.Empty(Process.GetProcessesByName(Application.ProcessName))
    End Sub

    <Fact>
    Public Sub TheUnitTakesThePresentationProgramItStartedBesideAnotherOne()
        OfficeStandIn.Installation.Ensure()
        ' Another process with the program's name is started first, and the learner action asserts
        ' that the unit's process id differs from it. The other process is killed in Finally so
        ' the process counts in later tests are not thrown off.
        Using oOther As Process = OfficeStandIn.Installation.StartProcess(Application.ProcessName)
            Try
                Dim oRun As UnitRun = RunUnit("AU2x4103", Sub() Assert.NotEqual(oOther.Id, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.getProcess.Id))
                Assert.Equal(ReadyState.EnuReadyState.Ok, oRun.States("TestComplete").ReadyState)
            Finally
                oOther.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheRunnerFocusesTheApplicationForTheLearnerAndAsksBeforeQuit()
        OfficeStandIn.Installation.Ensure()
        Dim oOutput As New StringWriter
        ' The learner action runs while the program is handed to the learner, so its assert checks
        ' the window state at that moment. The dialog it opens is still open when BeforeQuit is
        ' asked.
        Dim oLearner As Action = Sub()
                                     ' Handed the exercise, the learner finds PowerPoint focused (its window maximized).
                                     Assert.Equal(PpWindowState.ppWindowMaximized, App.WindowState)
                                     ' A dialog box of the program left open: the client may not quit yet.
                                     App.CommandBars.ExecuteMso("FilePublishSlides")
                                 End Sub
        HostRunner.Run(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly, "AU2x4103", oLearner, oOutput)
        ' The runner prints the BeforeQuit answer into oOutput, then on the next line two spaces,
        ' "box: " and the box's message; the test matches that exact text.
        Assert.Contains("BeforeQuit: False" & Environment.NewLine & "  box: " & Message("General_Message_AL"), oOutput.ToString())
    End Sub

End Class
