Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x41xx: the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests41

    ''' <summary>The folder Word opens and saves in: the exercise's working folder.</summary>
    Private Shared Function InWorkingFolder(ByVal w As MsWord.Application, ByVal file As String) As String
        ' Joins Word's current folder path with the file name. For "AU3x4103_1.docx", the result
        ' is that file inside the folder Word would open from.
        Return Path.Combine(w.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdCurrentFolderPath), file)
    End Function

    <Fact>
    Public Sub AU3x4102_RulersShown()
        ' Each test gives one learner step. AssertScore then requires all six phases to be Ok and
        ' Test's score to match.
        AssertScore(Run("AU3x4102", Sub(w) w.ActiveWindow.ActivePane.DisplayRulers = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4103_WorkingFileOpened()
        ' Opening the unit's first working file from the working folder is the whole exercise.
        AssertScore(Run("AU3x4103", Sub(w) w.Documents.Open(InWorkingFolder(w, "AU3x4103_1.docx"))), 100)
    End Sub

    <Fact>
    Public Sub AU3x4105_FormattingMarksShown()
        AssertScore(Run("AU3x4105", Sub(w) w.ActiveWindow.View.ShowAll = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4106_LastParagraphTyped()
        AssertScore(Run("AU3x4106", Sub(w)
                                        ' EndKey with wdStory moves the selection to the end of
                                        ' the document, so the typed text goes after everything
                                        ' already there.
                                        w.Selection.EndKey(MsWord.WdUnits.wdStory)
                                        w.Selection.TypeText("The end.")
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4109_BookmarkAdded()
        AssertScore(Run("AU3x4109", Sub(w) w.ActiveDocument.Bookmarks.Add("s01", w.ActiveDocument.Paragraphs(1).Range)), 100)
    End Sub

    <Fact>
    Public Sub AU3x4110_DocumentSaved()
        AssertScore(Run("AU3x4110", Sub(w)
                                        w.Selection.EndKey(MsWord.WdUnits.wdStory)
                                        w.Selection.TypeText(" More text.")
                                        ' Save writes the change to the exercise document's own
                                        ' file, which Test grades.
                                        w.ActiveDocument.Save()
                                    End Sub), 100)
    End Sub

    <Fact>
    Public Sub AU3x4112_OpulentThemeApplied()
        ' The theme file is found the same way as in the shared rules: one folder up from Word's
        ' program path, then into Document Themes.
        AssertScore(Run("AU3x4112", Sub(w) w.ActiveDocument.ApplyDocumentTheme(w.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdProgramPath) & "\..\Document Themes\Opulent.thmx")), 100)
    End Sub

    <Fact>
    Public Sub AU3x4117_LandscapeWithTopMargin()
        AssertScore(Run("AU3x4117", Sub(w)
                                        w.ActiveDocument.PageSetup.Orientation = MsWord.WdOrientation.wdOrientLandscape
                                        ' 2 cm is converted to points, about 56.7 pt, because
                                        ' Word's margins are in points.
                                        w.ActiveDocument.Sections(1).PageSetup.TopMargin = w.CentimetersToPoints(2)
                                    End Sub), 100)
        ' Landscape alone scores 0, so the top margin is part of what Test grades.
        AssertScore(Run("AU3x4117", Sub(w) w.ActiveDocument.PageSetup.Orientation = MsWord.WdOrientation.wdOrientLandscape), 0)
    End Sub

    <Fact>
    Public Sub AU3x4118_ZoomBestFit()
        AssertScore(Run("AU3x4118", Sub(w) w.ActiveWindow.ActivePane.View.Zoom.PageFit = MsWord.WdPageFit.wdPageFitBestFit), 100)
    End Sub

    <Fact>
    Public Sub AU3x4119_PrintPreview()
        ' Setting PrintPreview switches Word into print preview, which is the state Test expects.
        AssertScore(Run("AU3x4119", Sub(w) w.PrintPreview = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4120_NewBlankDocument()
        ' A new blank document becomes the active document, which is the whole exercise.
        AssertScore(Run("AU3x4120", Sub(w) w.Documents.Add()), 100)
    End Sub

End Class
