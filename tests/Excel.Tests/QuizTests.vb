' One test per quiz unit (4508, 4509, 4712, 4820-4822): the learner ticks the answers through the stand-in's
' form controls, then the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test runs its unit twice through RunUnit, once with the expected ticks, which must grade
''' 100, and once with a wrong set, which must grade 0, and Score fails the test in either run
''' unless every phase but Test ended Ok.
''' </summary>
Public Class QuizTests

    ''' <summary>Ticks the numbered check boxes (or option buttons) of a sheet.</summary>
    Private Shared Function Tick(ByVal sheetIndex As Integer, ByVal prefix As String, ParamArray numbers As Integer()) As Action
        ' The lambda captures sheetIndex, prefix and numbers, and it looks up Sheet inside the
        ' loop, so the sheet comes from whichever workbook is active when the runner calls the
        ' action, not when Tick builds it.
        Return Sub()
                   For Each i As Integer In numbers
                       ' Shape names join the prefix and the number, so prefix "Check Box " with 3
                       ' gives "Check Box 3".
                       Sheet(sheetIndex).Shapes.Item(prefix & i).ControlFormat.Value = Constants.xlOn
                   Next
               End Sub
    End Function

    <Fact>
    Public Sub AU4x4508_TicksOneAndThree()
        Assert.Equal(100, Score(RunUnit("AU4x4508", Tick(2, "Check Box ", 1, 3))))
        Assert.Equal(0, Score(RunUnit("AU4x4508", Tick(2, "Check Box ", 1, 2))))
    End Sub

    <Fact>
    Public Sub AU4x4509_TicksOneAndTwo()
        Assert.Equal(100, Score(RunUnit("AU4x4509", Tick(2, "Check Box ", 1, 2))))
        Assert.Equal(0, Score(RunUnit("AU4x4509", Tick(2, "Check Box ", 3))))
    End Sub

    <Fact>
    Public Sub AU4x4712_ChoosesAnOptionOtherThanTheSecond()
        Assert.Equal(100, Score(RunUnit("AU4x4712", Tick(2, "Option Button ", 1))))
        Assert.Equal(0, Score(RunUnit("AU4x4712", Tick(2, "Option Button ", 2))))
    End Sub

    <Fact>
    Public Sub AU4x4820_TicksOneAndFour()
        Assert.Equal(100, Score(RunUnit("AU4x4820", Tick(1, "Check Box ", 1, 4))))
        Assert.Equal(0, Score(RunUnit("AU4x4820", Tick(1, "Check Box ", 1))))
    End Sub

    <Fact>
    Public Sub AU4x4821_TicksOneAndTwo()
        Assert.Equal(100, Score(RunUnit("AU4x4821", Tick(1, "Check Box ", 1, 2))))
        ' Ticking box 3 as well as the two right ones grades 0, so an extra tick counts against
        ' the learner.
        Assert.Equal(0, Score(RunUnit("AU4x4821", Tick(1, "Check Box ", 1, 2, 3))))
    End Sub

    <Fact>
    Public Sub AU4x4822_TicksOnlyTheSecond()
        Assert.Equal(100, Score(RunUnit("AU4x4822", Tick(1, "Check Box ", 2))))
        Assert.Equal(0, Score(RunUnit("AU4x4822", Tick(1, "Check Box ", 1, 2))))
    End Sub

End Class
