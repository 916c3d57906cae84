' One test per unit of the 46xx series (finishing and sharing a presentation): the learner's work through
' the stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

''' <summary>
''' Grades the finishing and sharing units. In each unit, a run with no action or a near-miss must
''' score under 100 and the completing action must score exactly 100. Some actions save files into
''' TemplateFolder or ExerciseFolder. Others open dialogs through ribbon commands and click through
''' a second dialog found by window class and caption. A few tests add a further run that must still
''' pass or must score 0.
''' </summary>
Public Class UnitTests46

    <Fact>
    Public Sub AU2x4601_SavesThePresentationAsATemplate()
        Assert.NotEqual(100, Score(RunUnit("AU2x4601")))
        Assert.Equal(100, Score(RunUnit("AU2x4601", Sub() Deck.SaveAs(Path.Combine(TemplateFolder, "au2x4601.potx"), PpSaveAsFileType.ppSaveAsOpenXMLTemplate))))
        ' A template with no slide.
        Assert.Equal(0, Score(RunUnit("AU2x4601", Sub()
                                                       ' Deleting slide 1 before the same full-mark save
                                                       ' drops the score to 0, so the unit checks the
                                                       ' template's slides as well as its file type.
                                                       Deck.Slides(1).Delete()
                                                       Deck.SaveAs(Path.Combine(TemplateFolder, "au2x4601.potx"), PpSaveAsFileType.ppSaveAsOpenXMLTemplate)
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4602_MakesANewPhotoAlbum()
        Assert.NotEqual(100, Score(RunUnit("AU2x4602")))
        Assert.Equal(100, Score(RunUnit("AU2x4602", Sub() App.CommandBars.ExecuteMso("PhotoAlbumNew"))))
    End Sub

    <Fact>
    Public Sub AU2x4603_OpensPackageForCDAndItsOptions()
        ' Opening the Package for CD dialog alone falls short; the full-mark run also clicks its
        ' Options button.
        Assert.NotEqual(100, Score(RunUnit("AU2x4603", Sub() App.CommandBars.ExecuteMso("FilePackageForCD"))))
        Assert.Equal(100, Score(RunUnit("AU2x4603", Sub()
                                                         App.CommandBars.ExecuteMso("FilePackageForCD")
                                                         OfficeStandIn.Desktop.Click(OfficeStandIn.Desktop.FindWindow("#32770", "Package for CD"), "Options...")
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4604_PublishesSlides2To3AsAWebPage()
        ' A web archive of the whole deck is the near-miss; full marks need slides 2 to 3
        ' published as a page.
        Assert.NotEqual(100, Score(RunUnit("AU2x4604", Sub() Deck.SaveCopyAs(Path.Combine(ExerciseFolder, "AU2x4604.mht"), PpSaveAsFileType.ppSaveAsWebArchive))))
        Assert.Equal(100, Score(RunUnit("AU2x4604", Sub()
                                                         ' The title property is set before publishing so
                                                         ' that it is in place when the page is written.
                                                         Deck.BuiltInDocumentProperties("Title").Value = "Our plan"
                                                         With Deck.PublishObjects(1)
                                                             .FileName = Path.Combine(ExerciseFolder, "AU2x4604.htm")
                                                             ' Setting SourceType to a slide range is what makes
                                                             ' RangeStart and RangeEnd apply; Publish then writes
                                                             ' the page with these settings.
                                                             .SourceType = PpPublishSourceType.ppPublishSlideRange
                                                             .RangeStart = 2
                                                             .RangeEnd = 3
                                                             .Publish()
                                                         End With
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4605_OpensThePublishSlidesBox()
        Assert.NotEqual(100, Score(RunUnit("AU2x4605")))
        Assert.Equal(100, Score(RunUnit("AU2x4605", Sub() App.CommandBars.ExecuteMso("FilePublishSlides"))))
    End Sub

    <Fact>
    Public Sub AU2x4606_SavesForEarlierVersions()
        Assert.NotEqual(100, Score(RunUnit("AU2x4606")))
        ' SaveCopyAs writes the older-format copy while the open deck keeps its own file.
        Assert.Equal(100, Score(RunUnit("AU2x4606", Sub() Deck.SaveCopyAs(Path.Combine(ExerciseFolder, "AU2x4606_2.ppt"), PpSaveAsFileType.ppSaveAsPresentation))))
        ' Saved as, and kept open: the presentation is in compatibility mode at once.
        Assert.Equal(100, Score(RunUnit("AU2x4606", Sub() Deck.SaveAs(Path.Combine(ExerciseFolder, "AU2x4606_2.ppt"), PpSaveAsFileType.ppSaveAsPresentation))))
    End Sub

    <Fact>
    Public Sub AU2x4607_WritesTheContentStatus()
        Assert.NotEqual(100, Score(RunUnit("AU2x4607")))
        Assert.Equal(100, Score(RunUnit("AU2x4607", Sub() Deck.BuiltInDocumentProperties("Content status").Value = "Final draft")))
    End Sub

    <Fact>
    Public Sub AU2x4608_ClearsTheNotesAndAddsOneComment()
        Assert.NotEqual(100, Score(RunUnit("AU2x4608")))
        Assert.Equal(100, Score(RunUnit("AU2x4608", Sub()
                                                         Deck.Slides(4).NotesPage(1).Shapes(2).TextFrame.TextRange.Text = ""
                                                         ' Both steps are in one action, so the unit is
                                                         ' graded on the pair: slide 4's notes emptied and a
                                                         ' comment added at 10,10.
                                                         Deck.Slides(4).Comments.Add(10, 10, "Learner", "L", "Check the plan")
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4609_MarksThePresentationFinal()
        Assert.NotEqual(100, Score(RunUnit("AU2x4609")))
        Assert.Equal(100, Score(RunUnit("AU2x4609", Sub() Deck.Final = True)))
    End Sub

    <Fact>
    Public Sub AU2x4610_EncryptsThePresentation()
        Assert.NotEqual(100, Score(RunUnit("AU2x4610")))
        ' Setting Password makes the saved file require that password to open.
        Assert.Equal(100, Score(RunUnit("AU2x4610", Sub() Deck.Password = "s3cret")))
    End Sub

    <Fact>
    Public Sub AU2x4611_RemovesTheSignature()
        Assert.NotEqual(100, Score(RunUnit("AU2x4611")))
        ' Expects the exercise file to hold at least one signature; removing the first one is the
        ' whole action.
        Assert.Equal(100, Score(RunUnit("AU2x4611", Sub() Deck.Signatures(1).Delete())))
    End Sub

End Class
