' One test per unit of chapter 44 (charts, shapes, pictures): the learner's work done through the stand-in,
' then the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Chart tests reach the chart through TheChart and shape tests reach the box through TheTextBox.
''' Both properties look the object up again from Sheet() on each use, so an action sees the object
''' as it is at that moment. Each test pairs a run that must score 100 with one that must score 0.
''' </summary>
Public Class UnitTests44

    ''' <summary>The chart of the first sheet.</summary>
    Private Shared ReadOnly Property TheChart As Chart
        Get
            ' ChartObjects() without an argument returns the collection, and Item(1) is its first
            ' chart object. The Chart inside that object is returned, and each get repeats the
            ' whole lookup.
            Return CType(CType(Sheet().ChartObjects(), ChartObjects).Item(1), ChartObject).Chart
        End Get
    End Property

    <Fact>
    Public Sub AU4x4407_PutsTheLegendAtTheBottom()
        ' Only the bottom position passes; putting the legend at the top must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4407", Sub() TheChart.Legend.Position = XlLegendPosition.xlLegendPositionBottom)))
        Assert.Equal(0, Score(RunUnit("AU4x4407", Sub() TheChart.Legend.Position = XlLegendPosition.xlLegendPositionTop)))
    End Sub

    <Fact>
    Public Sub AU4x4408_SetsTheMajorUnit()
        ' MajorUnit sets the step between the value axis's major gridlines. A step of 500 instead
        ' of 400 must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4408", Sub() CType(TheChart.Axes(XlAxisType.xlValue), Axis).MajorUnit = 400)))
        Assert.Equal(0, Score(RunUnit("AU4x4408", Sub() CType(TheChart.Axes(XlAxisType.xlValue), Axis).MajorUnit = 500)))
    End Sub

    <Fact>
    Public Sub AU4x4410_OverlapsAndNarrowsTheColumns()
        Assert.Equal(100, Score(RunUnit("AU4x4410", Sub()
                                                       ' ChartGroups(1) is the first chart group. A
                                                       ' negative Overlap of -20 leaves a gap between the
                                                       ' columns of one category, and GapWidth 50 narrows
                                                       ' the space between categories.
                                                       CType(TheChart.ChartGroups(1), ChartGroup).Overlap = -20
                                                       CType(TheChart.ChartGroups(1), ChartGroup).GapWidth = 50
                                                   End Sub)))
        ' Setting the gap width without the overlap must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4410", Sub() CType(TheChart.ChartGroups(1), ChartGroup).GapWidth = 50)))
    End Sub

    <Fact>
    Public Sub AU4x4402_ResizesAndMovesTheChart()
        Assert.Equal(100, Score(RunUnit("AU4x4402", Sub()
                                                       ' Size and position are set on the whole
                                                       ' ChartObjects collection, so they apply to every
                                                       ' chart object on the sheet. Here the chart ends up
                                                       ' 400 by 250 points at the top-left corner.
                                                       With CType(Sheet().ChartObjects(), ChartObjects)
                                                           .Width = 400
                                                           .Height = 250
                                                           .Left = 0
                                                           .Top = 0
                                                       End With
                                                   End Sub)))
        ' Setting the width alone must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4402", Sub() CType(Sheet().ChartObjects(), ChartObjects).Width = 400)))
    End Sub

    <Fact>
    Public Sub AU4x4404_CentresTheLabelsOfTheSecondSeries()
        Assert.Equal(100, Score(RunUnit("AU4x4404", Sub()
                                                       Dim oSeries As Series = CType(TheChart.SeriesCollection(2), Series)
                                                       ' The labels of series 2 are turned on first, so
                                                       ' that DataLabels() has labels to position.
                                                       oSeries.HasDataLabels = True
                                                       CType(oSeries.DataLabels(), DataLabels).Position = XlDataLabelPosition.xlLabelPositionCenter
                                                   End Sub)))
        ' Labels that are shown but not centred must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4404", Sub() CType(TheChart.SeriesCollection(2), Series).HasDataLabels = True)))
    End Sub

    <Fact>
    Public Sub AU4x4405_ColoursTheSecondSeries()
        Assert.Equal(100, Score(RunUnit("AU4x4405", Sub()
                                                       Dim oSeries As Series = CType(TheChart.SeriesCollection(2), Series)
                                                       ' Both the fill colour and the border colour index
                                                       ' are graded; setting the fill alone must score 0.
                                                       oSeries.Format.Fill.BackColor.RGB = 3619790
                                                       oSeries.Border.ColorIndex = 18
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4405", Sub() CType(TheChart.SeriesCollection(2), Series).Format.Fill.BackColor.RGB = 3619790)))
    End Sub

    <Fact>
    Public Sub AU4x4406_SetsTheChartFontApartFromTheAxis()
        Assert.Equal(100, Score(RunUnit("AU4x4406", Sub()
                                                       ' Font name and size are set on the chart area as a
                                                       ' whole.
                                                       TheChart.ChartArea.Font.Name = "Arial"
                                                       TheChart.ChartArea.Font.Size = 12
                                                   End Sub)))
        ' Setting the name without the size must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4406", Sub() TheChart.ChartArea.Font.Name = "Arial")))
    End Sub

    ''' <summary>The text box of the first sheet.</summary>
    Private Shared ReadOnly Property TheTextBox As Shape
        Get
            ' The box is found by its shape name "TextBox 1", so the tests that use this property
            ' need a shape of that name on the sheet.
            Return Sheet().Shapes.Item("TextBox 1")
        End Get
    End Property

    <Fact>
    Public Sub AU4x4413_AddsATextBoxBesideTheChart()
        ' The box is placed at left 20 and top 300, and is 144 points wide and 36 high. An empty
        ' box with the same place and size must score 0, so the text is graded.
        Assert.Equal(100, Score(RunUnit("AU4x4413", Sub() Sheet().Shapes.AddTextbox(1, 20, 300, 144, 36).TextEffect.Text = "Quarterly sales")))
        Assert.Equal(0, Score(RunUnit("AU4x4413", Sub() Sheet().Shapes.AddTextbox(1, 20, 300, 144, 36))))
    End Sub

    <Fact>
    Public Sub AU4x4415_MovesTheTextBox()
        Assert.Equal(100, Score(RunUnit("AU4x4415", Sub()
                                                       ' Each += reads and writes through a fresh lookup of
                                                       ' the same shape, so the box moves 50 points right
                                                       ' and 20 points down.
                                                       TheTextBox.Left += 50
                                                       TheTextBox.Top += 20
                                                   End Sub)))
        ' Changing the width instead of the position must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4415", Sub() TheTextBox.Width += 10)))
    End Sub

    <Fact>
    Public Sub AU4x4416_SizesTheTextBox()
        Assert.Equal(100, Score(RunUnit("AU4x4416", Sub()
                                                       ' The width of 144.5 is a fractional point value.
                                                       ' Setting the height alone must score 0.
                                                       TheTextBox.Height = 72
                                                       TheTextBox.Width = 144.5
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4416", Sub() TheTextBox.Height = 72)))
    End Sub

    <Fact>
    Public Sub AU4x4417_ShapesTheText()
        ' The preset shape is given as a plain number cast to the enum type. Doing nothing must
        ' score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4417", Sub() TheTextBox.TextEffect.PresetShape = CType(40, Microsoft.Office.Core.MsoPresetTextEffectShape))))
        Assert.Equal(0, Score(RunUnit("AU4x4417")))
    End Sub

    <Fact>
    Public Sub AU4x4418_TurnsTheBoxIntoANotchedArrow()
        ' The notched and the plain right arrow are separate AutoShapeType values, and the plain
        ' one must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4418", Sub() TheTextBox.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow)))
        Assert.Equal(0, Score(RunUnit("AU4x4418", Sub() TheTextBox.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRightArrow)))
    End Sub

    <Fact>
    Public Sub AU4x4419_FillsAndTiltsTheArrow()
        Assert.Equal(100, Score(RunUnit("AU4x4419", Sub()
                                                       ' The passing run sets the notched arrow, then the
                                                       ' fill colour, then the camera. The shape type alone
                                                       ' must score 0.
                                                       TheTextBox.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow
                                                       TheTextBox.Fill.ForeColor.RGB = 255
                                                       ' SetPresetCamera applies one of the preset 3-D
                                                       ' camera views to the shape.
                                                       TheTextBox.ThreeD.SetPresetCamera(Microsoft.Office.Core.MsoPresetCamera.msoCameraIsometricLeftDown)
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4419", Sub() TheTextBox.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow)))
    End Sub

    <Fact>
    Public Sub AU4x4420_InsertsOnePicture()
        ' The same picture path is captured by both actions below.
        Dim sPicture As String = Path.Combine(ExerciseFolder, "Logo.png")
        ' The two MsoTriState arguments say the picture is not linked and is saved with the
        ' document. The picture goes at left 300 and top 300, sized 120 by 90 points.
        Assert.Equal(100, Score(RunUnit("AU4x4420", Sub() Sheet().Shapes.AddPicture(sPicture, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, 300, 300, 120, 90))))
        Assert.Equal(0, Score(RunUnit("AU4x4420", Sub()
                                                     Sheet().Shapes.AddPicture(sPicture, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, 300, 300, 120, 90)
                                                     ' A second copy placed 150 points further right
                                                     ' makes two pictures, which must score 0, so there
                                                     ' must be exactly one.
                                                     Sheet().Shapes.AddPicture(sPicture, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, 450, 300, 120, 90)
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4421_GreysThePicture()
        ' Black and white is a different colour type from grayscale and must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4421", Sub() Sheet().Shapes.Item("Picture 1").PictureFormat.ColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureGrayscale)))
        Assert.Equal(0, Score(RunUnit("AU4x4421", Sub() Sheet().Shapes.Item("Picture 1").PictureFormat.ColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureBlackAndWhite)))
    End Sub

    <Fact>
    Public Sub AU4x4422_TurnsThePictureOnItsSide()
        ' Rotation is measured in degrees clockwise, so 270 and 90 turn the picture to opposite
        ' sides. The 90-degree turn must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4422", Sub() Sheet().Shapes.Item("Picture 1").Rotation = 270)))
        Assert.Equal(0, Score(RunUnit("AU4x4422", Sub() Sheet().Shapes.Item("Picture 1").Rotation = 90)))
    End Sub

    <Fact>
    Public Sub AU4x4423_BringsTheTextBoxAboveThePicture()
        ' msoBringToFront puts the box above every other shape on the sheet, the picture included.
        ' Sending it to the back must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4423", Sub() TheTextBox.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoBringToFront))))
        Assert.Equal(0, Score(RunUnit("AU4x4423", Sub() TheTextBox.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoSendToBack))))
    End Sub

    <Fact>
    Public Sub AU4x4403_SelectsTheSecondSeries()
        Assert.Equal(100, Score(RunUnit("AU4x4403", Sub() CType(TheChart.SeriesCollection(2), Series).Select())))
        ' Selecting the third series instead of the second must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4403", Sub() CType(TheChart.SeriesCollection(3), Series).Select())))
    End Sub

    <Fact>
    Public Sub AU4x4412_PrintsTheChartInLandscape()
        Assert.Equal(100, Score(RunUnit("AU4x4412", Sub() TheChart.PageSetup.Orientation = XlPageOrientation.xlLandscape)))
        ' Only the chart's own PageSetup counts; the sheet's page setup set to landscape must
        ' score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4412", Sub() Sheet().PageSetup.Orientation = XlPageOrientation.xlLandscape)))
    End Sub

    <Fact>
    Public Sub AU4x4414_SelectsTheTextBox()
        Assert.Equal(100, Score(RunUnit("AU4x4414", Sub() TheTextBox.Select())))
        ' Selecting a cell instead of the box must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4414", Sub() Sheet().Range("A1").Select())))
    End Sub

    <Fact>
    Public Sub AU4x4401_ChartsTheQuarters()
        ' AddChart creates a clustered column chart, and SetSourceData binds it to A1:E3. The
        ' second run leaves column E out and must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4401", Sub() Sheet().Shapes.AddChart(XlChartType.xlColumnClustered).Chart.SetSourceData(Sheet().Range("A1:E3")))))
        Assert.Equal(0, Score(RunUnit("AU4x4401", Sub() Sheet().Shapes.AddChart(XlChartType.xlColumnClustered).Chart.SetSourceData(Sheet().Range("A1:D3")))))
    End Sub

    <Fact>
    Public Sub AU4x4409_AddsTheFifthSeries()
        ' The SERIES arguments are, in order, the name cell, the category cells, the value cells
        ' and the plot order. This run takes its name from F1 and its values from F2:F3 as series
        ' 5. Column E in place of F must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4409", Sub() CType(TheChart.SeriesCollection(), SeriesCollection).NewSeries().Formula = "=SERIES(Sheet1!$F$1,Sheet1!$A$2:$A$3,Sheet1!$F$2:$F$3,5)")))
        Assert.Equal(0, Score(RunUnit("AU4x4409", Sub() CType(TheChart.SeriesCollection(), SeriesCollection).NewSeries().Formula = "=SERIES(Sheet1!$E$1,Sheet1!$A$2:$A$3,Sheet1!$E$2:$E$3,5)")))
    End Sub

    <Fact>
    Public Sub AU4x4411_SavesTheChartAsATemplate()
        ' TemplateFolder is called before any run, and its return value is not used.
        TemplateFolder() ' the user's templates folder, as Office leaves it
        ' TemplatesPath ends with a path separator, so the file name is appended directly.
        Assert.Equal(100, Score(RunUnit("AU4x4411", Sub() TheChart.SaveChartTemplate(App().TemplatesPath & "Sales.crtx"))))
        Assert.Equal(0, Score(RunUnit("AU4x4411", Sub()
                                                      ' Changing the chart style before saving must score
                                                      ' 0, so the saved template must match the chart as
                                                      ' the unit leaves it.
                                                      TheChart.ChartStyle = 26
                                                      TheChart.SaveChartTemplate(App().TemplatesPath & "Sales.crtx")
                                                  End Sub)))
        ' Saving under a different file name must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4411", Sub() TheChart.SaveChartTemplate(App().TemplatesPath & "Other.crtx"))))
    End Sub

End Class
