Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x49xx (review and protection): the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests49

    <Fact>
    Public Sub AU3x4903_CommentOnTheSentence()
        AssertScore(Run("AU3x4903", Sub(w)
                                        Dim oSentence = w.ActiveDocument.Paragraphs(3).Range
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
                                        w.ActiveDocument.Password = "secret"
                                        w.ActiveDocument.Save()
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4909_MarkedFinal()
        AssertScore(Run("AU3x4909", Sub(w) w.ActiveDocument.Final = True), 100)
    End Sub

End Class
