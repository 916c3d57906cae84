' One test per unit of chapter 42 (display, columns, cells, sheets): the learner's work done through the
' stand-in, then the unit's grade.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test makes two or more runs of one unit and compares the grades. The run that does the task
''' must score 100. Each other run leaves one part undone or does it wrongly, and must score 0. When
''' RunUnit gets only the unit id, no learner work is done, which shows that the starting workbook
''' does not already pass.
''' </summary>
Public Class UnitTests42

    <Fact>
    Public Sub AU4x4201_ZoomsTheWindow()
        ' A zoom of 120 must score 0, so the grade rests on the exact value 150 and not just on
        ' the zoom being changed.
        Assert.Equal(100, Score(RunUnit("AU4x4201", Sub() App.ActiveWindow.Zoom = 150)))
        Assert.Equal(0, Score(RunUnit("AU4x4201", Sub() App.ActiveWindow.Zoom = 120)))
    End Sub

    <Fact>
    Public Sub AU4x4202_WidensColumnG()
        ' Setting ColumnWidth on the whole column G widens every cell in it to 25.
        Assert.Equal(100, Score(RunUnit("AU4x4202", Sub() Sheet().Columns("G").ColumnWidth = 25)))
        Assert.Equal(0, Score(RunUnit("AU4x4202")))
    End Sub

    <Fact>
    Public Sub AU4x4205_CopiesTheCodesUnderTheName()
        ' Copy with a destination pastes B9:B10 into the two cells starting at G9, so the codes
        ' land in G9:G10.
        Assert.Equal(100, Score(RunUnit("AU4x4205", Sub() Sheet().Range("B9:B10").Copy(Sheet().Range("G9")))))
        Assert.Equal(0, Score(RunUnit("AU4x4205")))
    End Sub

    <Fact>
    Public Sub AU4x4207_MergesTheRegionCells()
        ' Merging only A5:A9 leaves A10 outside the region and must score 0, so all six rows must
        ' be merged.
        Assert.Equal(100, Score(RunUnit("AU4x4207", Sub() Sheet().Range("A5:A10").Merge())))
        Assert.Equal(0, Score(RunUnit("AU4x4207", Sub() Sheet().Range("A5:A9").Merge())))
    End Sub

    <Fact>
    Public Sub AU4x4208_TurnsTheMergedRegionText()
        ' Orientation 90 makes the text in A5 read upward; doing nothing must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4208", Sub() Sheet().Range("A5").Orientation = 90)))
        Assert.Equal(0, Score(RunUnit("AU4x4208")))
    End Sub

    <Fact>
    Public Sub AU4x4211_FixesTheRateCellInTheFormula()
        ' $I$12 is an absolute reference, so it stays fixed when the formula is filled down. In K5
        ' alone the relative I12 gives the same result, yet it must score 0, so the grade looks at
        ' more than the computed value.
        Assert.Equal(100, Score(RunUnit("AU4x4211", Sub() Sheet().Range("K5").Formula = "=J5*$I$12")))
        Assert.Equal(0, Score(RunUnit("AU4x4211", Sub() Sheet().Range("K5").Formula = "=J5*I12")))
    End Sub

    <Fact>
    Public Sub AU4x4213_RenamesAndColoursTheFirstSheet()
        ' Both the new name and the tab colour are needed; the rename alone must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4213", Sub()
                                                       Sheet().Name = "Sales"
                                                       Sheet().Tab.ColorIndex = 3
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4213", Sub() Sheet().Name = "Sales")))
    End Sub

    <Fact>
    Public Sub AU4x4214_DeletesTheFebruarySheet()
        ' Deleting a different sheet leaves the same number of sheets and must score 0, so the
        ' grade checks which sheet is gone.
        Assert.Equal(100, Score(RunUnit("AU4x4214", Sub() Sheet("Feb").Delete())))
        Assert.Equal(0, Score(RunUnit("AU4x4214", Sub() Sheet("Mar").Delete())))
    End Sub

    <Fact>
    Public Sub AU4x4215_MovesTheSummaryBetweenTheRegions()
        ' Move with After places Summary directly behind North; placing it behind South must score
        ' 0.
        Assert.Equal(100, Score(RunUnit("AU4x4215", Sub() Sheet("Summary").Move(After:=Sheet("North")))))
        Assert.Equal(0, Score(RunUnit("AU4x4215", Sub() Sheet("Summary").Move(After:=Sheet("South")))))
    End Sub

    <Fact>
    Public Sub AU4x4209_BreaksTheLabelOnTwoLines()
        Assert.Equal(100, Score(RunUnit("AU4x4209", Sub()
                                                       ' vbLf puts a line feed inside the text, which
                                                       ' wrapping then shows as two lines in the cell.
                                                       Sheet().Range("A5").Value = "Total" & vbLf & "sales"
                                                       Sheet().Range("A5").WrapText = True
                                                   End Sub)))
        ' Wrapping without the line feed must score 0, so the break in the value itself is graded.
        Assert.Equal(0, Score(RunUnit("AU4x4209", Sub() Sheet().Range("A5").WrapText = True)))
    End Sub

    <Fact>
    Public Sub AU4x4210_StylesOnlyTheTwoTotals()
        ' Styling J12 as well must score 0, so the style must cover exactly H12 and I12.
        Assert.Equal(100, Score(RunUnit("AU4x4210", Sub() Sheet().Range("H12:I12").Style = "Good")))
        Assert.Equal(0, Score(RunUnit("AU4x4210", Sub() Sheet().Range("H12:J12").Style = "Good")))
    End Sub

    <Fact>
    Public Sub AU4x4212_PastesTheValuesOnly()
        ' Assigning one range's Value to another copies the values alone, as a values-only paste
        ' does. A full Copy into C5 also brings formulas and formats, and must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4212", Sub() Sheet().Range("C5:C11").Value = Sheet().Range("B5:B11").Value)))
        Assert.Equal(0, Score(RunUnit("AU4x4212", Sub() Sheet().Range("B5:B11").Copy(Sheet().Range("C5")))))
    End Sub

    <Fact>
    Public Sub AU4x4206_TotalsTheRowAndShadesIt()
        ' The passing run writes the two labels, the sums and the shading in two pieces that leave
        ' column F out. Shading all of A11:L11 with no labels or sums must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4206", Sub()
                                                       Sheet().Range("B11").Value = "Total"
                                                       Sheet().Range("G11").Value = "Total"
                                                       For Each sColumn As String In New String() {"D", "E", "J", "K", "L"}
                                                           ' For column "D" this builds =SUM(D5:D10), and
                                                           ' likewise for E, J, K and L, so each total covers
                                                           ' rows 5 to 10.
                                                           Sheet().Range(sColumn & "11").Formula = "=SUM(" & sColumn & "5:" & sColumn & "10)"
                                                       Next
                                                       Sheet().Range("A11:E11").Interior.TintAndShade = 0.05
                                                       Sheet().Range("G11:L11").Interior.TintAndShade = 0.05
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4206", Sub() Sheet().Range("A11:L11").Interior.TintAndShade = 0.05)))
    End Sub

    <Fact>
    Public Sub AU4x4204_MovesTheTitleToA1()
        Assert.Equal(100, Score(RunUnit("AU4x4204", Sub() Sheet().Range("H1:I1").Cut(Sheet().Range("A1")))))
        ' Copied instead of moved, then the text alone moved (the name stays on H1:I1).
        Assert.Equal(0, Score(RunUnit("AU4x4204", Sub() Sheet().Range("H1:I1").Copy(Sheet().Range("A1")))))
        ' Cutting H1 alone moves only part of H1:I1, and this must score 0 as well.
        Assert.Equal(0, Score(RunUnit("AU4x4204", Sub() Sheet().Range("H1").Cut(Sheet().Range("A1")))))
    End Sub

    <Fact>
    Public Sub AU4x4203_DeletesTheCellsShiftingUp()
        ' xlShiftUp closes the gap by moving up the cells below A5:E5, within columns A to E only.
        Assert.Equal(100, Score(RunUnit("AU4x4203", Sub() Sheet().Range("A5:E5").Delete(XlDeleteShiftDirection.xlShiftUp))))
        ' Shifted left, then nothing deleted; deleting the whole row moves every marked comment, and PreTest starts again.
        Assert.Equal(0, Score(RunUnit("AU4x4203", Sub() Sheet().Range("A5:E5").Delete(XlDeleteShiftDirection.xlShiftToLeft))))
        Assert.Equal(0, Score(RunUnit("AU4x4203")))
        ' This run is checked by the ReadyState of its PreTest state, looked up by name in States,
        ' and not by a score.
        Assert.Equal(ReadyState.EnuReadyState.ShowDialogAndStartAgain, RunUnit("AU4x4203", Sub() Sheet().Range("5:5").Delete()).States("PreTest").ReadyState)
    End Sub

End Class
