' One test per unit of chapter 47 (functions and values): the learner's work done through the stand-in, then
' the unit's grade.
Imports Microsoft.Office.Interop.Excel

Public Class UnitTests47

    <Fact>
    Public Sub AU4x4702_ComputesTheTimeWorked()
        Assert.Equal(100, Score(RunUnit("AU4x4702", Sub() Sheet().Range("B4").Formula = "=B3-B2")))
        Assert.Equal(0, Score(RunUnit("AU4x4702", Sub() Sheet().Range("B4").Formula = "=B3+B2")))
    End Sub

    <Fact>
    Public Sub AU4x4703_BuildsTheDateWithDate()
        Assert.Equal(100, Score(RunUnit("AU4x4703", Sub() Sheet().Range("B2").Formula = "=DATE(2009,3,3)")))
        Assert.Equal(0, Score(RunUnit("AU4x4703", Sub() Sheet().Range("B2").Value = New Date(2009, 3, 3))))
    End Sub

    <Fact>
    Public Sub AU4x4707_ChangesTheThreeValues()
        Assert.Equal(100, Score(RunUnit("AU4x4707", Sub() Sheet(4).Range("B3:B5").Value = New Object(,) {{110}, {220}, {330}})))
        Assert.Equal(0, Score(RunUnit("AU4x4707", Sub() Sheet(4).Range("B3").Value = 110)))
    End Sub

End Class
