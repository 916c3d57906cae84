' One test per unit of the 41xx series (views, slides, text basics): the learner's work through the
' stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Public Class UnitTests41

    <Fact>
    Public Sub AU2x4112_SlideThreeGetsTheObjectLayoutAndATwoLineTitle()
        Assert.NotEqual(100, Score(RunUnit("AU2x4112")))
        Assert.Equal(100, Score(RunUnit("AU2x4112", Sub()
                                                         Deck.Slides(3).Layout = PpSlideLayout.ppLayoutObject
                                                         Deck.Slides(3).Shapes(2).TextFrame.TextRange.Text = "Slide 3 title" & vbCr & "Second line"
                                                     End Sub)))
    End Sub

End Class
