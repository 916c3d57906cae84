Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x47xx (envelopes, mail merge, fields): the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests47

    <Fact>
    Public Sub AU3x4706_EnvelopeAdded()
        AssertScore(Run("AU3x4706", Sub(w)
                                        ' Adds the envelope to the document. The address lines are
                                        ' separated by vbCr, and the return address is a single
                                        ' line.
                                        w.ActiveDocument.Envelope.Insert(Address:="Ann Smith" & vbCr & "1 High Street" & vbCr & "Leeds", ReturnAddress:="Bob Jones")
                                        ' The envelope size is set by its name.
                                        w.ActiveDocument.Envelope.DefaultSize = "DL"
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4707_FormLettersWithTheirDataSource()
        AssertScore(Run("AU3x4707", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        ' The document becomes a form-letter main document before
                                        ' a data source is attached.
                                        oDocument.MailMerge.MainDocumentType = MsWord.WdMailMergeMainDocType.wdFormLetters
                                        ' The data source is AU3x4707_2.docx, taken from the same
                                        ' folder as the exercise document.
                                        oDocument.MailMerge.OpenDataSource(Path.Combine(oDocument.Path, "AU3x4707_2.docx"))
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4716_FillInFieldInserted()
        ' The prompt is passed with its own quotes, so the field's text keeps "Your name?" as one
        ' argument.
        AssertScore(Run("AU3x4716", Sub(w) w.ActiveDocument.Fields.Add(w.Selection.Range, MsWord.WdFieldType.wdFieldFillIn, """Your name?""")), 100)
    End Sub

    <Fact>
    Public Sub AU3x4709_LettersMerged()
        ' Execute runs the merge with the document's current mail merge settings.
        AssertScore(Run("AU3x4709", Sub(w) w.ActiveDocument.MailMerge.Execute()), 100)
    End Sub

    ''' <summary>The learner's template folder (Word's user templates, the part's subfolder).</summary>
    Private Shared ReadOnly Property Templates As String
        Get
            ' The same folder built in UnitTests43: AppData\Microsoft\Templates\JalralorWord.
            Return Path.Combine(Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft")), "Templates", "JalralorWord")
        End Get
    End Property

    <Fact>
    Public Sub AU3x4701_AutoTextSavedInTheAttachedTemplate()
        AssertScore(Run("AU3x4701", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        ' Attaches the unit's template, so the AutoText entry
                                        ' below is saved into it.
                                        oDocument.AttachedTemplate = Path.Combine(Templates, "AU3x4701_2.dotx")
                                        Dim oRange = oDocument.Paragraphs(2).Range
                                        ' Moving End back by one leaves the paragraph mark out, so
                                        ' the entry holds only the paragraph's text.
                                        oRange.End -= 1
                                        ' The entry named Greeting, with type 9 and category
                                        ' JALRALOR, goes into the attached template, not into the
                                        ' document.
                                        CType(oDocument.AttachedTemplate, MsWord.Template).BuildingBlockEntries.Add("Greeting", 9, "JALRALOR", oRange)
                                        ' The document is saved and closed as the learner would.
                                        ' Closing it is part of the work Test grades.
                                        oDocument.Save()
                                        oDocument.Close()
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4702_BothDocumentsOpenTheLetterActive()
        AssertScore(Run("AU3x4702", Sub(w)
                                        Dim oLetter = w.ActiveDocument
                                        ' The second file is opened from the letter's own folder,
                                        ' which makes it the active document.
                                        w.Documents.Open(Path.Combine(oLetter.Path, "AU3x4702_3.docx"))
                                        ' The letter is activated again, so both documents are
                                        ' open and the letter is active, as Test expects.
                                        oLetter.Activate()
                                    End Sub), 100)
    End Sub

    ''' <summary>The entry deleted from the open template counts once the template is saved (else C).</summary>
    <Theory>
    <InlineData(True, 100, "Well done")>
    <InlineData(False, 0, "(C)")>
    Public Sub AU3x4704_AutoTextRemovedFromTemplateAndDocument(ByVal saveTemplate As Boolean, ByVal score As Integer, ByVal message As String)
        ' Opens the template file as a document, deletes its first building block, then saves it
        ' or not depending on saveTemplate.
        Dim oRun = Run("AU3x4704", Sub(w)
                                       Dim oDocument = w.ActiveDocument
                                       Dim oTemplate = w.Documents.Open(Path.Combine(Templates, "AU3x4704_2.dotx"))
                                       CType(oTemplate.AttachedTemplate, MsWord.Template).BuildingBlockEntries(1).Delete()
                                       ' Closing without saving throws the deletion away. The
                                       ' score is then 0, and the message has to carry "(C)".
                                       oTemplate.Close(saveTemplate)
                                       ' Removes paragraph 2 of the exercise document, the text
                                       ' the AutoText entry was inserted as, then saves and closes
                                       ' it.
                                       oDocument.Paragraphs(2).Range.Delete()
                                       oDocument.Save()
                                       oDocument.Close()
                                   End Sub)
        ' Every phase must still be Ok in both cases; only the score and the message differ.
        AssertScore(oRun, score)
        Assert.Contains(message, oRun.Result.Message)
    End Sub

    ''' <summary>With a document of the learner's left open, TestComplete closes the unit's working files (1 to 3)
    ''' and asks for the others to be closed.</summary>
    <Theory>
    <InlineData("AU3x4701"), InlineData("AU3x4704")>
    Public Sub AU3x4701_AU3x4704_TestCompleteAsksToCloseADocumentLeftOpen(ByVal unit As String)
        ' The blank document the learner opens is left open. The state is looked up under
        ' TestComplete's key.
        Dim oState = Run(unit, Sub(w) w.Documents.Add()).States("TestComplete")
        ' TestComplete waits for the learner to close the document instead of closing it itself.
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oState.ReadyState)
        Assert.Equal("Please close the documents you opened.", oState.MessageBoxContent.Message)
    End Sub

    <Fact>
    Public Sub AU3x4715_MergeFieldOnEveryLabel()
        AssertScore(Run("AU3x4715", Sub(w)
                                        ' The labels sit in the first table, one per cell, in rows
                                        ' 1 to 7 and columns 1, 3 and 5. Columns 2 and 4 are not
                                        ' touched.
                                        Dim oLabels = w.ActiveDocument.Tables(1)
                                        For iRow As Integer = 1 To 7
                                            For Each iColumn In {1, 3, 5}
                                                ' The merge field goes at the start of each label's
                                                ' fourth paragraph.
                                                Dim oLine = oLabels.Cell(iRow, iColumn).Range.Paragraphs(4).Range
                                                ' Collapsing the range to its start makes the field
                                                ' go in before the line's text instead of replacing
                                                ' it. Seven rows times three columns gives 21
                                                ' fields.
                                                oLine.End = oLine.Start
                                                w.ActiveDocument.Fields.Add(oLine, MsWord.WdFieldType.wdFieldMergeField, "Customer")
                                            Next
                                        Next
                                    End Sub), 100)
    End Sub

End Class
