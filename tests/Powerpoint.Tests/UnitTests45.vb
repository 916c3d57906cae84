' One test per unit of the 45xx series (masters, backgrounds, animations, transitions, slide shows): the
' learner's work through the stand-in, then the unit's grade (full score with it, less without).
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Public Class UnitTests45

    <Fact>
    Public Sub AU2x4501_ColoursTheFirstSlideBackground()
        Assert.NotEqual(100, Score(RunUnit("AU2x4501")))
        Assert.Equal(100, Score(RunUnit("AU2x4501", Sub() Deck.Slides(1).Background.Fill.ForeColor.RGB = &HFF0000)))
    End Sub

    <Fact>
    Public Sub AU2x4509_ShowsTheNotesMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4509")))
        Assert.Equal(100, Score(RunUnit("AU2x4509", Sub() App.ActiveWindow.ViewType = PpViewType.ppViewNotesMaster)))
    End Sub

    <Fact>
    Public Sub AU2x4510_RemovesTheSlideNumberFromTheHandoutMaster()
        Assert.NotEqual(100, Score(RunUnit("AU2x4510")))
        Assert.Equal(100, Score(RunUnit("AU2x4510", Sub()
                                                         App.ActiveWindow.ViewType = PpViewType.ppViewHandoutMaster
                                                         Deck.HandoutMaster.Shapes(4).Delete()
                                                     End Sub)))
    End Sub

End Class
