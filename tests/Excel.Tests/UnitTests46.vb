' One test per unit of chapter 46 (tables, filters, pivot tables) and of cell protection: the learner's work
' done through the stand-in, then the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test runs a unit through RunUnit, optionally with a learner action, and asserts the grade
''' from Score: an action that completes the exercise must give 100, and a partial, wrong or missing
''' one must give 0, so each pair pins both sides of the unit's check.
''' </summary>
Public Class UnitTests46

    <Fact>
    Public Sub AU4x4601_RestylesTheTable()
        ' The style name is the only change made; the second call passes no learner action, so the
        ' untouched table must grade 0.
        Assert.Equal(100, Score(RunUnit("AU4x4601", Sub() Sheet().ListObjects(1).TableStyle = "TableStyleLight9")))
        Assert.Equal(0, Score(RunUnit("AU4x4601")))
    End Sub

    <Fact>
    Public Sub AU4x4602_StressesTheLastColumnWithoutBands()
        ' Both flags are needed: the failing run below turns on the last-column emphasis but
        ' leaves the row stripes on, and must grade 0.
        Assert.Equal(100, Score(RunUnit("AU4x4602", Sub()
                                                       Sheet().ListObjects(1).ShowTableStyleLastColumn = True
                                                       Sheet().ListObjects(1).ShowTableStyleRowStripes = False
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4602", Sub() Sheet().ListObjects(1).ShowTableStyleLastColumn = True)))
    End Sub

    <Fact>
    Public Sub AU4x4603_AddsTheTotalsRow()
        Assert.Equal(100, Score(RunUnit("AU4x4603", Sub() Sheet().ListObjects(1).ShowTotals = True)))
        ' With no action the totals row stays hidden, which grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4603")))
        ' Both exercise comments gone: PreTest stops before grading.
        Assert.Null(RunUnit("AU4x4603", Sub() Sheet().Range("D90:D91").ClearComments()).Result)
    End Sub

    <Fact>
    Public Sub AU4x4813_UnlocksTheInputCells()
        ' Only the block C4:G13 on the second sheet loses its Locked flag for 100; unlocking the
        ' wider B3:H14, which contains that block, grades 0, so unlocking more than the input
        ' cells also fails.
        Assert.Equal(100, Score(RunUnit("AU4x4813", Sub() Sheet(2).Range("C4:G13").Locked = False)))
        Assert.Equal(0, Score(RunUnit("AU4x4813", Sub() Sheet(2).Range("B3:H14").Locked = False)))
    End Sub

    <Fact>
    Public Sub AU4x4609_SumsTheRegionWithDSum()
        ' DSUM over the list A4:F20 with the criteria block H1:I3 grades 100, while a SUMIF
        ' written into the same cell grades 0, so the unit accepts the database-function form.
        Assert.Equal(100, Score(RunUnit("AU4x4609", Sub() Sheet().Range("I13").Formula = "=DSUM(A4:F20,""Total"",H1:I3)")))
        Assert.Equal(0, Score(RunUnit("AU4x4609", Sub() Sheet().Range("I13").Formula = "=SUMIF(B5:B20,""North"",F5:F20)")))
    End Sub

    ''' <summary>A pivot table of the sales list on the second sheet, with the region in rows.</summary>
    Private Shared Function SalesPivot() As PivotTable
        ' Builds the base shared by the pivot tests: a pivot table named "Sales" at A3 of the
        ' second sheet, fed by A1:D10 of the first sheet, with Region in rows. Callers then add
        ' the column and data fields themselves. CType is needed because PivotTables() and
        ' PivotFields() return Object through interop.
        Dim oTable As PivotTable = CType(Sheet(2).PivotTables(), PivotTables).Add(Sheet(1).Range("A1:D10"), Sheet(2).Range("A3"), "Sales")
        CType(oTable.PivotFields("Region"), PivotField).Orientation = XlPivotFieldOrientation.xlRowField
        Return oTable
    End Function

    <Fact>
    Public Sub AU4x4610_PivotsTheSalesByRegionAndProduct()
        Assert.Equal(100, Score(RunUnit("AU4x4610", Sub()
                                                       ' Passing layout: Region in rows, Product in
                                                       ' columns, and Sales summed under the caption "Sum
                                                       ' of Sales".
                                                       Dim oTable As PivotTable = SalesPivot()
                                                       CType(oTable.PivotFields("Product"), PivotField).Orientation = XlPivotFieldOrientation.xlColumnField
                                                       oTable.AddDataField(oTable.PivotFields("Sales"), "Sum of Sales", XlConsolidationFunction.xlSum)
                                                   End Sub)))
        ' Failing run: there is no Product column field, and Sales is added with the default
        ' caption and function, reached through PivotTables(1) rather than through the returned
        ' object.
        Assert.Equal(0, Score(RunUnit("AU4x4610", Sub() SalesPivot().AddDataField(CType(Sheet(2).PivotTables(1), PivotTable).PivotFields("Sales")))))
    End Sub

    <Fact>
    Public Sub AU4x4611_SumsAndMaximisesTheSales()
        Assert.Equal(100, Score(RunUnit("AU4x4611", Sub()
                                                       ' Same layout as AU4x4610 plus a second Sales data
                                                       ' field summarised with Max, ending with the second
                                                       ' sheet active. The failing run below differs only
                                                       ' by lacking the Max field, so that field alone
                                                       ' decides the grade.
                                                       Dim oTable As PivotTable = SalesPivot()
                                                       CType(oTable.PivotFields("Product"), PivotField).Orientation = XlPivotFieldOrientation.xlColumnField
                                                       oTable.AddDataField(oTable.PivotFields("Sales"), "Sum of Sales", XlConsolidationFunction.xlSum)
                                                       oTable.AddDataField(oTable.PivotFields("Sales"), "Max of Sales", XlConsolidationFunction.xlMax)
                                                       Sheet(2).Activate()
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4611", Sub()
                                                     Dim oTable As PivotTable = SalesPivot()
                                                     CType(oTable.PivotFields("Product"), PivotField).Orientation = XlPivotFieldOrientation.xlColumnField
                                                     oTable.AddDataField(oTable.PivotFields("Sales"), "Sum of Sales", XlConsolidationFunction.xlSum)
                                                     Sheet(2).Activate()
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4612_TurnsOnPivotSelection()
        Assert.Equal(100, Score(RunUnit("AU4x4612", Sub()
                                                       ' PivotTableSelection is a setting of the
                                                       ' application, not of the workbook. Both runs
                                                       ' activate the second sheet, so this flag alone
                                                       ' separates 100 from 0.
                                                       App.PivotTableSelection = True
                                                       Sheet(2).Activate()
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4612", Sub() Sheet(2).Activate())))
    End Sub

    <Fact>
    Public Sub AU4x4613_LaysThePivotOutInTabularForm()
        Assert.Equal(100, Score(RunUnit("AU4x4613", Sub()
                                                       ' This action creates no pivot, so the second sheet
                                                       ' must already hold one. Switching its row layout to
                                                       ' tabular earns 100, while activating the sheet
                                                       ' alone grades 0.
                                                       CType(Sheet(2).PivotTables(1), PivotTable).RowAxisLayout(XlLayoutRowType.xlTabularRow)
                                                       Sheet(2).Activate()
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4613", Sub() Sheet(2).Activate())))
    End Sub

    <Fact>
    Public Sub AU4x4614_ChartsThePivotTable()
        Assert.Equal(100, Score(RunUnit("AU4x4614", Sub()
                                                       Sheet(2).Activate()
                                                       ' The passing chart takes its source from A3 of the
                                                       ' second sheet; the failing one charts the list
                                                       ' A1:D10 of the first sheet instead.
                                                       Sheet(2).Shapes.AddChart().Chart.SetSourceData(Sheet(2).Range("A3"))
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4614", Sub()
                                                     Sheet(2).Activate()
                                                     Sheet(2).Shapes.AddChart().Chart.SetSourceData(Sheet(1).Range("A1:D10"))
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4604_FiltersTwoRegions()
        ' Filters field 2 of A1:D10 on North or South. A filter on North alone grades 0, so both
        ' criteria joined by xlOr are required.
        Assert.Equal(100, Score(RunUnit("AU4x4604", Sub() Sheet().Range("A1:D10").AutoFilter(2, "=North", XlAutoFilterOperator.xlOr, "=South"))))
        Assert.Equal(0, Score(RunUnit("AU4x4604", Sub() Sheet().Range("A1:D10").AutoFilter(2, "=North"))))
    End Sub

    <Fact>
    Public Sub AU4x4608_AnswersInTheGrid()
        ' Six town/total pairs assigned as one 2-D block, so row index 0–5 of the array lands in
        ' sheet rows 6–11 of H:I.
        Dim tAnswers As Object(,) = {{"Lyon", 120}, {"Paris", 340}, {"Nice", 95}, {"Lille", 80}, {"Nantes", 150}, {"Metz", 60}}
        Assert.Equal(100, Score(RunUnit("AU4x4608", Sub()
                                                       Sheet().Range("H5").Value = "Town"
                                                       Sheet().Range("I5").Value = "Total"
                                                       Sheet().Range("H6:I11").Value = tAnswers
                                                   End Sub)))
        ' Headers only, with no answers below them, grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4608", Sub()
                                                     Sheet().Range("H5").Value = "Town"
                                                     Sheet().Range("I5").Value = "Total"
                                                 End Sub)))
        ' Each row's town typed in both of its cells.
        Assert.Equal(0, Score(RunUnit("AU4x4608", Sub()
                                                     Sheet().Range("H5").Value = "Town"
                                                     Sheet().Range("I5").Value = "Total"
                                                     ' For r = 0, both H6 and I6 receive tAnswers(0, 0),
                                                     ' a town name. The Total column then holds text, and
                                                     ' the run must grade 0 even though every town sits
                                                     ' in its right row.
                                                     For r As Integer = 0 To 5
                                                         Sheet().Range("H" & (6 + r) & ":I" & (6 + r)).Value = tAnswers(r, 0)
                                                     Next
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4615_SortsTheCodesAndLooksOneUp()
        Assert.Equal(100, Score(RunUnit("AU4x4615", Sub()
                                                       ' Sorting A33:E77 ascending on column A is what
                                                       ' earns the grade. The failing run writes the same
                                                       ' exact-match VLOOKUP without sorting and grades 0,
                                                       ' even though a FALSE match does not need sorted
                                                       ' data.
                                                       Sheet().Range("A33:E77").Sort(Sheet().Range("A33"), XlSortOrder.xlAscending)
                                                       Sheet().Range("I33").Formula = "=VLOOKUP(H33,A33:D77,4,FALSE)"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4615", Sub() Sheet().Range("I33").Formula = "=VLOOKUP(H33,A33:D77,4,FALSE)")))
    End Sub

    <Fact>
    Public Sub AU4x4606_ResetsTheTableAndDropsItsLastRow()
        Assert.Equal(100, Score(RunUnit("AU4x4606", Sub()
                                                       ' ShowAllData lifts any filter and the sort fields
                                                       ' are cleared. Row 89 is emptied before the table is
                                                       ' resized to A1:D88, so nothing remains in the row
                                                       ' the table gives up. Totals are shown last, on the
                                                       ' resized table. The failing run clears the sort and
                                                       ' shows totals but keeps the filter and the last
                                                       ' row.
                                                       Dim oTable As ListObject = Sheet().ListObjects(1)
                                                       Sheet().ShowAllData()
                                                       oTable.Sort.SortFields.Clear()
                                                       Sheet().Range("A89:D89").ClearContents()
                                                       oTable.Resize(Sheet().Range("A1:D88"))
                                                       oTable.ShowTotals = True
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4606", Sub()
                                                     Sheet().ListObjects(1).Sort.SortFields.Clear()
                                                     Sheet().ListObjects(1).ShowTotals = True
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4607_WritesTheFilterCriteria()
        ' The passing criteria block has headers in H1:I1 and two rows, each pairing a region with
        ' a sales condition. In an advanced-filter criteria range, rows are ORed and cells within
        ' a row are ANDed. Writing only the North row grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4607", Sub() Sheet().Range("H1:I3").Value = New Object(,) {{"Region", "Sales"}, {"North", ">100"}, {"South", ">200"}})))
        Assert.Equal(0, Score(RunUnit("AU4x4607", Sub() Sheet().Range("H1:I2").Value = New Object(,) {{"Region", "Sales"}, {"North", ">100"}})))
    End Sub

End Class
