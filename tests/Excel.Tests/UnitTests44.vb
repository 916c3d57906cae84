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

    <Fact>
    Public Sub AU4x4402_ResizesAndMovesTheChart()
        Assert.Equal(100, Score(RunUnit("AU4x4402", Sub()
                                                       With CType(Sheet().ChartObjects(), ChartObjects)
                                                           .Width = 400
                                                           .Height = 250
                                                           .Left = 0
                                                           .Top = 0
                                                       End With
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4402", Sub() CType(Sheet().ChartObjects(), ChartObjects).Width = 400)))
    End Sub

    <Fact>
    Public Sub AU4x4404_CentresTheLabelsOfTheSecondSeries()
        Assert.Equal(100, Score(RunUnit("AU4x4404", Sub()
                                                       Dim oSeries As Series = CType(TheChart.SeriesCollection(2), Series)
                                                       oSeries.HasDataLabels = True
                                                       CType(oSeries.DataLabels(), DataLabels).Position = XlDataLabelPosition.xlLabelPositionCenter
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4404", Sub() CType(TheChart.SeriesCollection(2), Series).HasDataLabels = True)))
    End Sub

    <Fact>
    Public Sub AU4x4405_ColoursTheSecondSeries()
        Assert.Equal(100, Score(RunUnit("AU4x4405", Sub()
                                                       Dim oSeries As Series = CType(TheChart.SeriesCollection(2), Series)
                                                       oSeries.Format.Fill.BackColor.RGB = 3619790
                                                       oSeries.Border.ColorIndex = 18
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4405", Sub() CType(TheChart.SeriesCollection(2), Series).Format.Fill.BackColor.RGB = 3619790)))
    End Sub

    <Fact>
    Public Sub AU4x4406_SetsTheChartFontApartFromTheAxis()
        Assert.Equal(100, Score(RunUnit("AU4x4406", Sub()
                                                       TheChart.ChartArea.Font.Name = "Arial"
                                                       TheChart.ChartArea.Font.Size = 12
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4406", Sub() TheChart.ChartArea.Font.Name = "Arial")))
    End Sub

End Class
