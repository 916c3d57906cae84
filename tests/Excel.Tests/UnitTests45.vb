' One test per unit of chapters 45 and 48 (values, comments, protection, sharing): the learner's work done
' through the stand-in, then the unit's grade.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test compares a run that must score 100 with a run that misses one detail and must score 0.
''' Several units here change the workbook itself rather than one cell.
''' </summary>
Public Class UnitTests45

    <Fact>
    Public Sub AU4x4501_KeepsTheLeadingZero()
        ' A leading apostrophe makes Excel store the entry as text, so the zero is kept. Without
        ' it the entry becomes the number 123456 and must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4501", Sub() Sheet().Range("C1").Value = "'0123456")))
        Assert.Equal(0, Score(RunUnit("AU4x4501", Sub() Sheet().Range("C1").Value = "0123456")))
    End Sub

    <Fact>
    Public Sub AU4x4503_AveragesTheQuarters()
        ' The average must cover C2 to F2 only; adding G2 and an extra zero must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4503", Sub() Sheet().Range("B2").Formula = "=AVERAGE(C2:F2)")))
        Assert.Equal(0, Score(RunUnit("AU4x4503", Sub() Sheet().Range("B2").Formula = "=AVERAGE(C2:G2,0)")))
    End Sub

    <Fact>
    Public Sub AU4x4507_NotesTheCell()
        ' AddComment attaches a note holding the text Checked to H4.
        Assert.Equal(100, Score(RunUnit("AU4x4507", Sub() Sheet().Range("H4").AddComment("Checked"))))
        Assert.Equal(0, Score(RunUnit("AU4x4507")))
    End Sub

    <Fact>
    Public Sub AU4x4812_ProtectsTheWorkbookWithAPassword()
        ' Setting the book's Password property is what is graded; leaving it unset must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4812", Sub() Book.Password = "secret")))
        Assert.Equal(0, Score(RunUnit("AU4x4812")))
    End Sub

    <Fact>
    Public Sub AU4x4814_SharesTheWorkbook()
        ' SaveAs to the book's own FullName with xlShared turns sharing on. The same save without
        ' that access mode must score 0, so saving alone is not enough.
        Assert.Equal(100, Score(RunUnit("AU4x4814", Sub() Book.SaveAs(Book.FullName, AccessMode:=XlSaveAsAccessMode.xlShared))))
        Assert.Equal(0, Score(RunUnit("AU4x4814", Sub() Book.SaveAs(Book.FullName))))
    End Sub

    <Fact>
    Public Sub AU4x4817_MarksTheWorkbookFinal()
        ' Setting Final to True marks the workbook as final.
        Assert.Equal(100, Score(RunUnit("AU4x4817", Sub() Book.Final = True)))
        Assert.Equal(0, Score(RunUnit("AU4x4817")))
    End Sub

    <Fact>
    Public Sub AU4x4505_RemovesTheSubtotalsKeepingTheOutline()
        Assert.Equal(100, Score(RunUnit("AU4x4505", Sub()
                                                       For r As Integer = 4 To 21
                                                           ' Rows 9, 15 and 21 get outline level 1, and the
                                                           ' rows between them get level 2. That makes three
                                                           ' groups, rows 4 to 8, 10 to 14 and 16 to 20, each
                                                           ' folding above its level-1 row.
                                                           Sheet().Rows(r).OutlineLevel = If(r = 9 OrElse r = 15 OrElse r = 21, 1, 2)
                                                       Next
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4505")))
    End Sub

    <Fact>
    Public Sub AU4x4506_SavesTheReviewView()
        Assert.Equal(100, Score(RunUnit("AU4x4506", Sub()
                                                       ' Zoom and centring are set before CustomViews.Add,
                                                       ' so the saved view holds both. Leaving the centring
                                                       ' out must score 0.
                                                       App.ActiveWindow.Zoom = 110
                                                       Sheet().PageSetup.CenterHorizontally = True
                                                       Book.CustomViews.Add("Review")
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4506", Sub()
                                                     App.ActiveWindow.Zoom = 110
                                                     Book.CustomViews.Add("Review")
                                                 End Sub)))
    End Sub

    <Fact>
    Public Sub AU4x4502_CreatesTheRegionList()
        ' The list must be North, South, East in that order; West in place of South must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4502", Sub() App.AddCustomList(New Object() {"North", "South", "East"}))))
        Assert.Equal(0, Score(RunUnit("AU4x4502", Sub() App.AddCustomList(New Object() {"North", "West", "East"}))))
    End Sub

    <Fact>
    Public Sub AU4x4811_AddsAYesNoDocumentProperty()
        ' Add takes the name, whether the property is linked to content, a type and a value. Type
        ' 2 with the Boolean True passes, and type 4 with the text "yes" must score 0.
        Assert.Equal(100, Score(RunUnit("AU4x4811", Sub() Book.CustomDocumentProperties.Add("Checked", False, 2, True))))
        Assert.Equal(0, Score(RunUnit("AU4x4811", Sub() Book.CustomDocumentProperties.Add("Checked", False, 4, "yes"))))
    End Sub

    <Fact>
    Public Sub AU4x4815_FillsTheSharedWorkbook()
        Assert.Equal(100, Score(RunUnit("AU4x4815", Sub()
                                                       ' All four cells D5, D6, D10 and D11 of the second
                                                       ' sheet must be filled; D5 alone must score 0.
                                                       Sheet(2).Range("D5").Value = "Ann"
                                                       Sheet(2).Range("D6").Value = "Bob"
                                                       Sheet(2).Range("D10").Value = "Cid"
                                                       Sheet(2).Range("D11").Value = "Dan"
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4815", Sub() Sheet(2).Range("D5").Value = "Ann")))
    End Sub

    <Fact>
    Public Sub AU4x4510_WatchesTheTotal()
        Assert.Equal(100, Score(RunUnit("AU4x4510", Sub()
                                                       ' The Watch Window must be made visible as well as
                                                       ' the watch on J9 added. The watch alone must score
                                                       ' 0.
                                                       App.CommandBars("Watch Window").Visible = True
                                                       App.Watches.Add(Sheet().Range("J9"))
                                                   End Sub)))
        Assert.Equal(0, Score(RunUnit("AU4x4510", Sub() App.Watches.Add(Sheet().Range("J9")))))
    End Sub

End Class
