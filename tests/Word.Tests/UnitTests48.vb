Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x48xx (long documents): the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests48

    <Fact>
    Public Sub AU3x4801_PrintLayoutWithPageBoundaries()
        ' Each test gives Run a unit id and an action that does the learner's work on the Word
        ' application w, then expects AssertScore to find the full 100.
        AssertScore(Run("AU3x4801", Sub(w)
                                        w.ActiveWindow.View.Type = MsWord.WdViewType.wdPrintView
                                        w.ActiveWindow.View.DisplayPageBoundaries = True
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4802_BackToPageFour()
        ' Count 4 with the page item moves the selection to page 4, and the document's text is
        ' left unchanged.
        AssertScore(Run("AU3x4802", Sub(w) w.Selection.GoTo(What:=MsWord.WdGoToItem.wdGoToPage, Count:=4)), 100)
    End Sub

    <Fact>
    Public Sub AU3x4805_OddAndEvenHeadersUnlinked()
        AssertScore(Run("AU3x4805", Sub(w)
                                        ' -1 is the COM form of True for this property. Turning on
                                        ' different odd and even pages for section 2 gives that
                                        ' section an even-page header to unlink.
                                        w.ActiveDocument.Sections(2).PageSetup.OddAndEvenPagesHeaderFooter = -1
                                        ' Once the link is broken, section 2's even-page header no
                                        ' longer repeats the one from section 1.
                                        w.ActiveDocument.Sections(2).Headers(MsWord.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious = False
                                    End Sub), 100)
    End Sub

    ''' <summary>With a dialog box open in Word when TestComplete comes, TestComplete empties the folders but still asks
    ''' for the box to be closed, and finishes once it is.</summary>
    <Fact>
    Public Sub AU3x4805_TestCompleteWaitsWhileADialogIsOpen()
        Using oManager = HostRunner.LoadManager(Part)
            Dim oUnit = HostRunner.CreateUnit(oManager, "AU3x4805")
            ' The three set-up phases are called in this order before any TestComplete call.
            oUnit.PreInit() : oUnit.Init() : oUnit.InitComplete()
            ' Opens Word's Find and Replace dialog through its command name. The same window is
            ' later found by that title.
            Word.CommandBars.ExecuteMso("FindDialog")
            ' While the dialog is still open, TestComplete does not finish and asks for a manual
            ' action instead.
            Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oUnit.TestComplete().ReadyState)
            ' Removing the window found by its dialog class and title lets the second TestComplete
            ' call on the same unit end with Ok.
            OfficeStandIn.Desktop.RemoveWindow(OfficeStandIn.Desktop.FindWindow(OfficeStandIn.Desktop.DialogClass, "Find and Replace"))
            Assert.Equal(ReadyState.EnuReadyState.Ok, oUnit.TestComplete().ReadyState)
        End Using
    End Sub

    <Fact>
    Public Sub AU3x4809_FootnoteInLowerCaseLetters()
        AssertScore(Run("AU3x4809", Sub(w)
                                        ' The number style is set before the note is added, so the
                                        ' new reference mark gets a lowercase letter.
                                        w.ActiveDocument.Footnotes.NumberStyle = MsWord.WdNoteNumberStyle.wdNoteNumberStyleLowercaseLetter
                                        ' The reference argument is left out so that Word numbers
                                        ' the mark itself. The mark goes at the selection, and the
                                        ' third argument is the note's text.
                                        w.ActiveDocument.Footnotes.Add(w.Selection.Range, , "A note.")
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4810_BookmarkOnTwoLines()
        AssertScore(Run("AU3x4810", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        ' The range stops one character short of paragraph 3's
                                        ' end, which leaves out its paragraph mark. For example,
                                        ' if paragraph 2 starts at 40 and paragraph 3 ends at 95,
                                        ' the bookmark covers 40 to 94.
                                        w.ActiveDocument.Bookmarks.Add("Lines", oDocument.Range(oDocument.Paragraphs(2).Range.Start, oDocument.Paragraphs(3).Range.End - 1))
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4817_TableOfContentsInserted()
        ' All optional arguments are left out, so the table of contents takes Word's defaults and
        ' is placed at the selection.
        AssertScore(Run("AU3x4817", Sub(w) w.ActiveDocument.TablesOfContents.Add(w.Selection.Range)), 100)
    End Sub

    <Fact>
    Public Sub AU3x4806_PageNumbersInTheFooters()
        AssertScore(Run("AU3x4806", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        ' Odd and even pages are turned on first (-1 is True here)
                                        ' so that Word uses the even-page footers filled below.
                                        oDocument.PageSetup.OddAndEvenPagesHeaderFooter = -1
                                        For Each iSection As Integer In {1, 2}
                                            ' Two sections times two footers gives four footers,
                                            ' and each one differs only in its number's alignment.
                                            For Each eFooter In {MsWord.WdHeaderFooterIndex.wdHeaderFooterPrimary, MsWord.WdHeaderFooterIndex.wdHeaderFooterEvenPages}
                                                Dim oFooter = oDocument.Sections(iSection).Footers(eFooter)
                                                ' Setting the text replaces whatever the footer held
                                                ' before the page number is added.
                                                oFooter.Range.Text = "Page "
                                                ' Primary (odd) footers get the number on the left,
                                                ' and even-page footers get it on the right.
                                                oFooter.PageNumbers.Add(If(eFooter = MsWord.WdHeaderFooterIndex.wdHeaderFooterPrimary, MsWord.WdParagraphAlignment.wdAlignParagraphLeft, MsWord.WdParagraphAlignment.wdAlignParagraphRight))
                                            Next
                                        Next
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4811_CrossReferenceToTheBookmark()
        AssertScore(Run("AU3x4811", Sub(w)
                                        Dim oParagraph = w.ActiveDocument.Paragraphs(w.ActiveDocument.Paragraphs.Count).Range
                                        ' The collapsed range at End - 1 of the last paragraph
                                        ' puts a PAGEREF field to the bookmark Part0 just before
                                        ' its paragraph mark. The \h switch makes the field a link
                                        ' to that bookmark.
                                        w.ActiveDocument.Fields.Add(w.ActiveDocument.Range(oParagraph.End - 1, oParagraph.End - 1), MsWord.WdFieldType.wdFieldPageRef, "Part0 \h")
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4819_CitationOfABookSource()
        AssertScore(Run("AU3x4819", Sub(w)
                                        ' The source is given as bibliography XML, and its Tag
                                        ' element is the key that the citation field below must
                                        ' name.
                                        w.ActiveDocument.Bibliography.Sources.Add("<b:Source xmlns:b=""http://schemas.openxmlformats.org/officeDocument/2006/bibliography""><b:Tag>Smi07</b:Tag><b:SourceType>Book</b:SourceType><b:Author><b:Author><b:NameList><b:Person><b:Last>Smith</b:Last></b:Person></b:NameList></b:Author></b:Author><b:Title>Letters</b:Title></b:Source>")
                                        w.ActiveDocument.Fields.Add(w.Selection.Range, MsWord.WdFieldType.wdFieldCitation, "Smi07")
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4804_RightAlignedHeaderOnTheFirstSection()
        AssertScore(Run("AU3x4804", Sub(w)
                                        ' Only section 1's primary header is changed. Other
                                        ' sections and other header kinds keep what they had.
                                        Dim oHeader = w.ActiveDocument.Sections(1).Headers(MsWord.WdHeaderFooterIndex.wdHeaderFooterPrimary)
                                        oHeader.Range.Text = "My report"
                                        oHeader.Range.ParagraphFormat.Alignment = MsWord.WdParagraphAlignment.wdAlignParagraphRight
                                    End Sub), 100)
    End Sub

End Class
