' One test per unit of chapter 41 (workbooks, cells, formats): the learner's work done through the stand-in,
' then the unit's grade.
Imports Microsoft.Office.Interop.Excel

Public Class UnitTests41

    <Fact>
    Public Sub AU4x4101_TicksAnswersOneAndFour()
        Assert.Equal(100, Score(RunUnit("AU4x4101", Sub()
                                                       Sheet().Shapes.Item("Check Box 1").ControlFormat.Value = Constants.xlOn
                                                       Sheet().Shapes.Item("Check Box 4").ControlFormat.Value = Constants.xlOn
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4101", Sub() Sheet().Shapes.Item("Check Box 2").ControlFormat.Value = Constants.xlOn)))
    End Sub

End Class
