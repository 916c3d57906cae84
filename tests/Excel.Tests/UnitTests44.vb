' One test per unit of chapter 44 (charts, shapes, pictures): the learner's work done through the stand-in,
' then the unit's grade.
Imports Microsoft.Office.Interop.Excel

Public Class UnitTests44

    ''' <summary>The chart of the first sheet.</summary>
    Private Shared ReadOnly Property TheChart As Chart
        Get
            Return CType(CType(Sheet().ChartObjects(), ChartObjects).Item(1), ChartObject).Chart
        End Get
    End Property

    <Fact>
    Public Sub AU4x4407_PutsTheLegendAtTheBottom()
        Assert.Equal(100, Score(RunUnit("AU4x4407", Sub() TheChart.Legend.Position = XlLegendPosition.xlLegendPositionBottom)))
        Assert.Equal(0, Score(RunUnit("AU4x4407", Sub() TheChart.Legend.Position = XlLegendPosition.xlLegendPositionTop)))
    End Sub

    <Fact>
    Public Sub AU4x4408_SetsTheMajorUnit()
        Assert.Equal(100, Score(RunUnit("AU4x4408", Sub() CType(TheChart.Axes(XlAxisType.xlValue), Axis).MajorUnit = 400)))
        Assert.Equal(0, Score(RunUnit("AU4x4408", Sub() CType(TheChart.Axes(XlAxisType.xlValue), Axis).MajorUnit = 500)))
    End Sub

    <Fact>
    Public Sub AU4x4410_OverlapsAndNarrowsTheColumns()
        Assert.Equal(100, Score(RunUnit("AU4x4410", Sub()
                                                       CType(TheChart.ChartGroups(1), ChartGroup).Overlap = -20
                                                       CType(TheChart.ChartGroups(1), ChartGroup).GapWidth = 50
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4410", Sub() CType(TheChart.ChartGroups(1), ChartGroup).GapWidth = 50)))
    End Sub

End Class
