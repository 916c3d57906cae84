' One test per unit of chapter 41 (workbooks, cells, formats): the learner's work done through the stand-in,
' then the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test pairs a run that must grade 100 with one that must grade 0, either with no learner
''' action or a near miss; Score fails outright if any phase but Test is not Ok, so each 0 is a
''' graded wrong answer, not a refused PreTest.
''' </summary>
Public Class UnitTests41

    <Fact>
    Public Sub AU4x4101_TicksAnswersOneAndFour()
        Assert.Equal(100, Score(RunUnit("AU4x4101", Sub()
                                                       ' Sheet() takes the default index 1; ticking answers
                                                       ' one and four grades 100, while answer two on its
                                                       ' own grades 0.
                                                       Sheet().Shapes.Item("Check Box 1").ControlFormat.Value = Constants.xlOn
                                                       Sheet().Shapes.Item("Check Box 4").ControlFormat.Value = Constants.xlOn
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4101", Sub() Sheet().Shapes.Item("Check Box 2").ControlFormat.Value = Constants.xlOn)))
    End Sub

    <Fact>
    Public Sub AU4x4102_HidesTheClipboardPane()
        ' The learner hides the command bar named "Clipboard"; a run with no action grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4102", Sub() App.CommandBars("Clipboard").Visible = False)))
        Assert.Equal(0, Score(RunUnit("AU4x4102")))
    End Sub

    <Fact>
    Public Sub AU4x4103_SavesTheNewWorkbookInTheExerciseFolder()
        Assert.Equal(100, Score(RunUnit("AU4x4103", Sub()
                                                       ' The passing run adds a comment to D11 on both
                                                       ' sheets and then saves into ExerciseFolder; the
                                                       ' failing run does neither, so this test does not
                                                       ' separate the comments from the save.
                                                       Sheet(1).Range("D11").AddComment("Jalralor exercise")
                                                       Sheet(2).Range("D11").AddComment("Jalralor exercise")
                                                       Book.SaveAs(Path.Combine(ExerciseFolder, "Exercise4103.xlsx"))
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4103")))
    End Sub

    <Fact>
    Public Sub AU4x4104_GoesToTheLastCellOfTheSecondSheet()
        Assert.Equal(100, Score(RunUnit("AU4x4104", Sub()
                                                       Sheet(2).Activate()
                                                       ' Sheet 2 is activated first so that the range is on
                                                       ' the active sheet; IV65536 is the last cell of a
                                                       ' grid of 256 columns by 65536 rows.
                                                       Sheet(2).Range("IV65536").Activate()
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4104")))
    End Sub

    <Fact>
    Public Sub AU4x4105_TypesTheDateAsDayMonthAndTheTexts()
        Assert.Equal(100, Score(RunUnit("AU4x4105", Sub()
                                                       With Sheet()
                                                           .Range("C3").Value = New Date(2008, 3, 3)
                                                           .Range("C3").NumberFormat = "dd/mm"
                                                           .Range("E4").Value = "Supplier"
                                                           .Range("B10").Value = "Printer"
                                                           .Range("A11").Value = "Total"
                                                       End With
                                                   End Sub)))
        ' The near miss enters the same date in C3 but with neither the "dd/mm" format nor the
        ' three texts.
        Assert.Equal(0, Score(RunUnit("AU4x4105", Sub() Sheet().Range("C3").Value = New Date(2008, 3, 3))))
    End Sub

    <Fact>
    Public Sub AU4x4106_TypesTheTotalLabel()
        Assert.Equal(100, Score(RunUnit("AU4x4106", Sub() Sheet().Range("A13").Value = "Total")))
        Assert.Equal(0, Score(RunUnit("AU4x4106")))
    End Sub

    <Fact>
    Public Sub AU4x4107_ClearsTheFormatsOfA2AndKeepsTheName()
        Assert.Equal(100, Score(RunUnit("AU4x4107", Sub() Sheet().Range("A2").Clear())))
        Assert.Equal(0, Score(RunUnit("AU4x4107")))
    End Sub

    <Fact>
    Public Sub AU4x4108_NotesStylesAndColoursA2()
        Assert.Equal(100, Score(RunUnit("AU4x4108", Sub()
                                                       With Sheet().Range("A2")
                                                           ' All four changes go to A2; the failing run leaves
                                                           ' A2 as the unit opened it.
                                                           .AddComment("Check the total")
                                                           .Style = "Good"
                                                           .Value = "Total"
                                                           .Interior.Color = 13561798
                                                       End With
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4108")))
    End Sub

    <Fact>
    Public Sub AU4x4109_SavesTheWorkbookAgain()
        Assert.Equal(100, Score(RunUnit("AU4x4109", Sub()
                                                       ' Book.Save rewrites the workbook the unit opened,
                                                       ' and the sleep puts 20 ms between opening it and
                                                       ' saving it.
                                                       Threading.Thread.Sleep(20)
                                                       Book.Save()
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4109")))
    End Sub

    <Fact>
    Public Sub AU4x4110_SubtractsByFormula()
        Assert.Equal(100, Score(RunUnit("AU4x4110", Sub() Sheet().Range("D5").Formula = "=B5-C5")))
        ' A constant in D5 in place of the formula grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4110", Sub() Sheet().Range("D5").Value = 750)))
    End Sub

    <Fact>
    Public Sub AU4x4111_AddsTheCellsOneByOne()
        Assert.Equal(100, Score(RunUnit("AU4x4111", Sub() Sheet().Range("B11").Formula = "=B5+B6+B7+B8+B9+B10")))
        ' Leaving B10 out of the sum (five terms instead of six) grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4111", Sub() Sheet().Range("B11").Formula = "=B5+B6+B7+B8+B9")))
    End Sub

    <Fact>
    Public Sub AU4x4112_MultipliesAndFormatsAsCurrency()
        Assert.Equal(100, Score(RunUnit("AU4x4112", Sub()
                                                       Sheet().Range("E5").Formula = "=C5*D5"
                                                       Sheet().Range("E5").Style = "Currency"
                                                   End Sub)))
        ' The right formula without the "Currency" style grades 0, so both changes are needed.
        Assert.Equal(0, Score(RunUnit("AU4x4112", Sub() Sheet().Range("E5").Formula = "=C5*D5")))
    End Sub

    <Fact>
    Public Sub AU4x4113_CopiesTheFormulasDown()
        ' Copy takes the relative references along, so each row from 6 to 10 gets formulas for its
        ' own cells, while filling D6:E10 with the constant 1 grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4113", Sub() Sheet().Range("D5:E5").Copy(Sheet().Range("D6:E10")))))
        Assert.Equal(0, Score(RunUnit("AU4x4113", Sub() Sheet().Range("D6:E10").Value = 1)))
    End Sub

    <Fact>
    Public Sub AU4x4114_FormatsTheAmountsWithThousands()
        Assert.Equal(100, Score(RunUnit("AU4x4114", Sub()
                                                       ' B5:B11 runs one row further than C5:C10 and
                                                       ' D5:D10.
                                                       For Each sArea As String In New String() {"B5:B11", "C5:C10", "D5:D10"}
                                                           Sheet().Range(sArea).NumberFormat = "#,##0"
                                                       Next
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4114")))
    End Sub

    <Fact>
    Public Sub AU4x4115_AppliesTheMedianTheme()
        ' The theme file comes from TestFile, that is, from the TestData folder beside the test
        ' assembly.
        Assert.Equal(100, Score(RunUnit("AU4x4115", Sub() Book.ApplyTheme(TestFile("Median.thmx")))))
        Assert.Equal(0, Score(RunUnit("AU4x4115")))
    End Sub

    <Fact>
    Public Sub AU4x4116_MakesTheTitleBoldItalicRed()
        Assert.Equal(100, Score(RunUnit("AU4x4116", Sub()
                                                       With Sheet().Range("A1").Font
                                                           .Bold = True
                                                           .Italic = True
                                                           .Color = 255
                                                       End With
                                                   End Sub)))
        ' Bold alone grades 0, so italic and the font colour are both needed as well.
        Assert.Equal(0, Score(RunUnit("AU4x4116", Sub() Sheet().Range("A1").Font.Bold = True)))
    End Sub

    <Fact>
    Public Sub AU4x4117_ChangesTheTitleFont()
        Assert.Equal(100, Score(RunUnit("AU4x4117", Sub()
                                                       Sheet().Range("A1").Font.Name = "Arial"
                                                       Sheet().Range("A1").Font.Size = 14
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4117")))
    End Sub

    <Fact>
    Public Sub AU4x4118_CentresTheHeadings()
        Assert.Equal(100, Score(RunUnit("AU4x4118", Sub() Sheet().Range("B4:E4").HorizontalAlignment = Constants.xlCenter)))
        ' Centring the wider A4:F4 grades 0, so the grade depends on the exact range, not only on
        ' the headings being centred.
        Assert.Equal(0, Score(RunUnit("AU4x4118", Sub() Sheet().Range("A4:F4").HorizontalAlignment = Constants.xlCenter)))
    End Sub

    <Fact>
    Public Sub AU4x4119_FillsTheTitleRowWithAccentOne()
        Assert.Equal(100, Score(RunUnit("AU4x4119", Sub() Sheet().Range("A1:F1").Interior.ThemeColor = XlThemeColor.xlThemeColorAccent1)))
        ' Filling one column too far, to G1, grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4119", Sub() Sheet().Range("A1:G1").Interior.ThemeColor = XlThemeColor.xlThemeColorAccent1)))
        ' The fill runs down into A2, under the title's first cell.
        Assert.Equal(0, Score(RunUnit("AU4x4119", Sub() Sheet().Range("A1:F1,A2").Interior.ThemeColor = XlThemeColor.xlThemeColorAccent1)))
    End Sub

    <Fact>
    Public Sub AU4x4120_FramesTheTitleRowInRed()
        ' A medium border around A1:F1 in colour 255 grades 100, while a continuous line on the
        ' range's borders with no weight or colour set grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4120", Sub() Sheet().Range("A1:F1").BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, Color:=255))))
        ' A wrong answer goes on to TestComplete, which closes the learner's workbook and empties its folder.
        Assert.Equal(0, Score(RunUnit("AU4x4120", Sub() Sheet().Range("A1:F1").Borders.LineStyle = XlLineStyle.xlContinuous)))
        Assert.Empty(Directory.GetFiles(ExerciseFolder))
    End Sub

    <Fact>
    Public Sub AU4x4121_TurnsThePageToLandscape()
        ' Landscape orientation on sheet 1 grades 100; the page left as opened grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4121", Sub() Sheet().PageSetup.Orientation = XlPageOrientation.xlLandscape)))
        Assert.Equal(0, Score(RunUnit("AU4x4121")))
    End Sub

    <Fact>
    Public Sub AU4x4122_PrintsTheWorkbook()
        ' PrintOut is called with no arguments, so every default applies; a run that prints
        ' nothing grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4122", Sub() Book.PrintOut())))
        Assert.Equal(0, Score(RunUnit("AU4x4122")))
    End Sub

    <Fact>
    Public Sub AU4x4123_OpensANewWorkbook()
        ' In AU4x4108 an added workbook makes PreTest wait with "Message A.", but here adding one
        ' is the answer and every phase but Test must still end Ok.
        Assert.Equal(100, Score(RunUnit("AU4x4123", Sub() App.Workbooks.Add())))
        Assert.Equal(0, Score(RunUnit("AU4x4123")))
    End Sub

End Class
