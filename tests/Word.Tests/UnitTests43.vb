Imports Jalralor.Editions.Mediaplus.Client.Host
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>Units 3x43xx and 3x44xx: the learner's work done through Word, graded by the unit's Test.</summary>
<Collection("Word")>
Public Class UnitTests43

    ''' <summary>
    ''' The user's custom dictionary list. Its values name dictionary files, such as "1" =
    ''' "CUSTOM.DIC". The tests below write their own values and remove the whole key when done.
    ''' </summary>
    Private Const sKey As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries"

    ''' <summary>The user's custom dictionaries as name=value, by name.</summary>
    Private Shared Function DictionaryValues() As String()
        ' Sorting by value name makes the result independent of the order the registry returns the
        ' names. For example, "1" and "Mine" give {"1=CUSTOM.DIC", "Mine=MINE.DIC"}.
        Using oKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey)
            Return oKey.GetValueNames().OrderBy(Function(n) n).Select(Function(n) n & "=" & oKey.GetValue(n).ToString()).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub AU3x4310_WordsAddedToANewDictionary()
        AssertScore(Run("AU3x4310", Sub(w)
                                        ' The new dictionary file is created in the temp folder,
                                        ' outside the working folder.
                                        Dim sFile As String = Path.Combine(Path.GetTempPath(), "MyWords.dic")
                                        ' A file left from an earlier run is removed, so the
                                        ' dictionary starts with no words.
                                        If File.Exists(sFile) Then File.Delete(sFile)
                                        ' Registers the file as one of Word's custom dictionaries.
                                        ' The words below are then appended to that same file.
                                        w.CustomDictionaries.Add(sFile)
                                        ' Word writes each word added from the spelling check on a line of the file.
                                        File.AppendAllLines(sFile, {"alpha", "beta"})
                                    End Sub), 100)
    End Sub

    ''' <summary>A dictionary value that InitComplete cannot renumber fails the phase, and the user's
    ''' dictionaries are written back as they were.</summary>
    <Fact>
    Public Sub AU3x4309_KeepsTheUsersDictionariesWhenOneCannotBeRenumbered()
        ' The one-time Office setup must be done before the dictionary key is written, so the unit
        ' starts from exactly these two values.
        Prepare()
        Using oKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
            ' "1" is a numbered value. "Mine" is not a number, and per this test's summary
            ' InitComplete cannot renumber it, so the phase fails.
            oKey.SetValue("1", "CUSTOM.DIC")
            oKey.SetValue("Mine", "MINE.DIC")
        End Using
        Try
            ' The failure surfaces from Run as a WindowsApplicationException, not as a ReadyState
            ' in the returned states.
            Assert.Throws(Of Jalralor.Editions.Common.Exceptions.WindowsApplicationException)(Sub() Run("AU3x4309"))
            ' Even after the failed phase, the key must hold exactly the two values written above,
            ' with the same names and files.
            Assert.Equal({"1=CUSTOM.DIC", "Mine=MINE.DIC"}, DictionaryValues())
        Finally
            ' Runs whatever the asserts do, removing the key and all its values so later tests do
            ' not see them.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(sKey)
        End Try
    End Sub

    ''' <summary>With Word closed before TestComplete, TestComplete writes the user's dictionaries back as they were.</summary>
    <Theory>
    <InlineData("AU3x4309"), InlineData("AU3x4310")>
    Public Sub AU3x4309_AU3x4310_WriteTheUsersDictionariesBackWhenWordWasClosed(ByVal unit As String)
        Prepare()
        Using oKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
            ' MyWords.dic is the dictionary AU3x4310 creates. Listing it under "1" tests that
            ' TestComplete puts back exactly what was there, even with Word gone.
            oKey.SetValue("1", "MyWords.dic")
            oKey.SetValue("2", "CUSTOM.DIC")
        End Using
        Try
            ' With Word quit after InitComplete, TestComplete reports None, yet it must still
            ' write the dictionaries back.
            Assert.Equal(ReadyState.EnuReadyState.None, TestCompleteAfterWordQuits(unit).ReadyState)
            ' Both names and files must match, in the same order as before the run.
            Assert.Equal({"1=MyWords.dic", "2=CUSTOM.DIC"}, DictionaryValues())
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(sKey)
        End Try
    End Sub

    <Fact>
    Public Sub AU3x4313_ResearchPaneShown()
        ' Showing the Research task pane is the whole exercise.
        AssertScore(Run("AU3x4313", Sub(w) w.TaskPanes(MsWord.WdTaskPanes.wdTaskPaneResearch).Visible = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4314_TitleSet()
        ' Sets the document's built-in Title property to the text the unit expects.
        AssertScore(Run("AU3x4314", Sub(w) w.ActiveDocument.BuiltInDocumentProperties(MsWord.WdBuiltInProperty.wdPropertyTitle).value = "My report"), 100)
    End Sub

    <Fact>
    Public Sub AU3x4403_StylePreviewsShown()
        ' Turning on style previews is an application setting, not a change to the document.
        AssertScore(Run("AU3x4403", Sub(w) w.ShowStylePreviews = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4408_StyleInspectorShown()
        ' Showing the Style Inspector task pane is the whole exercise.
        AssertScore(Run("AU3x4408", Sub(w) w.TaskPanes(MsWord.WdTaskPanes.wdTaskPaneStyleInspector).Visible = True), 100)
    End Sub

    <Fact>
    Public Sub AU3x4410_NewDocumentFromTheTemplate()
        ' The learner picks the template in Word's own templates folder (Word gives its folders with backslashes).
        Dim sTemplates As String = Path.Combine(Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft")), "Templates", "JalralorWord")
        ' The new document is created from the unit's template in that folder, so it is attached
        ' to that template.
        AssertScore(Run("AU3x4410", Sub(w) w.Documents.Add(Template:=sTemplates & "\AU3x4410_1.dotx")), 100)
    End Sub

    <Fact>
    Public Sub AU3x4401_OpulentColoursSavedAsTheme()
        AssertScore(Run("AU3x4401", Sub(w)
                                        Dim oDocument = w.ActiveDocument
                                        ' Design, Colors, Opulent: the colours of Word's Opulent theme on the document's Verve theme.
                                        Dim oOpulent = w.Documents.Add(Visible:=False)
                                        ' The hidden helper document takes the Opulent theme only
                                        ' as a source of colours. The exercise document keeps its
                                        ' own theme and fonts.
                                        oOpulent.ApplyDocumentTheme(w.Options.DefaultFilePath(MsWord.WdDefaultFilePath.wdProgramPath) & "\..\Document Themes\Opulent.thmx")
                                        ' Theme colour indexes run from 1 to 12. Each colour's RGB
                                        ' value is copied across under the same index.
                                        For i As Integer = 1 To 12
                                            oDocument.DocumentTheme.ThemeColorScheme.Colors(CType(i, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB = oOpulent.DocumentTheme.ThemeColorScheme.Colors(CType(i, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB
                                        Next
                                        ' The helper is closed without saving, and the exercise
                                        ' document is activated again so it is the active document
                                        ' for the phases that follow.
                                        oOpulent.Close(False)
                                        oDocument.Activate()
                                        ' Design, Themes, Save Current Theme: the dialog writes the theme file, in the form Word's themes have.
                                        Dim sFile As String = Path.Combine(Path.GetFullPath(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft")), "Templates", "Document Themes", "MyTheme.thmx")
                                        ' The XML holds 12 colour elements, followed by 3 major
                                        ' and 3 minor font elements, each taken from the exercise
                                        ' document's current theme.
                                        Dim oTheme As New XElement("theme")
                                        For i As Integer = 1 To 12
                                            oTheme.Add(New XElement("color", New XAttribute("index", i), New XAttribute("rgb", oDocument.DocumentTheme.ThemeColorScheme.Colors(CType(i, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB)))
                                        Next
                                        For i As Integer = 1 To 3
                                            oTheme.Add(New XElement("font", New XAttribute("scheme", "major"), New XAttribute("index", i), New XAttribute("name", oDocument.DocumentTheme.ThemeFontScheme.MajorFont(CType(i, Microsoft.Office.Core.MsoFontLanguageIndex)).Name)))
                                            oTheme.Add(New XElement("font", New XAttribute("scheme", "minor"), New XAttribute("index", i), New XAttribute("name", oDocument.DocumentTheme.ThemeFontScheme.MinorFont(CType(i, Microsoft.Office.Core.MsoFontLanguageIndex)).Name)))
                                        Next
                                        ' Creates the Document Themes folder if it does not exist
                                        ' yet; does nothing if it does.
                                        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
                                        oTheme.Save(sFile)
                                    End Sub), 100)
    End Sub

End Class
