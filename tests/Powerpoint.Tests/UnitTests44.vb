' One test per unit of the 44xx series (charts, objects, tables, SmartArt): the learner's work through the
' stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

''' <summary>
''' Grades each chart, object, table and SmartArt unit in at least two runs. The first run has no
''' action or a near-miss action, and its score must fall short of 100. The second run has the
''' completing action, and its score must be exactly 100. Each action works on the shared Deck and
''' App objects at fixed positions: slide 4 shape 2 for the chart, slide 2 shape 2 for the table and
''' slide 3 shape 2 for the SmartArt. Several tests build one parameterised lambda and vary a single
''' argument between the failing and passing runs, so that one setting alone decides the grade.
''' </summary>
Public Class UnitTests44

    <Fact>
    Public Sub AU2x4401_InsertsAChartOnTheFourthSlide()
        ' An unchanged exercise must not already earn full marks, otherwise the next assertion
        ' would show nothing about the added chart.
        Assert.NotEqual(100, Score(RunUnit("AU2x4401")))
        ' AddChart with no arguments uses the default chart type and placement, and the assertion
        ' shows that this is enough for full marks.
        Assert.Equal(100, Score(RunUnit("AU2x4401", Sub() Deck.Slides(4).Shapes.AddChart())))
    End Sub

    <Fact>
    Public Sub AU2x4402_SelectsTheChart()
        Assert.NotEqual(100, Score(RunUnit("AU2x4402")))
        ' Shape 2 is the chart and shape 1 the title, as the range case below shows, so selecting
        ' index 2 alone is the full-mark case.
        Assert.Equal(100, Score(RunUnit("AU2x4402", Sub() Deck.Slides(4).Shapes(2).Select())))
        ' The chart selected together with the title is not the chart alone.
        Assert.NotEqual(100, Score(RunUnit("AU2x4402", Sub() Deck.Slides(4).Shapes.Range(New Object() {1, 2}).Select())))
    End Sub

    <Fact>
    Public Sub AU2x4403_MakesTheChartA3DStackedColumn()
        ' The two runs differ only in the ChartType number, 54 against 55, so the grade rests on
        ' that exact value.
        Assert.NotEqual(100, Score(RunUnit("AU2x4403", Sub() Deck.Slides(4).Shapes(2).Chart.ChartType = 54)))
        Assert.Equal(100, Score(RunUnit("AU2x4403", Sub() Deck.Slides(4).Shapes(2).Chart.ChartType = 55)))
        ' The right type, but a series fewer: the series check answers (B).
        Dim oFewer = RunUnit("AU2x4403", Sub()
                                             Deck.Slides(4).Shapes(2).Chart.ChartType = 55
                                             ' Deleting series 3 keeps the type right but drops
                                             ' one series; the expected score is 0, not a partial
                                             ' mark, so one failed check voids the unit.
                                             Deck.Slides(4).Shapes(2).Chart.SeriesCollection(3).Delete()
                                         End Sub)
        Assert.Equal(0, Score(oFewer))
        Assert.EndsWith("(B).", oFewer.Result.Message)
    End Sub

    <Fact>
    Public Sub AU2x4404_LaysOutTheChartTitlesAxesAndTicks()
        ' The tick mark is the only argument, so the failing and passing runs share every title
        ' and axis setting; 3 falls short and -4142 earns full marks.
        Dim oLayout As Action(Of Integer) = Sub(tickMark)
                                                With Deck.Slides(4).Shapes(2).Chart
                                                    .HasTitle = True
                                                    .Axes(1).HasTitle = True
                                                    .Axes(2).HasTitle = True
                                                    ' The third axis is switched off; the last run below
                                                    ' repeats this on a chart type the existing comment
                                                    ' says lacks that axis.
                                                    .HasAxis(3) = False
                                                    .Axes(1).MajorTickMark = tickMark
                                                End With
                                            End Sub
        Assert.NotEqual(100, Score(RunUnit("AU2x4404", Sub() oLayout(3))))
        Assert.Equal(100, Score(RunUnit("AU2x4404", Sub() oLayout(-4142))))
        ' The same layout on a 2-D column chart, which has no series axis.
        Assert.Equal(0, Score(RunUnit("AU2x4404", Sub()
                                                       ' Switching to type 51 before the otherwise
                                                       ' full-mark layout drops the score to 0, which shows
                                                       ' the unit also checks the chart type set earlier.
                                                       Deck.Slides(4).Shapes(2).Chart.ChartType = 51
                                                       oLayout(-4142)
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4405_GivesTheChartStyle19()
        ' Only the ChartStyle number differs, 18 against 19, so the grade rests on that exact
        ' style.
        Assert.NotEqual(100, Score(RunUnit("AU2x4405", Sub() Deck.Slides(4).Shapes(2).Chart.ChartStyle = 18)))
        Assert.Equal(100, Score(RunUnit("AU2x4405", Sub() Deck.Slides(4).Shapes(2).Chart.ChartStyle = 19)))
    End Sub

    <Fact>
    Public Sub AU2x4406_SavesTheChartAsATemplate()
        ' The template goes in a Charts folder inside the parent directory of TemplateFolder, not
        ' inside TemplateFolder itself.
        Dim sTemplate As String = Path.Combine(Path.GetDirectoryName(TemplateFolder), "Charts", "JALRALOR.crtx")
        ' A template left from an earlier run would already exist during the baseline run, so it
        ' is removed before that run.
        If File.Exists(sTemplate) Then File.Delete(sTemplate)
        Assert.NotEqual(100, Score(RunUnit("AU2x4406")))
        Assert.Equal(100, Score(RunUnit("AU2x4406", Sub() Deck.Slides(4).Shapes(2).Chart.SaveChartTemplate(sTemplate))))
        ' Removed again so the next run starts without it; if an assertion above fails, this line
        ' is skipped and the check at the start clears the file instead.
        File.Delete(sTemplate)
    End Sub

    <Fact>
    Public Sub AU2x4407_EmbedsABitmapObject()
        Assert.NotEqual(100, Score(RunUnit("AU2x4407")))
        ' Embeds a new object of the Paint.Picture class on slide 1 at left 100, top 100, 200
        ' points wide and 150 high.
        Assert.Equal(100, Score(RunUnit("AU2x4407", Sub() Deck.Slides(1).Shapes.AddOLEObject(100, 100, 200, 150, "Paint.Picture"))))
    End Sub

    <Fact>
    Public Sub AU2x4408_InsertsAFourByThreeTable()
        Assert.NotEqual(100, Score(RunUnit("AU2x4408")))
        ' AddTable takes rows before columns, so 4, 3 gives four rows of three columns, placed at
        ' 60,130 in a 600 by 200 box.
        Assert.Equal(100, Score(RunUnit("AU2x4408", Sub() Deck.Slides(2).Shapes.AddTable(4, 3, 60, 130, 600, 200))))
    End Sub

    <Fact>
    Public Sub AU2x4409_ChangesTheTableStyle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4409")))
        ' ApplyStyle takes a table style identifier string and applies it to the table held by
        ' shape 2 on slide 2.
        Assert.Equal(100, Score(RunUnit("AU2x4409", Sub() Deck.Slides(2).Shapes(2).Table.ApplyStyle("{2D5ABB26-0587-4C30-8999-92F81FD0307C}"))))
    End Sub

    <Fact>
    Public Sub AU2x4410_BevelsTheTableCellsAndCentresTheirText()
        ' Every cell gets the same bevel, material and middle anchor; only the material argument
        ' differs between runs, Plastic2 falling short and DarkEdge earning full marks.
        Dim oCells As Action(Of MsoPresetMaterial) = Sub(material)
                                                        For Each oRow As Row In Deck.Slides(2).Shapes(2).Table.Rows
                                                            For Each oCell As Cell In oRow.Cells
                                                                oCell.Shape.ThreeD.BevelTopType = MsoBevelType.msoBevelSoftRound
                                                                oCell.Shape.ThreeD.PresetMaterial = material
                                                                oCell.Shape.TextFrame.VerticalAnchor = MsoVerticalAnchor.msoAnchorMiddle
                                                            Next
                                                        Next
                                                    End Sub
        Assert.NotEqual(100, Score(RunUnit("AU2x4410", Sub() oCells(MsoPresetMaterial.msoMaterialPlastic2))))
        Assert.Equal(100, Score(RunUnit("AU2x4410", Sub() oCells(MsoPresetMaterial.msoMaterialDarkEdge))))
    End Sub

    <Fact>
    Public Sub AU2x4411_ResizesTheTableRowsAndColumns()
        Assert.NotEqual(100, Score(RunUnit("AU2x4411")))
        Assert.Equal(100, Score(RunUnit("AU2x4411", Sub()
                                                         Dim oTable As Table = Deck.Slides(2).Shapes(2).Table
                                                         ' Rows 2 to 4 are set to 40 points and row 1 keeps
                                                         ' its height; columns 2 and 3 become 150 wide and
                                                         ' column 1 is untouched.
                                                         For i As Integer = 2 To 4
                                                             oTable.Rows(i).Height = 40
                                                         Next
                                                         oTable.Columns(2).Width = 150
                                                         oTable.Columns(3).Width = 150
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4412_CentresTheTable()
        Assert.NotEqual(100, Score(RunUnit("AU2x4412")))
        Assert.Equal(100, Score(RunUnit("AU2x4412", Sub()
                                                         Dim oShape As Shape = Deck.Slides(2).Shapes(2)
                                                         ' Left becomes half the spare width. For example,
                                                         ' with a 720-point slide and a 600-point table, (720
                                                         ' - 600) / 2 = 60. Top is not changed, so only
                                                         ' horizontal centring is done.
                                                         oShape.Left = (Deck.PageSetup.SlideWidth - oShape.Width) / 2
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4413_InsertsAnOrganizationChart()
        Dim oInsert As Action(Of String) = Sub(layout)
                                               ' Slide 3 is made the shown slide before the insert
                                               ' command opens its dialog, so the graphic lands
                                               ' there.
                                               App.ActiveWindow.View.GotoSlide(3)
                                               App.CommandBars.ExecuteMso("SmartArtInsert")
                                               ' The dialog window is found by its window class and
                                               ' caption, and the layout argument is the caption of
                                               ' the item clicked: Hierarchy falls short and
                                               ' Organization Chart earns full marks.
                                               OfficeStandIn.Desktop.Click(OfficeStandIn.Desktop.FindWindow("#32770", "Choose a SmartArt Graphic"), layout)
                                           End Sub
        Assert.NotEqual(100, Score(RunUnit("AU2x4413", Sub() oInsert("Hierarchy"))))
        Assert.Equal(100, Score(RunUnit("AU2x4413", Sub() oInsert("Organization Chart"))))
    End Sub

    <Fact>
    Public Sub AU2x4414_RemovesABoxFromTheOrganizationChart()
        Assert.NotEqual(100, Score(RunUnit("AU2x4414")))
        ' AllNodes lists every node of the graphic in one flat collection, so index 2 is its
        ' second box, whatever its level.
        Assert.Equal(100, Score(RunUnit("AU2x4414", Sub() Deck.Slides(3).Shapes(2).SmartArt.AllNodes(2).Delete())))
    End Sub

    <Fact>
    Public Sub AU2x4415_RestylesTheSmartArtAsAnOrganizationChart()
        Dim oRestyle As Action(Of String) = Sub(style)
                                                With Deck.Slides(3).Shapes(2).SmartArt
                                                    ' Layout and colour are the same in both runs; only
                                                    ' the quick style name changes, Intense Effect
                                                    ' falling short and Polished earning full marks.
                                                    .Layout = "Organization Chart"
                                                    .Color = "Transparent Gradient Range - Accent 1"
                                                    .QuickStyle = style
                                                End With
                                            End Sub
        Assert.NotEqual(100, Score(RunUnit("AU2x4415", Sub() oRestyle("Intense Effect"))))
        Assert.Equal(100, Score(RunUnit("AU2x4415", Sub() oRestyle("Polished"))))
    End Sub

    <Fact>
    Public Sub AU2x4416_LinksTheTitleToTheLastSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4416")))
        Assert.Equal(100, Score(RunUnit("AU2x4416", Sub()
                                                         Dim oTitle As TextRange = Deck.Slides(1).Shapes(1).TextFrame.TextRange
                                                         oTitle.Text = "Go to the summary"
                                                         ' Only SubAddress is set, with no Address, so the
                                                         ' click target is a location inside this
                                                         ' presentation; the title text is replaced first.
                                                         oTitle.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.SubAddress = "-1,-1,LAST"
                                                     End Sub)))
    End Sub

End Class
