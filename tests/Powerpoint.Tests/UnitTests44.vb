' One test per unit of the 44xx series (charts, objects, tables, SmartArt): the learner's work through the
' stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Public Class UnitTests44

    <Fact>
    Public Sub AU2x4401_InsertsAChartOnTheFourthSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4401")))
        Assert.Equal(100, Score(RunUnit("AU2x4401", Sub() Deck.Slides(4).Shapes.AddChart())))
    End Sub

    <Fact>
    Public Sub AU2x4402_SelectsTheChart()
        Assert.NotEqual(100, Score(RunUnit("AU2x4402")))
        Assert.Equal(100, Score(RunUnit("AU2x4402", Sub() Deck.Slides(4).Shapes(2).Select())))
    End Sub

    <Fact>
    Public Sub AU2x4407_EmbedsABitmapObject()
        Assert.NotEqual(100, Score(RunUnit("AU2x4407")))
        Assert.Equal(100, Score(RunUnit("AU2x4407", Sub() Deck.Slides(1).Shapes.AddOLEObject(100, 100, 200, 150, "Paint.Picture"))))
    End Sub

    <Fact>
    Public Sub AU2x4408_InsertsAFourByThreeTable()
        Assert.NotEqual(100, Score(RunUnit("AU2x4408")))
        Assert.Equal(100, Score(RunUnit("AU2x4408", Sub() Deck.Slides(2).Shapes.AddTable(4, 3, 60, 130, 600, 200))))
    End Sub

    <Fact>
    Public Sub AU2x4409_ChangesTheTableStyle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4409")))
        Assert.Equal(100, Score(RunUnit("AU2x4409", Sub() Deck.Slides(2).Shapes(2).Table.ApplyStyle("{2D5ABB26-0587-4C30-8999-92F81FD0307C}"))))
    End Sub

    <Fact>
    Public Sub AU2x4411_ResizesTheTableRowsAndColumns()
        Assert.NotEqual(100, Score(RunUnit("AU2x4411")))
        Assert.Equal(100, Score(RunUnit("AU2x4411", Sub()
                                                         Dim oTable As Table = Deck.Slides(2).Shapes(2).Table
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
                                                         oShape.Left = (Deck.PageSetup.SlideWidth - oShape.Width) / 2
                                                     End Sub)))
    End Sub

    <Fact>
    Public Sub AU2x4416_LinksTheTitleToTheLastSlide()
        Assert.NotEqual(100, Score(RunUnit("AU2x4416")))
        Assert.Equal(100, Score(RunUnit("AU2x4416", Sub()
                                                         Dim oTitle As TextRange = Deck.Slides(1).Shapes(1).TextFrame.TextRange
                                                         oTitle.Text = "Go to the summary"
                                                         oTitle.ActionSettings(PpMouseActivation.ppMouseClick).Hyperlink.SubAddress = "-1,-1,LAST"
                                                     End Sub)))
    End Sub

End Class
