' One test per unit of the 45xx series (masters, backgrounds, animations, transitions, slide shows): the
' learner's work through the stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

''' <summary>
''' Grades each master, background, animation, transition and slide-show unit. Each unit is run once
''' with no action or a near-miss, where the score must be under 100, and once with the completing
''' action, where it must be exactly 100. Some actions drive the user interface through ribbon
''' commands or window view types, and others set object-model properties directly. Several actions
''' depend on the exercise file's layout: a second design, at least eleven custom layouts on the
''' first master, at least seven slides, and at least four effects in slide 1's main sequence for
''' the timing units.
''' </summary>
Public Class UnitTests45

    <Fact>
    Public Sub AU2x4501_ColoursTheFirstSlideBackground()
        Assert.NotEqual(100, Score(RunUnit("AU2x4501")))
        ' Only slide 1's own background fill is coloured; the other slides are left as they are.
        Assert.Equal(100, Score(RunUnit("AU2x4501", Sub() Deck.Slides(1).Background.Fill.ForeColor.RGB = &HFF0000)))
    End Sub

    <Fact>
    Public Sub AU2x4502_NumbersEverySlideButTheFirst()
        Assert.NotEqual(100, Score(RunUnit("AU2x4502")))
        Assert.Equal(100, Score(RunUnit("AU2x4502", Sub()
                                                         ' Counting starts at 2 so slide 1 keeps its number
                                                         ' hidden, and the upper bound is read from the deck
                                                         ' so every later slide is covered.
                                                         For i As Integer = 2 To Deck.Slides.Count
                                                             Deck.Slides(i).HeadersFooters.SlideNumber.Visible = MsoTriState.msoTrue
                                                         Next
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4503_SavesItsOwnThemeForOtherPresentations()
        ' A theme saved by an earlier run would let the baseline run find Gothic.thmx, so it is
        ' removed first; unlike the chart template, it is not deleted afterwards.
        If File.Exists(Path.Combine(ThemesFolder, "Gothic.thmx")) Then File.Delete(Path.Combine(ThemesFolder, "Gothic.thmx"))
        Assert.NotEqual(100, Score(RunUnit("AU2x4503")))
        Assert.Equal(100, Score(RunUnit("AU2x4503", Sub()
                                                         Dim oTheme As OfficeTheme = Deck.Designs(1).SlideMaster.Theme
                                                         ' Twelve colours are assigned in order to theme
                                                         ' colour indexes 1 to 12, so index i reads array
                                                         ' slot i - 1.
                                                         Dim iColors As Integer() = {0, 16777215, 3160910, 13233915, 3056368, 5137573, 8424373, 7182531, 7640481, 2717121, 2039725, 3130623}
                                                         For i As Integer = 1 To 12
                                                             oTheme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB = iColors(i - 1)
                                                         Next
                                                         ' The heading and body fonts are both set, but only
                                                         ' for the complex-script slot.
                                                         oTheme.ThemeFontScheme.MajorFont(MsoFontLanguageIndex.msoThemeComplexScript).Name = "Century Gothic"
                                                         oTheme.ThemeFontScheme.MinorFont(MsoFontLanguageIndex.msoThemeComplexScript).Name = "Century Gothic"
                                                         ' Makes sure the themes folder exists before the
                                                         ' save writes into it; the call does nothing when
                                                         ' the folder is already there.
                                                         Directory.CreateDirectory(ThemesFolder)
                                                         ' SaveCopyAs writes the theme file while the open
                                                         ' deck keeps its own file name and path.
                                                         Deck.SaveCopyAs(Path.Combine(ThemesFolder, "Gothic.thmx"), PpSaveAsFileType.ppSaveAsOpenXMLTheme)
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4504_ShowsTheSlideMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4504")))
        ' The slide master view is opened by running its ribbon command, the way a click would,
        ' rather than by setting ViewType.
        Assert.Equal(100, Score(RunUnit("AU2x4504", Sub() App.CommandBars.ExecuteMso("ViewSlideMasterView"))))
    End Sub

    <Fact>
    Public Sub AU2x4505_KeepsTwoLayoutsOnTheFirstMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4505")))
        Assert.Equal(100, Score(RunUnit("AU2x4505", Sub()
                                                         ' Deleting from 11 down to 3 keeps the remaining
                                                         ' indexes valid. Removing a layout shifts later ones
                                                         ' down, so counting upward would skip layouts and
                                                         ' run past the end. Layouts 1 and 2 are the ones
                                                         ' left.
                                                         For i As Integer = 11 To 3 Step -1
                                                             Deck.Designs(1).SlideMaster.CustomLayouts(i).Delete()
                                                         Next
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4506_AddsAPicturePlaceholderToTheLayout()
        ' A plain rectangle on layout 1 of the second design is the near-miss; only a picture
        ' placeholder earns full marks.
        Assert.NotEqual(100, Score(RunUnit("AU2x4506", Sub() Deck.Designs(2).SlideMaster.CustomLayouts(1).Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 10, 50, 50))))
        Assert.Equal(100, Score(RunUnit("AU2x4506", Sub() Deck.Designs(2).SlideMaster.CustomLayouts(1).Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderPicture, 100, 100, 200, 150))))
    End Sub

    <Fact>
    Public Sub AU2x4507_FadesAPictureBehindTheSecondMaster()
        ' Both runs load the same picture; only the transparency differs, 0.2 falling short and
        ' 0.8 earning full marks.
        Dim oBackground As Action(Of Single) = Sub(transparency)
                                                   With Deck.Designs(2).SlideMaster.Background.Fill
                                                       .UserPicture(Path.Combine(ExerciseFolder, "Picture.png"))
                                                       .Transparency = transparency
                                                   End With
                                               End Sub
        Assert.NotEqual(100, Score(RunUnit("AU2x4507", Sub() oBackground(0.2F))))
        Assert.Equal(100, Score(RunUnit("AU2x4507", Sub() oBackground(0.8F))))
    End Sub

    <Fact>
    Public Sub AU2x4508_PutsEverySlideOnTheSecondMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4508")))
        Assert.Equal(100, Score(RunUnit("AU2x4508", Sub()
                                                         For Each oSlide As Slide In Deck.Slides
                                                             ' Each slide takes the layout at the same index
                                                             ' under the second master, so that master needs at
                                                             ' least as many layouts as the highest index in use.
                                                             oSlide.CustomLayout = Deck.Designs(2).SlideMaster.CustomLayouts(oSlide.CustomLayout.Index)
                                                         Next
                                                         Deck.Slides(1).Layout = PpSlideLayout.ppLayoutCustom
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4509_ShowsTheNotesMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4509")))
        ' Unlike the slide master unit, this view is reached by setting ViewType on the active
        ' window.
        Assert.Equal(100, Score(RunUnit("AU2x4509", Sub() App.ActiveWindow.ViewType = PpViewType.ppViewNotesMaster)))
    End Sub

    <Fact>
    Public Sub AU2x4510_RemovesTheSlideNumberFromTheHandoutMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4510")))
        Assert.Equal(100, Score(RunUnit("AU2x4510", Sub()
                                                         ' The handout master view is opened first, then
                                                         ' shape 4 of the handout master is deleted while
                                                         ' that view is shown.
                                                         App.ActiveWindow.ViewType = PpViewType.ppViewHandoutMaster
                                                         Deck.HandoutMaster.Shapes(4).Delete()
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4511_ReusesTwoSlidesOfTheOtherFile()
        Assert.NotEqual(100, Score(RunUnit("AU2x4511")))
        ' InsertFromFile copies slides 1 to 2 of the second file and places them after slide 2 of
        ' this deck.
        Assert.Equal(100, Score(RunUnit("AU2x4511", Sub() Deck.Slides.InsertFromFile(Path.Combine(ExerciseFolder, "AU2x4511_2.pptx"), 2, 1, 2))))
        ' Another open presentation whose name is as long as file 2's name less its extension is not file 2
        ' (TestComplete then asks the learner to close it).
        Assert.Equal(100, RunUnit("AU2x4511", Sub()
                                                   ' The deck is held in a local before a new
                                                   ' presentation is created, so its window can be
                                                   ' found and activated again afterwards.
                                                   Dim oWork As Presentation = Deck
                                                   oWork.Slides.InsertFromFile(Path.Combine(ExerciseFolder, "AU2x4511_2.pptx"), 2, 1, 2)
                                                   ' A second, saved presentation is left open beside
                                                   ' the work, and full marks are still expected.
                                                   App.Presentations.Add().SaveAs(Path.Combine(Path.GetTempPath(), "Budget.pptx"))
                                                   ' Brings the exercise presentation's window back to
                                                   ' the front after the new presentation took it.
                                                   oWork.Windows(1).Activate()
                                               End Sub).Result.Score)
    End Sub

    <Fact>
    Public Sub AU2x4512_InsertsTheSoundPlayedOnEntry()
        Assert.NotEqual(100, Score(RunUnit("AU2x4512")))
        Assert.Equal(100, Score(RunUnit("AU2x4512", Sub()
                                                         ' The new media shape is kept in a local so its play
                                                         ' settings can be changed on the next line.
                                                         Dim oSound As Shape = Deck.Slides(1).Shapes.AddMediaObject(Path.Combine(ExerciseFolder, "Sound.wav"))
                                                         oSound.AnimationSettings.PlaySettings.PlayOnEntry = MsoTriState.msoTrue
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4513_AddsASoundButtonPlayedOnMouseOver()
        Assert.NotEqual(100, Score(RunUnit("AU2x4513")))
        Assert.Equal(100, Score(RunUnit("AU2x4513", Sub()
                                                         ' The sound action button is placed on slide 7 at
                                                         ' 600,450 and is 60 points square.
                                                         Dim oButton As Shape = Deck.Slides(7).Shapes.AddShape(MsoAutoShapeType.msoShapeActionButtonSound, 600, 450, 60, 60)
                                                         ' The sound is attached to the mouse-over action,
                                                         ' not the click action, and is read from
                                                         ' TemplateFolder.
                                                         oButton.ActionSettings(PpMouseActivation.ppMouseOver).SoundEffect.ImportFromFile(Path.Combine(TemplateFolder, "Sound.wav"))
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4514_AnimatesTheButtonTitleAndSubtitleInOrder()
        Assert.NotEqual(100, Score(RunUnit("AU2x4514")))
        Assert.Equal(100, Score(RunUnit("AU2x4514", Sub()
                                                         Dim oSlide As Slide = Deck.Slides(1)
                                                         ' The effects are added in this order: the button
                                                         ' (shape 3), the title (shape 1) through its entry
                                                         ' effect, then two effects on the subtitle (shape
                                                         ' 2).
                                                         oSlide.TimeLine.MainSequence.AddEffect(oSlide.Shapes(3), MsoAnimEffect.msoAnimEffectAppear)
                                                         oSlide.Shapes(1).AnimationSettings.EntryEffect = PpEntryEffect.ppEffectBoxIn
                                                         oSlide.Shapes(1).AnimationSettings.TextLevelEffect = PpTextLevelEffect.ppAnimateByAllLevels
                                                         oSlide.TimeLine.MainSequence.AddEffect(oSlide.Shapes(2), MsoAnimEffect.msoAnimEffectWave)
                                                         oSlide.TimeLine.MainSequence.AddEffect(oSlide.Shapes(2), MsoAnimEffect.msoAnimEffectFly)
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4515_StartsTheAnimationsOnClickAfterTheButton()
        Assert.NotEqual(100, Score(RunUnit("AU2x4515")))
        Assert.Equal(100, Score(RunUnit("AU2x4515", Sub()
                                                         Deck.Slides(1).Shapes(1).AnimationSettings.EntryEffect = PpEntryEffect.ppEffectBoxIn
                                                         Dim oSequence As Sequence = Deck.Slides(1).TimeLine.MainSequence
                                                         ' The first effect starts after the previous one
                                                         ' without a click, and effects 2 to 4 each wait for
                                                         ' a click, so the sequence must already hold at
                                                         ' least four effects.
                                                         oSequence(1).Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                                                         For i As Integer = 2 To 4
                                                             oSequence(i).Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick
                                                         Next
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4516_AnimatesTheTextByItsSecondLevel()
        Assert.NotEqual(100, Score(RunUnit("AU2x4516")))
        Assert.Equal(100, Score(RunUnit("AU2x4516", Sub()
                                                         Dim oSlide As Slide = Deck.Slides(2)
                                                         oSlide.Shapes(1).AnimationSettings.EntryEffect = PpEntryEffect.ppEffectBoxIn
                                                         oSlide.Shapes(2).AnimationSettings.EntryEffect = PpEntryEffect.ppEffectBoxIn
                                                         ' Both shapes get the box-in entry, but only shape 2
                                                         ' has its text level changed; the title keeps its
                                                         ' default build.
                                                         oSlide.Shapes(2).AnimationSettings.TextLevelEffect = PpTextLevelEffect.ppAnimateBySecondLevel
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4517_ChainsTheAnimationsWithTheirDelays()
        Assert.NotEqual(100, Score(RunUnit("AU2x4517")))
        Assert.Equal(100, Score(RunUnit("AU2x4517", Sub()
                                                         Dim oSequence As Sequence = Deck.Slides(1).TimeLine.MainSequence
                                                         ' Delays are in seconds for effects 1 to 4, read at
                                                         ' slot i - 1: effect 2 waits half a second and
                                                         ' effect 3 one second.
                                                         Dim sDelays As Single() = {0, 0.5, 1, 0}
                                                         For i As Integer = 1 To 4
                                                             ' All four start with the previous effect, so the
                                                             ' delays alone stagger them: 0, 0.5, 1 and 0 seconds
                                                             ' after the group begins.
                                                             oSequence(i).Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerWithPrevious
                                                             oSequence(i).Timing.TriggerDelayTime = sDelays(i - 1)
                                                         Next
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4518_GivesEverySlideTheTransitionAndSound()
        Assert.NotEqual(100, Score(RunUnit("AU2x4518")))
        Assert.Equal(100, Score(RunUnit("AU2x4518", Sub()
                                                         ' Range() with no argument covers every slide, so
                                                         ' one assignment sets the transition and the sound
                                                         ' on all of them at once.
                                                         With Deck.Slides.Range().SlideShowTransition
                                                             .EntryEffect = PpEntryEffect.ppEffectUncoverRight
                                                             .SoundEffect.ImportFromFile(Path.Combine(ExerciseFolder, "Sound.wav"))
                                                         End With
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4519_AdvancesEverySlideAfterOneSecond()
        Assert.NotEqual(100, Score(RunUnit("AU2x4519")))
        Assert.Equal(100, Score(RunUnit("AU2x4519", Sub()
                                                         With Deck.Slides.Range().SlideShowTransition
                                                             .AdvanceOnTime = MsoTriState.msoTrue
                                                             .AdvanceTime = 1
                                                         End With
                                                         ' Per-slide timings only drive the show when it is
                                                         ' set to use them, so the show's advance mode is
                                                         ' changed as well.
                                                         Deck.SlideShowSettings.AdvanceMode = PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4520_MakesACustomShowOfFourSlides()
        Assert.NotEqual(100, Score(RunUnit("AU2x4520")))
        Assert.Equal(100, Score(RunUnit("AU2x4520", Sub()
                                                         ' A named show takes slide IDs rather than
                                                         ' positions, so the IDs of slides 1, 2, 5 and 7 are
                                                         ' read first; an ID stays the same if the slide
                                                         ' moves.
                                                         Dim iIds As Integer() = {Deck.Slides(1).SlideID, Deck.Slides(2).SlideID, Deck.Slides(5).SlideID, Deck.Slides(7).SlideID}
                                                         Deck.SlideShowSettings.NamedSlideShows.Add("Short version", iIds)
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4521_ShowsSlidesOneToFour()
        Assert.NotEqual(100, Score(RunUnit("AU2x4521")))
        Assert.Equal(100, Score(RunUnit("AU2x4521", Sub()
                                                         With Deck.SlideShowSettings
                                                             ' The range type must be a slide range for
                                                             ' StartingSlide and EndingSlide to limit the show,
                                                             ' here to slides 1 through 4.
                                                             .RangeType = PpSlideShowRangeType.ppShowSlideRange
                                                             .StartingSlide = 1
                                                             .EndingSlide = 4
                                                         End With
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4522_ChangesThePenColour()
        Assert.NotEqual(100, Score(RunUnit("AU2x4522")))
        ' The pen colour is set in the show settings, so it applies when the show runs, not to the
        ' slides themselves.
        Assert.Equal(100, Score(RunUnit("AU2x4522", Sub() Deck.SlideShowSettings.PointerColor.RGB = &HFF)))
    End Sub

End Class
