' One test per unit of chapter 47 (functions and values): the learner's work done through the stand-in, then
' the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each pair below gives the correct work for 100 and a near miss for 0; the extra cases probe
''' short formulas, a cell reference used as a criterion, and the thread culture.
''' </summary>
Public Class UnitTests47

    <Fact>
    Public Sub AU4x4702_ComputesTheTimeWorked()
        ' Time worked is the end time in B3 minus the start time in B2; adding the two instead
        ' grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4702", Sub() Sheet().Range("B4").Formula = "=B3-B2")))
        Assert.Equal(0, Score(RunUnit("AU4x4702", Sub() Sheet().Range("B4").Formula = "=B3+B2")))
    End Sub

    <Fact>
    Public Sub AU4x4703_BuildsTheDateWithDate()
        Assert.Equal(100, Score(RunUnit("AU4x4703", Sub() Sheet().Range("B2").Formula = "=DATE(2009,3,3)")))
        ' Typing the same date into B2 as a constant grades 0, so the unit requires the value to
        ' come from a DATE formula.
        Assert.Equal(0, Score(RunUnit("AU4x4703", Sub() Sheet().Range("B2").Value = New Date(2009, 3, 3))))
    End Sub

    <Fact>
    Public Sub AU4x4707_ChangesTheThreeValues()
        ' The three values go into B3:B5 of the fourth sheet as a 3×1 array; changing only B3
        ' grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4707", Sub() Sheet(4).Range("B3:B5").Value = New Object(,) {{110}, {220}, {330}})))
        Assert.Equal(0, Score(RunUnit("AU4x4707", Sub() Sheet(4).Range("B3").Value = 110)))
    End Sub

    <Fact>
    Public Sub AU4x4701_CodesTheCustomerByFormula()
        ' UPPER must wrap the LEFT part, giving the first two characters of B33 in capitals
        ' followed by the last two characters of C33. The same formula without UPPER grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4701", Sub() Sheet(2).Range("A33").Formula = "=UPPER(LEFT(B33,2))&RIGHT(C33,2)")))
        Assert.Equal(0, Score(RunUnit("AU4x4701", Sub() Sheet(2).Range("A33").Formula = "=LEFT(B33,2)&RIGHT(C33,2)")))
    End Sub

    <Fact>
    Public Sub AU4x4711_RoundsTheAmount()
        ' Rounding the product to 2 decimals is required; rounding to 0 decimals grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4711", Sub() Sheet().Range("D4").Formula = "=ROUND(B4*C4,2)")))
        Assert.Equal(0, Score(RunUnit("AU4x4711", Sub() Sheet().Range("D4").Formula = "=ROUND(B4*C4,0)")))
    End Sub

    <Fact>
    Public Sub AU4x4713_AddsAndShowsTheBestScenario()
        ' Add creates the "Best" scenario, changing D5 to 0.15 given as text, but only Show
        ' applies it; adding without showing grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4713", Sub() CType(Sheet().Scenarios(), Scenarios).Add("Best", Sheet().Range("D5"), "0.15").Show())))
        Assert.Equal(0, Score(RunUnit("AU4x4713", Sub() CType(Sheet().Scenarios(), Scenarios).Add("Best", Sheet().Range("D5"), "0.15"))))
    End Sub

    <Fact>
    Public Sub AU4x4713_GivesTheSameExerciseUnderADecimalComma()
        ' The current culture is saved, replaced by French (decimal comma) and restored in
        ' Finally, so later tests run under the original culture. Here 0.15 is passed as a Double,
        ' and the unit must still grade 100.
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Assert.Equal(100, Score(RunUnit("AU4x4713", Sub() CType(Sheet().Scenarios(), Scenarios).Add("Best", Sheet().Range("D5"), 0.15).Show())))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    <Fact>
    Public Sub AU4x4709_TakesTheAbsoluteGap()
        Assert.Equal(100, Score(RunUnit("AU4x4709", Sub() Sheet().Range("H4").Formula = "=ABS(IF(F4>G4,F4-G4,G4-F4))")))
        ' The ABS wrapper is required. The bare IF already yields a non-negative gap (F4 = 5, G4 =
        ' 8 gives 3 either way) but grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4709", Sub() Sheet().Range("H4").Formula = "=IF(F4>G4,F4-G4,G4-F4)")))
        ' A formula shorter than the checked positions.
        Assert.Equal(0, Score(RunUnit("AU4x4709", Sub() Sheet().Range("H4").Formula = "=F4")))
    End Sub

    <Fact>
    Public Sub AU4x4710_FixesTheSumAndEntersAnArrayFormula()
        Assert.Equal(100, Score(RunUnit("AU4x4710", Sub()
                                                       ' A7 holds the absolute-reference SUM. C9 must be
                                                       ' entered through FormulaArray; the same MAX entered
                                                       ' as a plain Formula grades 0.
                                                       Sheet().Range("A7").Formula = "=SUM($B$2:$B$6)"
                                                       Sheet().Range("C9").FormulaArray = "=MAX(B2:B6)"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4710", Sub()
                                                     Sheet().Range("A7").Formula = "=SUM($B$2:$B$6)"
                                                     Sheet().Range("C9").Formula = "=MAX(B2:B6)"
                                                 End Sub)))
        ' An array formula shorter than the checked positions.
        Assert.Equal(0, Score(RunUnit("AU4x4710", Sub()
                                                     Sheet().Range("A7").Formula = "=SUM($B$2:$B$6)"
                                                     ' An array formula too short for the checked
                                                     ' positions must still be graded, and it grades 0.
                                                     Sheet().Range("C9").FormulaArray = "=B2"
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4705_CountsAndSumsOneTown()
        Assert.Equal(100, Score(RunUnit("AU4x4705", Sub()
                                                       ' COUNTIF in B81 and SUMIF in B82 over rows 33–77
                                                       ' for the town; leaving B82 empty grades 0.
                                                       Sheet(2).Range("B81").Formula = "=COUNTIF(C33:C77,""Lyon"")"
                                                       Sheet(2).Range("B82").Formula = "=SUMIF(C33:C77,""Lyon"",E33:E77)"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4705", Sub() Sheet(2).Range("B81").Formula = "=COUNTIF(C33:C77,""Lyon"")")))
        ' The sum's criterion given as a cell that holds the town.
        Assert.Equal(100, Score(RunUnit("AU4x4705", Sub()
                                                       Sheet(2).Range("B81").Formula = "=COUNTIF(C33:C77,""Lyon"")"
                                                       ' The SUMIF criterion given as the reference C42
                                                       ' instead of the literal still grades 100.
                                                       Sheet(2).Range("B82").Formula = "=SUMIF(C33:C77,C42,E33:E77)"
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4708_ConsolidatesTheTwoRegions()
        ' R1C1 source areas cover rows 2–4, columns 2–3 (B2:C4) of Sheet4 and Sheet5. The fifth
        ' argument of Consolidate is CreateLinks: True grades 100, while False with the same sum
        ' and labels grades 0.
        Dim tSources As Object() = {"Sheet4!R2C2:R4C3", "Sheet5!R2C2:R4C3"}
        Assert.Equal(100, Score(RunUnit("AU4x4708", Sub() Sheet(6).Range("B2").Consolidate(tSources, XlConsolidationFunction.xlSum, True, True, True))))
        Assert.Equal(0, Score(RunUnit("AU4x4708", Sub() Sheet(6).Range("B2").Consolidate(tSources, XlConsolidationFunction.xlSum, True, True, False))))
    End Sub

    <Fact>
    Public Sub AU4x4704_FlagsTheTwoTowns()
        Assert.Equal(100, Score(RunUnit("AU4x4704", Sub()
                                                       ' Each row from 33 to 77 gets its own formula with
                                                       ' the row number spliced in. For r = 33, the formula
                                                       ' is =IF(OR(C33="Lyon",C33="Paris"),"Yes",""). AND
                                                       ' grades 0, since no cell equals both towns.
                                                       For r As Integer = 33 To 77
                                                           Sheet(2).Range("F" & r).Formula = "=IF(OR(C" & r & "=""Lyon"",C" & r & "=""Paris""),""Yes"","""")"
                                                       Next
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4704", Sub()
                                                     For r As Integer = 33 To 77
                                                         Sheet(2).Range("F" & r).Formula = "=IF(AND(C" & r & "=""Lyon"",C" & r & "=""Paris""),""Yes"","""")"
                                                     Next
                                                 End Sub)))
        ' One town and an empty text in the OR; one town in both nested IFs.
        For Each sFormula As String In {"=IF(OR(C#="""",C#=""Lyon""),""Yes"","""")", "=IF(C#=""Lyon"",""Yes"",IF(C#=""Lyon"",""Yes"",""""))"}
            ' Each "#" becomes the row number, so for r = 40 the second formula reads
            ' =IF(C40="Lyon","Yes",IF(C40="Lyon","Yes","")). Both formulas keep the shape of a
            ' two-town test and must grade 0.
            Assert.Equal(0, Score(RunUnit("AU4x4704", Sub()
                                                         For r As Integer = 33 To 77
                                                             Sheet(2).Range("F" & r).Formula = sFormula.Replace("#", r.ToString())
                                                         Next
                                                     End Sub)))
        Next
    End Sub

    <Fact>
    Public Sub AU4x4706_MultipliesTheTableByAnArrayFormula()
        ' FormulaArray over B16:D18 multiplies the 3×3 block B3:D5 by 10 as one array. A plain
        ' =B3*10 assigned to the range has its relative reference shifted per cell, yet grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4706", Sub() Sheet(3).Range("B16:D18").FormulaArray = "=B3:D5*10")))
        Assert.Equal(0, Score(RunUnit("AU4x4706", Sub() Sheet(3).Range("B16:D18").Formula = "=B3*10")))
    End Sub

End Class
