Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x45xx (tables): the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests45

    ''' <summary>
    ''' Re-reads the active document's first table on every call. Word's table index starts at 1.
    ''' </summary>
    Private Shared Function Table(ByVal w As MsWord.Application) As MsWord.Table
        Return w.ActiveDocument.Tables(1)
    End Function

    <Fact>
    Public Sub AU3x4502_CellsTyped()
        AssertScore(Run("AU3x4502", Sub(w)
                                        Dim t = Table(w)
                                        ' Cell takes (row, column), counting from 1. Row 1 gets
                                        ' the three headings; row 2 gets town and phone. Cell (2,
                                        ' 1) is left as the exercise gave it.
                                        t.Cell(1, 1).Range.Text = "Name" : t.Cell(1, 2).Range.Text = "Town" : t.Cell(1, 3).Range.Text = "Phone"
                                        t.Cell(2, 2).Range.Text = "Leeds" : t.Cell(2, 3).Range.Text = "0123"
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4503_RowInserted()
        AssertScore(Run("AU3x4503", Sub(w)
                                        Dim t = Table(w)
                                        ' Rows.Add with row 2 inserts the new row before it, so
                                        ' the new row becomes row 2. The two cells typed next are
                                        ' in that new row.
                                        t.Rows.Add(t.Rows(2))
                                        t.Cell(2, 2).Range.Text = "Leeds" : t.Cell(2, 3).Range.Text = "0123"
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4504_EmptyColumnDeleted()
        ' Deleting the third column removes the column the unit's summary says is empty.
        AssertScore(Run("AU3x4504", Sub(w) Table(w).Columns(3).Delete()), 100)
    End Sub

    <Fact>
    Public Sub AU3x4505_TableStyleApplied()
        ' The table style is given by its name as Word lists it.
        AssertScore(Run("AU3x4505", Sub(w) Table(w).Style = "Light Grid"), 100)
    End Sub

    <Fact>
    Public Sub AU3x4506_HeaderRowBorderAndShading()
        AssertScore(Run("AU3x4506", Sub(w)
                                        Dim oRow = Table(w).Rows(1)
                                        ' The bottom border of every cell in the header row is set
                                        ' to a single line, 3 pt wide.
                                        oRow.Cells.Borders(MsWord.WdBorderType.wdBorderBottom).LineStyle = MsWord.WdLineStyle.wdLineStyleSingle
                                        oRow.Cells.Borders(MsWord.WdBorderType.wdBorderBottom).LineWidth = MsWord.WdLineWidth.wdLineWidth300pt
                                        ' The shading is given as a Word colour number. It applies
                                        ' to all cells of the header row.
                                        oRow.Cells.Shading.BackgroundPatternColor = -704577537
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4507_WidthsAndHeight()
        AssertScore(Run("AU3x4507", Sub(w)
                                        Dim t = Table(w)
                                        ' Word's Width and Height are given in points.
                                        t.Columns(1).Width = 3 : t.Columns(2).Width = 2 : t.Columns(3).Width = 2
                                        t.Rows(1).Height = 1
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4508_HeaderRowCentred()
        AssertScore(Run("AU3x4508", Sub(w)
                                        Dim oRow = Table(w).Rows(1)
                                        ' Vertical centring is a cell setting, while horizontal
                                        ' centring is a paragraph setting. The header row needs
                                        ' both.
                                        oRow.Cells.VerticalAlignment = MsWord.WdCellVerticalAlignment.wdCellAlignVerticalCenter
                                        oRow.Range.ParagraphFormat.Alignment = MsWord.WdParagraphAlignment.wdAlignParagraphCenter
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4509_FirstColumnMerged()
        ' Merging cell (1, 1) with cell (3, 1) makes rows 1 to 3 of the first column one cell.
        AssertScore(Run("AU3x4509", Sub(w) Table(w).Cell(1, 1).Merge(Table(w).Cell(3, 1))), 100)
    End Sub

    <Fact>
    Public Sub AU3x4511_TableFilled()
        AssertScore(Run("AU3x4511", Sub(w)
                                        Dim sA = {"Alpha", "Bravo", "Charl", "Delta", "Echoe", "Foxtr"}
                                        Dim sB = {"Golf1", "Hotel", "India", "Julie", "Kilo1", "Limao"}
                                        ' Rows 1 to 6 are filled in columns 1 and 2. The arrays
                                        ' start at 0, so row i takes item i - 1; row 1, for
                                        ' example, gets "Alpha" and "Golf1".
                                        For i As Integer = 1 To 6
                                            Table(w).Cell(i, 1).Range.Text = sA(i - 1)
                                            Table(w).Cell(i, 2).Range.Text = sB(i - 1)
                                        Next
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4511_EmptyCellScoredWrong()
        ' An empty first cell still lets every phase end Ok; only the score drops, to 0.
        AssertScore(Run("AU3x4511", Sub(w) Table(w).Cell(1, 1).Range.Text = ""), 0)
    End Sub

    <Fact>
    Public Sub AU3x4512_TotalByFormula()
        ' Row 7, column 2 gets a formula field that sums the numbers above it in that column.
        AssertScore(Run("AU3x4512", Sub(w) Table(w).Cell(7, 2).Formula("=SUM(ABOVE)")), 100)
    End Sub

End Class
