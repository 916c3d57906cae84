' One test per unit of the 42xx series (text formatting): the learner's work through the stand-in, then
' the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

''' <summary>
''' Most tests work on slide 3's second shape. Word and paragraph numbers count across that shape's
''' whole text unless a Paragraphs call narrows them first.
''' </summary>
Public Class UnitTests42

    ''' <summary>The n-th word of a shape's text on a slide, without its trailing space.</summary>
    Private Shared Function Word(ByVal slide As Integer, ByVal shape As Integer, ByVal n As Integer) As TextRange
        ' For the text "Buy oak chairs", Word(s, h, 2) returns "oak" and not "oak ", so formatting
        ' set through the result stops at the end of the word.
        Return Deck.Slides(slide).Shapes(shape).TextFrame.TextRange.Words(n).TrimText
    End Function

    <Fact>
    Public Sub AU2x4201_UnderlinesAndColoursOneWord()
        Assert.NotEqual(100, Score(RunUnit("AU2x4201")))
        Assert.Equal(100, Score(RunUnit("AU2x4201", Sub()
                                                         ' Word is called once per property, and each call
                                                         ' returns a new range over the same word. RGB stores
                                                         ' red in the low byte, so &HC0 is red 192 with no
                                                         ' green or blue.
                                                         Word(3, 2, 3).Font.Underline = MsoTriState.msoTrue
                                                         Word(3, 2, 3).Font.Color.RGB = &HC0
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4202_ChangesTheFontOfOneWord()
        Assert.NotEqual(100, Score(RunUnit("AU2x4202")))
        Assert.Equal(100, Score(RunUnit("AU2x4202", Sub() Word(3, 2, 3).Font.Name = "Arial")))
    End Sub

    <Fact>
    Public Sub AU2x4203_ReplacesOneWordWithoutRetypingTheLine()
        Assert.NotEqual(100, Score(RunUnit("AU2x4203")))
        ' Paragraphs(5).Words(2) is the second word of the fifth paragraph, and assigning its Text
        ' swaps only that word.
        Assert.Equal(100, Score(RunUnit("AU2x4203", Sub() Deck.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(5).Words(2).Text = "Wood")))
        ' Rewriting the paragraph's first nine characters as one block is expected to score 0,
        ' while replacing only the word scores 100.
        Assert.Equal(0, Score(RunUnit("AU2x4203", Sub() Deck.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(5).Characters(1, 9).Text = "Solid Wood")))
    End Sub

    <Fact>
    Public Sub AU2x4204_EnlargesOneWord()
        Assert.NotEqual(100, Score(RunUnit("AU2x4204")))
        ' Word 11 counts across all paragraphs of the shape, not within one paragraph, and
        ' Font.Size is given in points.
        Assert.Equal(100, Score(RunUnit("AU2x4204", Sub() Word(3, 2, 11).Font.Size = 28)))
    End Sub

    <Fact>
    Public Sub AU2x4205_RightAlignsTheLastTwoParagraphs()
        Assert.NotEqual(100, Score(RunUnit("AU2x4205")))
        ' Paragraphs(8, 2) means start at paragraph 8 and take 2, so paragraphs 8 and 9 are
        ' right-aligned together.
        Assert.Equal(100, Score(RunUnit("AU2x4205", Sub() Deck.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(8, 2).ParagraphFormat.Alignment = PpParagraphAlignment.ppAlignRight)))
    End Sub

    <Fact>
    Public Sub AU2x4206_ChangesOneBulletAndHidesTheNext()
        Assert.NotEqual(100, Score(RunUnit("AU2x4206")))
        Assert.Equal(100, Score(RunUnit("AU2x4206", Sub()
                                                         Dim oText As TextRange = Deck.Slides(3).Shapes(2).TextFrame.TextRange
                                                         ' The bullet character is a code within the bullet
                                                         ' font, so Character and Font.Name are both set for
                                                         ' paragraph 8. Paragraph 9 only has its bullet's
                                                         ' Visible switched off.
                                                         oText.Paragraphs(8).ParagraphFormat.Bullet.Character = 216
                                                         oText.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = "Wingdings"
                                                         oText.Paragraphs(9).ParagraphFormat.Bullet.Visible = MsoTriState.msoFalse
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4207_SpacesTheLastParagraph()
        Assert.NotEqual(100, Score(RunUnit("AU2x4207")))
        Assert.Equal(100, Score(RunUnit("AU2x4207", Sub()
                                                         ' SpaceBefore is set on paragraph 9 only; the other
                                                         ' paragraphs keep their spacing.
                                                         Deck.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore = 6
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4208_ShowsTheRuler()
        Assert.NotEqual(100, Score(RunUnit("AU2x4208")))
        ' ExecuteMso runs the ribbon command by its control id, as a click would, instead of
        ' setting a ruler property directly.
        Assert.Equal(100, Score(RunUnit("AU2x4208", Sub() App.CommandBars.ExecuteMso("ViewRulerPowerPoint"))))
    End Sub

    <Fact>
    Public Sub AU2x4209_IndentsThreeParagraphsOneLevelDown()
        Assert.NotEqual(100, Score(RunUnit("AU2x4209")))
        Assert.Equal(100, Score(RunUnit("AU2x4209", Sub()
                                                         ' TextFrame2 is used because LeftIndent and
                                                         ' FirstLineIndent belong to the Office TextRange2
                                                         ' paragraph format. Paragraphs(5, 3) covers
                                                         ' paragraphs 5, 6 and 7.
                                                         With Deck.Slides(3).Shapes(2).TextFrame2.TextRange.Paragraphs(5, 3)
                                                             .ParagraphFormat.IndentLevel = 2
                                                             .ParagraphFormat.LeftIndent = 38
                                                             ' A negative first-line indent makes a hanging
                                                             ' indent: wrapped lines start at 38 points, while
                                                             ' the first line starts at 38 - 18 = 20 points.
                                                             .ParagraphFormat.FirstLineIndent = -18
                                                         End With
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4210_SetsOneLeftTabOnTheSecondLevelLine()
        Assert.NotEqual(100, Score(RunUnit("AU2x4210")))
        Assert.Equal(100, Score(RunUnit("AU2x4210", Sub()
                                                         Dim oText As Microsoft.Office.Core.TextRange2 = Deck.Slides(2).Shapes(2).TextFrame2.TextRange
                                                         ' vbVerticalTab is a line break inside the
                                                         ' paragraph, and vbTab moves to the next tab stop.
                                                         ' The trailing vbCr puts back the paragraph mark
                                                         ' that the paragraph's Text included, so paragraph 4
                                                         ' stays separate.
                                                         oText.Paragraphs(3).Text = "Break " & vbVerticalTab & vbTab & "coffee " & vbVerticalTab & vbTab & "lunch" & vbCr
                                                         oText.Paragraphs(3).ParagraphFormat.IndentLevel = 2
                                                         ' The left tab stop is placed at 54 points, which is
                                                         ' 54 / 72 = 0.75 inch.
                                                         oText.Paragraphs(3).ParagraphFormat.TabStops.Add(MsoTabStopType.msoTabStopLeft, 54)
                                                     End Sub)))
        ' The same tab, but the slide's other tagged shape deleted.
        Assert.Equal(0, Score(RunUnit("AU2x4210", Sub()
                                                       Dim oText As Microsoft.Office.Core.TextRange2 = Deck.Slides(2).Shapes(2).TextFrame2.TextRange
                                                       oText.Paragraphs(3).Text = "Break " & vbVerticalTab & vbTab & "coffee " & vbVerticalTab & vbTab & "lunch" & vbCr
                                                       oText.Paragraphs(3).ParagraphFormat.IndentLevel = 2
                                                       oText.Paragraphs(3).ParagraphFormat.TabStops.Add(MsoTabStopType.msoTabStopLeft, 54)
                                                       ' The deletion comes after the edits because
                                                       ' removing shape 1 moves shape 2 to index 1;
                                                       ' deleting first would point Shapes(2) at a
                                                       ' different shape or at none.
                                                       Deck.Slides(2).Shapes(1).Delete()
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4211_CopiesTheWordFormatToTheNextSlides()
        Assert.NotEqual(100, Score(RunUnit("AU2x4211")))
        Assert.Equal(100, Score(RunUnit("AU2x4211", Sub()
                                                         ' Both third words are gathered into one array, so
                                                         ' the same font settings reach slide 4 and slide 5
                                                         ' in a single loop.
                                                         For Each oWord As Microsoft.Office.Core.TextRange2 In {Deck.Slides(4).Shapes(2).TextFrame2.TextRange.Words(3), Deck.Slides(5).Shapes(2).TextFrame2.TextRange.Words(3)}
                                                             oWord.Font.Name = "Georgia"
                                                             oWord.Font.Size = 24
                                                             oWord.Font.Kerning = 11
                                                         Next
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4212_DemotesThreeLinesInTheOutline()
        Assert.NotEqual(100, Score(RunUnit("AU2x4212")))
        ' Paragraphs(2, 3) spans paragraphs 2 to 4, and all three are set to indent level 2 in one
        ' assignment.
        Assert.Equal(100, Score(RunUnit("AU2x4212", Sub() Deck.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs(2, 3).IndentLevel = 2)))
    End Sub

    <Fact>
    Public Sub AU2x4213_ShowsOnlyTheTitlesInTheOutline()
        Assert.NotEqual(100, Score(RunUnit("AU2x4213")))
        ' OutlineCollapseAll collapses every slide in the outline down to its title.
        Assert.Equal(100, Score(RunUnit("AU2x4213", Sub() App.CommandBars.ExecuteMso("OutlineCollapseAll"))))
    End Sub

    <Fact>
    Public Sub AU2x4214_MovesALineUpAndCollapsesTheOtherSlides()
        Assert.NotEqual(100, Score(RunUnit("AU2x4214")))
        Assert.Equal(100, Score(RunUnit("AU2x4214", Sub()
                                                         ' The body is rewritten in one assignment as four
                                                         ' paragraphs separated by vbCr, which gives the new
                                                         ' line order without moving any text ranges.
                                                         Deck.Slides(2).Shapes(2).TextFrame.TextRange.Text = "Plan" & vbCr & "Ship" & vbCr & "Build" & vbCr & "Test"
                                                         ' Pane 1 is activated before the outline commands so
                                                         ' that they act on the outline. Collapsing all, then
                                                         ' selecting slide 2 and expanding it, leaves only
                                                         ' slide 2 open.
                                                         App.ActiveWindow.Panes(1).Activate()
                                                         App.CommandBars.ExecuteMso("OutlineCollapseAll")
                                                         Deck.Slides(2).Select()
                                                         App.CommandBars.ExecuteMso("OutlineExpand")
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4215_BuildsAFourSlidePresentationFromTheOutline()
        ' Each call opens a separate new presentation and fills it, so calling it twice leaves two
        ' presentations open; the last run depends on this.
        Dim oBuild As Func(Of Presentation) = Function()
                                                  Dim oNew As Presentation = App.Presentations.Add()
                                                  For i As Integer = 1 To 4
                                                      ' A new presentation starts with no slides, so
                                                      ' AddSlide(i) appends as i runs from 1 to 4. For
                                                      ' example, slide 3 gets "Chapter 3" in shape 1 and
                                                      ' "Point 3" in shape 2.
                                                      Dim oSlide As Slide = oNew.Slides.AddSlide(i, oNew.SlideMaster.CustomLayouts(2))
                                                      oSlide.Shapes(1).TextFrame.TextRange.Text = "Chapter " & i
                                                      oSlide.Shapes(2).TextFrame.TextRange.Text = "Point " & i
                                                  Next
                                                  Return oNew
                                              End Function
        Assert.NotEqual(100, Score(RunUnit("AU2x4215")))
        ' The lambda calls oBuild and discards the presentation it returns.
        Assert.Equal(100, Score(RunUnit("AU2x4215", Sub() oBuild())))
        ' A first draft with a third shape on a slide, then the right presentation: the right one counts.
        Assert.Equal(100, Score(RunUnit("AU2x4215", Sub()
                                                         oBuild().Slides(1).Shapes.AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, 10, 10, 100, 50)
                                                         ' The second call builds the correct deck in another
                                                         ' new presentation, while the draft with its extra
                                                         ' text box stays open beside it.
                                                         oBuild()
                                                     End Sub)))
    End Sub

End Class
