' One test per unit of chapter 43 (formulas, conditions, printing): the learner's work done through the
' stand-in, then the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test grades one unit at least twice. The run with the work done must score 100, and a run
''' with a near miss must score 0. The difference between the two runs shows which detail the grade
''' depends on.
''' </summary>
Public Class UnitTests43

    <Fact>
    Public Sub AU4x4301_DatesTheSheetWithToday()
        ' NOW() also gives today's date, with the time added, yet it must score 0, so the function
        ' itself must be TODAY.
        Assert.Equal(100, Score(RunUnit("AU4x4301", Sub() Sheet().Range("B1").Formula = "=TODAY()")))
        Assert.Equal(0, Score(RunUnit("AU4x4301", Sub() Sheet().Range("B1").Formula = "=NOW()")))
    End Sub

    <Fact>
    Public Sub AU4x4307_CountsTheNamedArea()
        Assert.Equal(100, Score(RunUnit("AU4x4307", Sub()
                                                       ' Names.Add binds the workbook name Sales to
                                                       ' Sheet1!C4:C18, so COUNT(Sales) counts the same
                                                       ' cells as COUNT(C4:C18).
                                                       Book.Names.Add("Sales", "=Sheet1!$C$4:$C$18")
                                                       Sheet().Range("C19").Formula = "=COUNT(Sales)"
                                                   End Sub)))
        ' The plain range gives the same count but must score 0, so using the name is what is
        ' graded.
        Assert.Equal(0, Score(RunUnit("AU4x4307", Sub() Sheet().Range("C19").Formula = "=COUNT(C4:C18)")))
    End Sub

    <Fact>
    Public Sub AU4x4308_AllowsOnlyTheGradeLetters()
        Assert.Equal(100, Score(RunUnit("AU4x4308", Sub()
                                                       With Sheet().Range("M4:M18").Validation
                                                           ' A list validation with Formula1 "a,b,c,d,e,f,g"
                                                           ' allows only those seven comma-separated entries in
                                                           ' M4:M18.
                                                           .Add(XlDVType.xlValidateList, Formula1:="a,b,c,d,e,f,g")
                                                           .ErrorMessage = "Type a letter from a to g."
                                                       End With
                                                   End Sub)))
        ' The same validation without the error message must score 0, so the message is part of
        ' the grade.
        Assert.Equal(0, Score(RunUnit("AU4x4308", Sub() Sheet().Range("M4:M18").Validation.Add(XlDVType.xlValidateList, Formula1:="a,b,c,d,e,f,g"))))
    End Sub

    <Fact>
    Public Sub AU4x4309_FreezesThePanesAfterColumnB()
        Assert.Equal(100, Score(RunUnit("AU4x4309", Sub()
                                                       With App.ActiveWindow
                                                           ' SplitColumn 2 with SplitRow 0 places the split
                                                           ' after column B and none across the rows.
                                                           ' FreezePanes then freezes the split set just above.
                                                           .SplitColumn = 2
                                                           .SplitRow = 0
                                                           .FreezePanes = True
                                                           ' ScrollColumn 11 scrolls the right-hand pane to
                                                           ' start at column K. Scrolling without freezing must
                                                           ' score 0.
                                                           .ScrollColumn = 11
                                                       End With
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4309", Sub() App.ActiveWindow.ScrollColumn = 11)))
    End Sub

    <Fact>
    Public Sub AU4x4310_RepeatsColumnsAAndBOnEveryPage()
        ' PrintTitleColumns repeats columns A and B on each printed page. Setting a title row
        ' instead must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4310", Sub() Sheet().PageSetup.PrintTitleColumns = "$A:$B")))
        Assert.Equal(0, Score(RunUnit("AU4x4310", Sub() Sheet().PageSetup.PrintTitleRows = "$1:$1")))
    End Sub

    <Fact>
    Public Sub AU4x4311_HidesTheDraftRows()
        ' Rows 20 and 21 must be hidden and row 22 must stay visible, since hiding 20:22 scores 0.
        Assert.Equal(100, Score(RunUnit("AU4x4311", Sub() Sheet().Rows("20:21").Hidden = True)))
        Assert.Equal(0, Score(RunUnit("AU4x4311", Sub() Sheet().Rows("20:22").Hidden = True)))
    End Sub

    <Fact>
    Public Sub AU4x4312_SetsThePrintArea()
        ' The print area must end at row 18; $A$1:$G$20 takes in two more rows and must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4312", Sub() Sheet().PageSetup.PrintArea = "$A$1:$G$18")))
        Assert.Equal(0, Score(RunUnit("AU4x4312", Sub() Sheet().PageSetup.PrintArea = "$A$1:$G$20")))
    End Sub

    <Fact>
    Public Sub AU4x4313_BreaksThePageBeforeColumnM()
        Assert.Equal(100, Score(RunUnit("AU4x4313", Sub()
                                                       ' The window must also be in page break preview.
                                                       ' Adding the break before column M alone must score
                                                       ' 0.
                                                       App.ActiveWindow.View = XlWindowView.xlPageBreakPreview
                                                       Sheet().VPageBreaks.Add(Sheet().Range("M1"))
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4313", Sub() Sheet().VPageBreaks.Add(Sheet().Range("M1")))))
    End Sub

    <Fact>
    Public Sub AU4x4314_PutsTheSheetNameAndPageNumberInTheMargins()
        Assert.Equal(100, Score(RunUnit("AU4x4314", Sub()
                                                       ' In Excel header and footer text, &A stands for the
                                                       ' sheet name and &P for the page number. Setting the
                                                       ' header alone must score 0.
                                                       Sheet().PageSetup.CenterHeader = "&A"
                                                       Sheet().PageSetup.CenterFooter = "&P"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4314", Sub() Sheet().PageSetup.CenterHeader = "&A")))
    End Sub

    <Fact>
    Public Sub AU4x4306_FillsTheWeeksAndTheLastRow()
        Assert.Equal(100, Score(RunUnit("AU4x4306", Sub()
                                                       ' The label number is r - 2, so row 4 gets Week 2
                                                       ' and row 18 gets Week 16.
                                                       For r As Integer = 4 To 18
                                                           Sheet().Range("A" & r).Value = "Week " & (r - 2)
                                                       Next
                                                       ' Cells(18, c) walks row 18 across columns B to K.
                                                       ' Each value is 10 times (c - 1), so B18 gets 10 and
                                                       ' K18 gets 100.
                                                       For c As Integer = 2 To 11
                                                           Sheet().Cells(18, c).Value = 10 * (c - 1)
                                                       Next
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4306", Sub() Sheet().Range("A4").Value = "Week 2")))
    End Sub

    <Fact>
    Public Sub AU4x4304_HighlightsTheMarksOverOneHundredThirty()
        Assert.Equal(100, Score(RunUnit("AU4x4304", Sub()
                                                       ' Add returns the new rule as an Object, so CType is
                                                       ' needed before setting its colours. The rule marks
                                                       ' values greater than 130 in K4:K18.
                                                       Dim oCondition As FormatCondition = CType(Sheet().Range("K4:K18").FormatConditions.Add(XlFormatConditionType.xlCellValue, XlFormatConditionOperator.xlGreater, "=130"), FormatCondition)
                                                       oCondition.Font.Color = &H6009C
                                                       oCondition.Interior.Color = 0
                                                   End Sub)))
        ' A rule over 120 with no colours set must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4304", Sub() Sheet().Range("K4:K18").FormatConditions.Add(XlFormatConditionType.xlCellValue, XlFormatConditionOperator.xlGreater, "=120"))))
    End Sub

    <Fact>
    Public Sub AU4x4305_RecoloursTheHighlight()
        Assert.Equal(100, Score(RunUnit("AU4x4305", Sub()
                                                       ' FormatConditions(1) is the first rule on K4:K18,
                                                       ' so one must already exist when this action runs.
                                                       Dim oCondition As FormatCondition = CType(Sheet().Range("K4:K18").FormatConditions(1), FormatCondition)
                                                       oCondition.Font.Color = 255
                                                       oCondition.Interior.Color = 65535
                                                   End Sub)))
        ' Changing only the font colour must score 0; the fill colour is graded too.
        Assert.Equal(0, Score(RunUnit("AU4x4305", Sub() CType(Sheet().Range("K4:K18").FormatConditions(1), FormatCondition).Font.Color = 255)))
    End Sub

    <Fact>
    Public Sub AU4x4302_PassesTheMarksAboveOneHundredTwenty()
        ' A doubled quote inside the VB string gives one quote in the formula. The test must be
        ' strictly greater than 120, because the >= version also passes a mark of exactly 120 and
        ' must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4302", Sub() Sheet().Range("L4").Formula = "=IF(K4>120,""Passed"",""Failed"")")))
        Assert.Equal(0, Score(RunUnit("AU4x4302", Sub() Sheet().Range("L4").Formula = "=IF(K4>=120,""Passed"",""Failed"")")))
    End Sub

    <Fact>
    Public Sub AU4x4303_ShowsTheSuffixByFormat()
        Assert.Equal(100, Score(RunUnit("AU4x4303", Sub()
                                                       ' Each code is read first, then given the format
                                                       ' @"-STA", which shows the text followed by -STA.
                                                       ' The value is then cut by four characters, the
                                                       ' length of -STA. A cell holding X12-STA becomes X12
                                                       ' and still shows X12-STA.
                                                       For Each oCell As Range In Sheet().Range("B4:B18")
                                                           Dim s As String = CStr(oCell.Value)
                                                           oCell.NumberFormat = "@""-STA"""
                                                           oCell.Value = s.Substring(0, s.Length - 4)
                                                       Next
                                                   End Sub)))
        ' Setting the format without trimming the values must score 0.
        Assert.Equal(0, Score(RunUnit("AU4x4303", Sub() Sheet().Range("B4:B18").NumberFormat = "@""-STA""")))
    End Sub

End Class
