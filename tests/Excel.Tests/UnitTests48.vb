' One test per unit of chapter 48 (review, links, files): the learner's work done through the stand-in, then
' the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test pairs the completed exercise (100) with a partial or missing one (0); several of them
''' write files, open workbooks or run program commands inside the learner action.
''' </summary>
Public Class UnitTests48

    <Fact>
    Public Sub AU4x4802_CorrectsTheSpelling()
        ' All three corrected texts in D11, D13 and C31 are needed. Correcting only D11 grades 0,
        ' as does clearing it.
        Assert.Equal(100, Score(RunUnit("AU4x4802", Sub()
                                                       Sheet().Range("D11").Value = "The total"
                                                       Sheet().Range("D13").Value = "Goods received"
                                                       Sheet().Range("C31").Value = "Delivery address"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4802", Sub() Sheet().Range("D11").Value = "The total")))
        Assert.Equal(0, Score(RunUnit("AU4x4802", Sub() Sheet().Range("D11").ClearContents())))
    End Sub

    <Fact>
    Public Sub AU4x4803_LinksTheCellToTheRates()
        ' The hyperlink on B5 to Rates.xlsx must carry a ScreenTip; the same link without one
        ' grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4803", Sub() Sheet().Hyperlinks.Add(Sheet().Range("B5"), "Rates.xlsx", ScreenTip:="Open the rates"))))
        Assert.Equal(0, Score(RunUnit("AU4x4803", Sub() Sheet().Hyperlinks.Add(Sheet().Range("B5"), "Rates.xlsx"))))
    End Sub

    <Fact>
    Public Sub AU4x4804_SavesTheCurrentThemeAsAThemeFile()
        ' As the Save Current Theme dialog does: the workbook's theme written as a theme file in Document Themes.
        Dim sFile As String = Path.Combine(Path.GetDirectoryName(TemplateFolder()), "Document Themes", "Budget.thmx")
        Assert.Equal(100, Score(RunUnit("AU4x4804", Sub()
                                                       ' fFonts joins the names of the first three language
                                                       ' entries of a theme font set with commas. The XML
                                                       ' written holds the theme name, its twelve scheme
                                                       ' colours as RGB values, and the major and minor
                                                       ' font lists. The folder is created first, because
                                                       ' saving to a path in a missing folder fails.
                                                       Dim oTheme As Microsoft.Office.Core.OfficeTheme = Book.Theme
                                                       Dim fFonts = Function(f As Microsoft.Office.Core.ThemeFonts) String.Join(",", Enumerable.Range(1, 3).Select(Function(i) f(CType(i, Microsoft.Office.Core.MsoFontLanguageIndex)).Name))
                                                       Directory.CreateDirectory(Path.GetDirectoryName(sFile))
                                                       Dim oFile As New Xml.Linq.XElement("Theme", New Xml.Linq.XAttribute("Name", "Budget"),
                                                           New Xml.Linq.XAttribute("Colors", String.Join(",", Enumerable.Range(1, 12).Select(Function(i) oTheme.ThemeColorScheme.Colors(CType(i, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB))),
                                                           New Xml.Linq.XAttribute("MajorFonts", fFonts(oTheme.ThemeFontScheme.MajorFont)), New Xml.Linq.XAttribute("MinorFonts", fFonts(oTheme.ThemeFontScheme.MinorFont)))
                                                       oFile.Save(sFile)
                                                   End Sub)))
        ' With no theme file written, the unit grades 0.
        Assert.Equal(0, Score(RunUnit("AU4x4804")))
    End Sub

    <Fact>
    Public Sub AU4x4801_ReplacesTheTemporaryPrefix()
        ' Replaces the prefix TMP- with REF- across the sheet's cells. Replacing it with nothing
        ' removes the prefix but grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4801", Sub() Sheet().Cells.Replace("TMP-", "REF-"))))
        Assert.Equal(0, Score(RunUnit("AU4x4801", Sub() Sheet().Cells.Replace("TMP-", ""))))
        ' Nothing replaced, the active cell left outside the searched A1:Z100.
        Assert.Equal(0, Score(RunUnit("AU4x4801", Sub() Sheet().Range("AA200").Activate())))
    End Sub

    <Fact>
    Public Sub AU4x4805_SavesTheWorkbookAsATemplate()
        Assert.Equal(100, Score(RunUnit("AU4x4805", Sub()
                                                       Threading.Thread.Sleep(20)
                                                       ' Saves into TemplateFolder() as an Open XML
                                                       ' template named Budget.xltx; with no save, the unit
                                                       ' grades 0.
                                                       Book.SaveAs(Path.Combine(TemplateFolder(), "Budget.xltx"), XlFileFormat.xlOpenXMLTemplate)
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4805")))
    End Sub

    <Fact>
    Public Sub AU4x4806_BandsTheRowsOfTheTemplate()
        Dim sCreator As String = Path.Combine(TemplateFolder(), "Exercise4806.xlsx")
        Assert.Equal(100, Score(RunUnit("AU4x4806", Sub()
                                                       App.Workbooks.Open(sCreator)
                                                       For r As Integer = 20 To 24
                                                           ' Rows 20, 22 and 24 get the first colour and rows
                                                           ' 21 and 23 the second, through r Mod 2. Filling
                                                           ' C20:G24 with one colour grades 0.
                                                           Sheet().Range("C" & r & ":G" & r).Interior.Color = If(r Mod 2 = 0, 15726063, 14674911)
                                                       Next
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4806", Sub()
                                                     App.Workbooks.Open(sCreator)
                                                     Sheet().Range("C20:G24").Interior.Color = 15726063
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4809_ImportsTheQuotesFile()
        Dim sFile As String = Path.Combine(ExerciseFolder, "Quotes.txt")
        Assert.Equal(100, Score(RunUnit("AU4x4809", Sub()
                                                       Sheet(2).Activate()
                                                       ' Imports Quotes.txt from the exercise folder as a
                                                       ' text query at A3 of the second sheet. The passing
                                                       ' run names the query "Quotes" and calls
                                                       ' Refresh(False), which does not run in the
                                                       ' background, so the data is in place when the
                                                       ' action returns. Adding the query without a name or
                                                       ' a refresh grades 0.
                                                       Dim oQuery As QueryTable = Sheet(2).QueryTables.Add("TEXT;" & sFile, Sheet(2).Range("A3"))
                                                       oQuery.Name = "Quotes"
                                                       oQuery.Refresh(False)
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4809", Sub()
                                                     Sheet(2).Activate()
                                                     Sheet(2).QueryTables.Add("TEXT;" & sFile, Sheet(2).Range("A3"))
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4810_RefreshesTheImportedRates()
        ' This action adds no query, so the second sheet must already hold one. A synchronous
        ' refresh earns 100, and doing nothing grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4810", Sub() Sheet(2).QueryTables(1).Refresh(False))))
        Assert.Equal(0, Score(RunUnit("AU4x4810")))
        ' Refreshed, then the first sheet left active.
        Assert.Equal(100, Score(RunUnit("AU4x4810", Sub()
                                                       Sheet(2).QueryTables(1).Refresh(False)
                                                       Sheet(1).Activate()
                                                   End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4808_ConvertsTheWorkbookToTheNewFormat()
        ' Saving as Exercise4808.xlsx in the exercise folder in the default workbook format grades
        ' 100; with no save, the unit grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4808", Sub() Book.SaveAs(Path.Combine(ExerciseFolder, "Exercise4808.xlsx"), XlFileFormat.xlWorkbookDefault))))
        Assert.Equal(0, Score(RunUnit("AU4x4808")))
    End Sub

    <Fact>
    Public Sub AU4x4819_RecordsAMacro()
        Assert.Equal(100, Score(RunUnit("AU4x4819", Sub()
                                                       ' Recording is started by the ribbon command, A1 is
                                                       ' changed, and recording is stopped through the
                                                       ' first control of the "Stop Recording" bar.
                                                       ' Starting without stopping grades 0.
                                                       App.CommandBars.ExecuteMso("MacroRecord")
                                                       Sheet().Range("A1").Value = "Recorded"
                                                       App.CommandBars("Stop Recording").Controls(1).Execute()
                                                   End Sub)))
        ' Still recording, then no macro at all.
        Assert.Equal(0, Score(RunUnit("AU4x4819", Sub() App.CommandBars.ExecuteMso("MacroRecord"))))
        Assert.Equal(0, Score(RunUnit("AU4x4819")))
    End Sub

    <Fact>
    Public Sub AU4x4807_PublishesTheFirstSheetAsAWebPage()
        Dim sPage As String = Path.Combine(ExerciseFolder, "Exercise4807.mht")
        ' Publishes only "Sheet1", as static HTML, to Exercise4807.mht. The failing runs write the
        ' whole workbook to that path, publish "Sheet2" there, or write nothing.
        Assert.Equal(100, Score(RunUnit("AU4x4807", Sub() Book.PublishObjects.Add(XlSourceType.xlSourceSheet, sPage, "Sheet1", HtmlType:=XlHtmlType.xlHtmlStatic).Publish(True))))
        ' The whole workbook, then another sheet, then no page.
        Assert.Equal(0, Score(RunUnit("AU4x4807", Sub() Book.SaveCopyAs(sPage))))
        Assert.Equal(0, Score(RunUnit("AU4x4807", Sub() Book.PublishObjects.Add(XlSourceType.xlSourceSheet, sPage, "Sheet2").Publish(True))))
        Assert.Equal(0, Score(RunUnit("AU4x4807")))
    End Sub

    <Fact>
    Public Sub AU4x4816_MergesTheSecondUsersCopy()
        ' Merging the second user's copy Exercise4816_2.xlsx grades 100; typing a value into B4 by
        ' hand grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4816", Sub() Book.MergeWorkbook(Path.Combine(ExerciseFolder, "Exercise4816_2.xlsx")))))
        Assert.Equal(0, Score(RunUnit("AU4x4816", Sub() Sheet().Range("B4").Value = 1250)))
    End Sub

    <Fact>
    Public Sub AU4x4818_RemovesTheSignature()
        ' Deleting the first signature grades 100; leaving the workbook untouched grades 0.
        Assert.Equal(100, Score(RunUnit("AU4x4818", Sub() Book.Signatures(1).Delete())))
        Assert.Equal(0, Score(RunUnit("AU4x4818")))
    End Sub

End Class
