Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x47xx (envelopes, mail merge, fields): the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests47

    <Fact>
    Public Sub AU3x4706_EnvelopeAdded()
        AssertScore(Run("AU3x4706", Sub(w)
                                        w.ActiveDocument.Envelope.Insert(Address:="Ann Smith" & vbCr & "1 High Street" & vbCr & "Leeds", ReturnAddress:="Bob Jones")
                                        w.ActiveDocument.Envelope.DefaultSize = "DL"
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4707_FormLettersWithTheirDataSource()
        AssertScore(Run("AU3x4707", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        oDocument.MailMerge.MainDocumentType = MsWord.WdMailMergeMainDocType.wdFormLetters
                                        oDocument.MailMerge.OpenDataSource(Path.Combine(oDocument.Path, "AU3x4707_2.docx"))
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4716_FillInFieldInserted()
        AssertScore(Run("AU3x4716", Sub(w) w.ActiveDocument.Fields.Add(w.Selection.Range, MsWord.WdFieldType.wdFieldFillIn, """Your name?""")), 100)
    End Sub

    <Fact>
    Public Sub AU3x4709_LettersMerged()
        AssertScore(Run("AU3x4709", Sub(w) w.ActiveDocument.MailMerge.Execute()), 100)
    End Sub

End Class
