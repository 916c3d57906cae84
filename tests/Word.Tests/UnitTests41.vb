Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x41xx: the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests41

    <Fact>
    Public Sub AU3x4102_RulersShown()
        AssertScore(Run("AU3x4102", Sub(w) w.ActiveWindow.ActivePane.DisplayRulers = True), 100)
    End Sub

End Class
