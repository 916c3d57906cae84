' One test per unit of chapter 43 (formulas, conditions, printing): the learner's work done through the
' stand-in, then the unit's grade.
Imports Microsoft.Office.Interop.Excel

Public Class UnitTests43

    <Fact>
    Public Sub AU4x4301_DatesTheSheetWithToday()
        Assert.Equal(100, Score(RunUnit("AU4x4301", Sub() Sheet().Range("B1").Formula = "=TODAY()")))
        Assert.Equal(0, Score(RunUnit("AU4x4301", Sub() Sheet().Range("B1").Formula = "=NOW()")))
    End Sub

    <Fact>
    Public Sub AU4x4307_CountsTheNamedArea()
        Assert.Equal(100, Score(RunUnit("AU4x4307", Sub()
                                                       Book.Names.Add("Sales", "=Sheet1!$C$4:$C$18")
                                                       Sheet().Range("C19").Formula = "=COUNT(Sales)"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4307", Sub() Sheet().Range("C19").Formula = "=COUNT(C4:C18)")))
    End Sub

End Class
