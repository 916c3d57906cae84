' One test per unit of the 41xx series (views, slides, text basics): the learner's work through the
' stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' Every test asserts twice, in this order. First, the unit run with no action must not score 100,
''' so a grade that passes an untouched document fails the test. Then the same unit, run with the
''' action lambda, must score exactly 100. Some tests add further runs after that.
''' </summary>
Public Class UnitTests41

    <Fact>
    Public Sub AU2x4101_SplitsThePanesOfTheNewPresentation()
        Assert.NotEqual(100, Score(RunUnit("AU2x4101")))
        Assert.Equal(100, Score(RunUnit("AU2x4101", Sub()
                                                         ' SplitHorizontal and SplitVertical take percentages
                                                         ' of the document window, so 70 and 25 set pane
                                                         ' proportions rather than sizes in points.
                                                         App.ActiveWindow.SplitHorizontal = 70
                                                         App.ActiveWindow.SplitVertical = 25
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4102_SavesTheNewPresentationInTheExerciseFolder()
        Assert.NotEqual(100, Score(RunUnit("AU2x4102")))
        ' Path.Combine joins ExerciseFolder and the file name, so the file is saved in that folder
        ' under the unit's own id.
        Assert.Equal(100, Score(RunUnit("AU2x4102", Sub() Deck.SaveAs(Path.Combine(ExerciseFolder, "AU2x4102.pptx")))))
    End Sub

    <Fact>
    Public Sub AU2x4103_ShowsTheSlideSorter()
        Assert.NotEqual(100, Score(RunUnit("AU2x4103")))
        ' Setting ViewType switches the active window, not the presentation, to the slide sorter.
        Assert.Equal(100, Score(RunUnit("AU2x4103", Sub() App.ActiveWindow.ViewType = PpViewType.ppViewSlideSorter)))
    End Sub

    <Fact>
    Public Sub AU2x4104_ZoomsTheSlidePane()
        Assert.NotEqual(100, Score(RunUnit("AU2x4104")))
        Assert.Equal(100, Score(RunUnit("AU2x4104", Sub()
                                                         ' View.Zoom acts on the active pane, so pane 2 is
                                                         ' activated first; without that, the 75 percent zoom
                                                         ' could go to another pane.
                                                         App.ActiveWindow.Panes(2).Activate()
                                                         App.ActiveWindow.View.Zoom = 75
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4105_SelectsTheSecondSlideInNormalView()
        Assert.NotEqual(100, Score(RunUnit("AU2x4105")))
        ' Slide indexes are 1-based, so Slides(2) is the second slide, and selecting it through
        ' the collection is the graded action.
        Assert.Equal(100, Score(RunUnit("AU2x4105", Sub() Deck.Slides(2).Select())))
    End Sub

    <Fact>
    Public Sub AU2x4106_AddsAFourthSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4106")))
        ' AddSlide inserts at index 4 with the master's second custom layout; on a deck of three
        ' slides, that index appends it as the fourth.
        Assert.Equal(100, Score(RunUnit("AU2x4106", Sub() Deck.Slides.AddSlide(4, Deck.SlideMaster.CustomLayouts(2)))))
    End Sub

    <Fact>
    Public Sub AU2x4107_DeletesTheFourthSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4107")))
        Assert.Equal(100, Score(RunUnit("AU2x4107", Sub() Deck.Slides(4).Delete())))
    End Sub

    <Fact>
    Public Sub AU2x4108_SavesThePresentation()
        Assert.NotEqual(100, Score(RunUnit("AU2x4108")))
        ' Save writes to the presentation's existing path, unlike 4102, which chooses the exercise
        ' folder through SaveAs.
        Assert.Equal(100, Score(RunUnit("AU2x4108", Sub() Deck.Save())))
    End Sub

    <Fact>
    Public Sub AU2x4109_TypesATitleAndTwoLevelsOfText()
        Assert.NotEqual(100, Score(RunUnit("AU2x4109")))
        Assert.Equal(100, Score(RunUnit("AU2x4109", Sub()
                                                         Dim oSlide As Slide = Deck.Slides(3)
                                                         ' The layout is set before any text, so shapes 1 and
                                                         ' 2 are written after the object layout has been
                                                         ' applied.
                                                         oSlide.Layout = PpSlideLayout.ppLayoutObject
                                                         oSlide.Shapes(1).TextFrame.TextRange.Text = "Our results"
                                                         ' vbCr splits the text into two paragraphs:
                                                         ' paragraph 1 is "Sales grew" and paragraph 2 is "By
                                                         ' ten percent", which the next line demotes to level
                                                         ' 2.
                                                         oSlide.Shapes(2).TextFrame.TextRange.Text = "Sales grew" & vbCr & "By ten percent"
                                                         oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(2).IndentLevel = 2
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4110_DeletesTheThirdSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4110")))
        ' Deleting slide 3 moves every later slide down one index.
        Assert.Equal(100, Score(RunUnit("AU2x4110", Sub() Deck.Slides(3).Delete())))
    End Sub

    <Fact>
    Public Sub AU2x4111_MovesTheSecondSlideAfterTheFourth()
        Assert.NotEqual(100, Score(RunUnit("AU2x4111")))
        ' MoveTo(4) takes the slide out and puts it back at index 4: the order A B C D becomes A C
        ' D B, so B ends up after the former fourth slide.
        Assert.Equal(100, Score(RunUnit("AU2x4111", Sub() Deck.Slides(2).MoveTo(4))))
    End Sub

    <Fact>
    Public Sub AU2x4113_DeletesTheCommentAndWritesNotes()
        Assert.NotEqual(100, Score(RunUnit("AU2x4113")))
        Assert.Equal(100, Score(RunUnit("AU2x4113", Sub()
                                                         ' The comment is deleted through slide 3's Comments
                                                         ' collection, indexed from 1. The notes text goes to
                                                         ' the second shape of that same slide's notes page.
                                                         Deck.Slides(3).Comments(1).Delete()
                                                         Deck.Slides(3).NotesPage.Shapes(2).TextFrame.TextRange.Text = "Mention the new budget"
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4114_CorrectsTheSpellingMistakes()
        Assert.NotEqual(100, Score(RunUnit("AU2x4114")))
        Assert.Equal(100, Score(RunUnit("AU2x4114", Sub()
                                                         Dim oText As TextRange = Deck.Slides(2).Shapes(2).TextFrame.TextRange
                                                         ' Each Replace changes the first match in the range,
                                                         ' so one call per misspelling is enough when each
                                                         ' wrong word occurs once.
                                                         oText.Replace("recieve", "receive")
                                                         oText.Replace("beleive", "believe")
                                                     End Sub)))
        ' The second wrong word deleted rather than corrected.
        Assert.Equal(0, Score(RunUnit("AU2x4114", Sub()
                                                       Dim oText As TextRange = Deck.Slides(2).Shapes(2).TextFrame.TextRange
                                                       oText.Replace("recieve", "receive")
                                                       ' With one word corrected and the other removed, the
                                                       ' grade is 0, not half marks, so this unit gives no
                                                       ' partial credit for getting one word right.
                                                       oText.Replace("beleive", "")
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4115_ReplacesAWordWithASynonym()
        Assert.NotEqual(100, Score(RunUnit("AU2x4115")))
        ' Paragraphs(4).Words(1) narrows the range to the first word of the fourth paragraph, and
        ' writing its Text replaces only that word in place.
        Assert.Equal(100, Score(RunUnit("AU2x4115", Sub() Deck.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(4).Words(1).Text = "glad")))
    End Sub

    <Fact>
    Public Sub AU2x4116_ReplacesAWordEverywhere()
        Assert.NotEqual(100, Score(RunUnit("AU2x4116")))
        Assert.Equal(100, Score(RunUnit("AU2x4116", Sub()
                                                         ' Every shape of every slide is visited, so the word
                                                         ' is replaced across the whole deck rather than only
                                                         ' on the current slide.
                                                         For Each oSlide As Slide In Deck.Slides
                                                             For Each oShape As Shape In oSlide.Shapes
                                                                 ' Replace returns Nothing once no match remains, so
                                                                 ' the empty loop repeats until no "car" is left in
                                                                 ' the shape. It ends only because "coach" itself
                                                                 ' does not contain "car".
                                                                 While oShape.TextFrame.TextRange.Replace("car", "coach") IsNot Nothing
                                                                 End While
                                                             Next
                                                         Next
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4112_SlideThreeGetsTheObjectLayoutAndATwoLineTitle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4112")))
        Assert.Equal(100, Score(RunUnit("AU2x4112", Sub()
                                                         ' The object layout is applied first; then the
                                                         ' second shape receives two paragraphs separated by
                                                         ' vbCr.
                                                         Deck.Slides(3).Layout = PpSlideLayout.ppLayoutObject
                                                         Deck.Slides(3).Shapes(2).TextFrame.TextRange.Text = "Slide 3 title" & vbCr & "Second line"
                                                     End Sub)))
        ' A second line of two characters is graded wrong, not an error.
        Assert.Equal(0, Score(RunUnit("AU2x4112", Sub()
                                                       Deck.Slides(3).Layout = PpSlideLayout.ppLayoutObject
                                                       ' Only the second line differs from the passing run
                                                       ' ("AB" instead of "Second line"), so the 0 comes
                                                       ' from that line alone.
                                                       Deck.Slides(3).Shapes(2).TextFrame.TextRange.Text = "Slide 3 title" & vbCr & "AB"
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4117_ShowsTheThirdSlideInASlideShow()
        Assert.NotEqual(100, Score(RunUnit("AU2x4117")))
        ' Run starts the show and returns its window; GotoSlide(3) then moves that show's view to
        ' the third slide.
        Assert.Equal(100, Score(RunUnit("AU2x4117", Sub() Deck.SlideShowSettings.Run().View.GotoSlide(3))))
        ' The learner closed PowerPoint: TestComplete reports None, not the Ok of emptying the folders.
        Using oManager = HostRunner.LoadManager(GetType(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Manager).Assembly)
            Dim oUnit = HostRunner.CreateUnit(oManager, "AU2x4117")
            ' RunPhases runs the unit with App.Quit as the learner's action, so PowerPoint has
            ' closed before TestComplete is called.
            HostRunner.RunPhases(oUnit, Sub() App.Quit())
            Assert.Equal(ReadyState.EnuReadyState.None, oUnit.TestComplete().ReadyState)
        End Using
    End Sub

    <Fact>
    Public Sub AU2x4118_SetsTheSlidesTo16By9()
        Assert.NotEqual(100, Score(RunUnit("AU2x4118")))
        ' SlideSize takes a preset from an enumeration; the on-screen 16:9 preset applies to every
        ' slide of the deck.
        Assert.Equal(100, Score(RunUnit("AU2x4118", Sub() Deck.PageSetup.SlideSize = PpSlideSizeType.ppSlideSizeOnScreen16x9)))
    End Sub

    <Fact>
    Public Sub AU2x4119_PreviewsAllSlidesAsHandoutsOfTwo()
        Assert.NotEqual(100, Score(RunUnit("AU2x4119")))
        Assert.Equal(100, Score(RunUnit("AU2x4119", Sub()
                                                         ' Print preview is switched on first, so
                                                         ' ActiveWindow.View refers to the preview, whose
                                                         ' PrintOptions then take the two-slides-per-page
                                                         ' handout output.
                                                         App.ActiveWindow.ViewType = PpViewType.ppViewPrintPreview
                                                         App.ActiveWindow.View.PrintOptions.OutputType = PpPrintOutputType.ppPrintOutputTwoSlideHandouts
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4120_CreatesANewPresentation()
        Assert.NotEqual(100, Score(RunUnit("AU2x4120")))
        ' Presentations.Add opens a new, separate presentation; the lambda discards the object it
        ' returns.
        Assert.Equal(100, Score(RunUnit("AU2x4120", Sub() App.Presentations.Add())))
    End Sub

    <Fact>
    Public Sub AU2x4121_AppliesTheTheme()
        Assert.NotEqual(100, Score(RunUnit("AU2x4121")))
        ' TestFile gives the path of the theme file, which ApplyTheme applies to the deck.
        Assert.Equal(100, Score(RunUnit("AU2x4121", Sub() Deck.ApplyTheme(TestFile("Urban.thmx")))))
    End Sub

End Class
