Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x49xx (review and protection): the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests49

    <Fact>
    Public Sub AU3x4903_CommentOnTheSentence()
        AssertScore(Run("AU3x4903", Sub(w)
                                        Dim oSentence = w.ActiveDocument.Paragraphs(3).Range
                                        ' Paragraph 3's range ends with its paragraph mark. Moving
                                        ' End back by one puts the comment on the sentence's text
                                        ' alone.
                                        oSentence.End -= 1
                                        w.ActiveDocument.Comments.Add(oSentence, "Please rephrase.")
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4904_ChangesTracked()
        AssertScore(Run("AU3x4904", Sub(w) w.ActiveDocument.TrackRevisions = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4907_CommentsOnly()
        AssertScore(Run("AU3x4907", Sub(w) w.ActiveDocument.Protect(MsWord.WdProtectionType.wdAllowOnlyComments)), 100)
    End Sub

    <Fact>
    Public Sub AU3x4908_PasswordSet()
        AssertScore(Run("AU3x4908", Sub(w)
                                        ' Setting the password only changes the open document;
                                        ' Save writes it into the file.
                                        w.ActiveDocument.Password = "secret"
                                        w.ActiveDocument.Save()
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4909_MarkedFinal()
        AssertScore(Run("AU3x4909", Sub(w) w.ActiveDocument.Final = True), 100)
    End Sub

    ''' <summary>The folder Word opens and saves in: the exercise's working folder.</summary>
    Private Shared Function InWorkingFolder(ByVal w As MsWord.Application, ByVal file As String) As String
        ' Word's current folder path is joined with the file name, so the copies are saved in the
        ' folder Word is working in rather than in a path fixed by the test.
        Return Path.Combine(w.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdCurrentFolderPath), file)
    End Function

    <Fact>
    Public Sub AU3x4902_CopiesSavedWithTheText()
        AssertScore(Run("AU3x4902", Sub(w)
                                        ' Moves to the end of the whole story so the words are
                                        ' added after the last text.
                                        w.Selection.EndKey(MsWord.WdUnits.wdStory)
                                        w.Selection.TypeText(" searched words")
                                        ' After this SaveAs the active document is the _2 file, so
                                        ' the next SaveAs copies that file. Both copies hold the
                                        ' typed words, while the file first opened never gets
                                        ' them.
                                        w.ActiveDocument.SaveAs(FileName:=InWorkingFolder(w, "AU3x4902_2.docx"))
                                        w.ActiveDocument.SaveAs(FileName:=InWorkingFolder(w, "AU3x4902_3.docx"))
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4911_PictureResizedAndFormatted()
        AssertScore(Run("AU3x4911", Sub(w)
                                        Dim oPicture = w.ActiveDocument.InlineShapes(1)
                                        ' Width is in points. Brightness and contrast take values
                                        ' from 0 to 1, here 0.75 and 0.25.
                                        oPicture.Width = 150
                                        oPicture.PictureFormat.Brightness = 0.75F
                                        oPicture.PictureFormat.Contrast = 0.25F
                                        oPicture.PictureFormat.ColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureGrayscale
                                        ' Only paragraphs 2 and 3 are centered; the other
                                        ' paragraphs keep their alignment.
                                        w.ActiveDocument.Paragraphs(2).Alignment = MsWord.WdParagraphAlignment.wdAlignParagraphCenter
                                        w.ActiveDocument.Paragraphs(3).Alignment = MsWord.WdParagraphAlignment.wdAlignParagraphCenter
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4912_CopySaved()
        AssertScore(Run("AU3x4912", Sub(w) w.ActiveDocument.SaveAs(FileName:=InWorkingFolder(w, "AU3x4912_2.docx"))), 100)
    End Sub

    <Fact>
    Public Sub AU3x4914_FormFieldsOnly()
        AssertScore(Run("AU3x4914", Sub(w) w.ActiveDocument.Protect(MsWord.WdProtectionType.wdAllowOnlyFormFields)), 100)
    End Sub

    <Fact>
    Public Sub AU3x4905_RevisionsAcceptedAndRejected()
        AssertScore(Run("AU3x4905", Sub(w)
                                        For Each oRevision As MsWord.Revision In w.ActiveDocument.Revisions
                                            ' Revisions by the one author named here are rejected,
                                            ' and every other revision is accepted.
                                            If oRevision.Author = "Marie" Then oRevision.Reject() Else oRevision.Accept()
                                        Next
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4913_BookmarksFilledOnceUnprotected()
        AssertScore(Run("AU3x4913", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        ' No password is passed here. The bookmark edits below
                                        ' need the document unprotected.
                                        oDocument.Unprotect()
                                        For Each sName In {"s01", "s02", "s03"}
                                            ' Typing over a bookmark's range removes it in Word: it is added again around the text.
                                            Dim oRange = oDocument.Bookmarks(sName).Range
                                            ' After the assignment the range covers the new text,
                                            ' for example the 10 characters of "Filled s01", and
                                            ' that span is where the bookmark is added back.
                                            oRange.Text = "Filled " & sName
                                            oDocument.Bookmarks.Add(sName, oRange)
                                        Next
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4910_SignatureRemoved()
        ' Signatures are indexed from 1, so this removes the first one.
        AssertScore(Run("AU3x4910", Sub(w) w.ActiveDocument.Signatures(1).Delete()), 100)
    End Sub

    <Fact>
    Public Sub AU3x4906_ReviewersChangesCombined()
        ' The reviewer's copy is looked up in the open document's folder and merged into it.
        AssertScore(Run("AU3x4906", Sub(w) w.ActiveDocument.Merge(Path.Combine(w.ActiveDocument.Path, "AU3x4906_2.docx"))), 100)
    End Sub

    <Fact>
    Public Sub AU3x4906_OwnChangeBeforeTheReviewersScoresLess()
        Dim oRun = Run("AU3x4906", Sub(w)
                                       Dim oDocument = w.ActiveDocument
                                       ' This is the same merge as in the previous test; a tracked
                                       ' change of the learner's own follows it.
                                       oDocument.Merge(Path.Combine(oDocument.Path, "AU3x4906_2.docx"))
                                       oDocument.TrackRevisions = True
                                       ' Because tracking is on, the inserted prefix becomes one
                                       ' more revision in the document.
                                       oDocument.Paragraphs(1).Range.InsertBefore("Draft: ")
                                   End Sub)
        ' The test only requires a score below 100, not any specific value.
        Assert.True(oRun.Result.Score < 100)
    End Sub

End Class
