' Stand-in for Microsoft.Office.Interop.Word (Word 2007): the documents. A document's whole state lives in
' memory (text, paragraphs, tables, fields, bookmarks, sections, shapes, properties, protection...); Save
' writes it to its file as plain XML and Open reads such a file back.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports Microsoft.Office.Core

Public Class Documents
    Implements IEnumerable
    Private ReadOnly pioApplication As _Application

    Friend Sub New(ByVal application As _Application)
        pioApplication = application
    End Sub

    Public ReadOnly Property Application As _Application
        Get
            Return pioApplication
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return pioApplication.DocumentList.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As Document
        Get
            If TypeOf Index Is String Then
                Dim sName As String = CStr(Index)
                ' A name or full name that matches no open document throws
                ' InvalidOperationException from First, whereas Word raises a COM error.
                Return pioApplication.DocumentList.First(Function(d) String.Equals(d.Name, sName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(d.FullName, sName, StringComparison.OrdinalIgnoreCase))
            End If
            Return pioApplication.DocumentList(CInt(Index) - 1)
        End Get
    End Property

    ''' <summary>A new document, blank or made from a template file (its content and building blocks).</summary>
    Public Function Add(Optional ByRef Template As Object = Nothing, Optional ByRef NewTemplate As Object = Nothing, Optional ByRef DocumentType As Object = Nothing, Optional ByRef Visible As Object = Nothing) As Document
        Dim oDocument As Document
        If Template IsNot Nothing AndAlso CStr(Template) <> "" Then
            oDocument = Document.Load(pioApplication, CStr(Template))
            oDocument.Data.TemplateName = CStr(Template)
            oDocument.Data.BuildingBlocks.Clear()
        Else
            oDocument = New Document(pioApplication, New DocData)
        End If
        oDocument.Data.Type = If(NewTemplate IsNot Nothing AndAlso CBool(NewTemplate), WdDocumentType.wdTypeTemplate, WdDocumentType.wdTypeDocument)
        pioApplication.NewCount += 1
        oDocument.NewName = "Document" & pioApplication.NewCount
        oDocument.Saved = True
        pioApplication.DocumentList.Add(oDocument)
        oDocument.Activate()
        Return oDocument
    End Function

    ''' <summary>Opens the file (it must exist); a document already open from it is only activated.</summary>
    Public Function Open(ByRef FileName As Object, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing, Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing, Optional ByRef Format As Object = Nothing, Optional ByRef Encoding As Object = Nothing, Optional ByRef Visible As Object = Nothing, Optional ByRef OpenAndRepair As Object = Nothing, Optional ByRef DocumentDirection As Object = Nothing, Optional ByRef NoEncodingDialog As Object = Nothing, Optional ByRef XMLTransform As Object = Nothing) As Document
        ' ReadOnly, the passwords, Format and the other options are ignored, so a document saved
        ' with a Password opens without that password being asked for or checked.
        Dim sFile As String = IO.Path.GetFullPath(CStr(FileName))
        Dim oDocument As Document = pioApplication.DocumentList.FirstOrDefault(Function(d) String.Equals(d.FullName, sFile, StringComparison.OrdinalIgnoreCase))
        If oDocument Is Nothing Then
            oDocument = Document.Load(pioApplication, sFile)
            oDocument.FilePath = sFile
            oDocument.Saved = True
            pioApplication.DocumentList.Add(oDocument)
        End If
        oDocument.Activate()
        Return oDocument
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return pioApplication.DocumentList.ToArray().GetEnumerator()
    End Function
End Class

Public Class _Document

    Friend ReadOnly App As _Application
    Friend Data As DocData
    Friend FilePath As String = ""
    Friend NewName As String = ""
    Private pioSaved As Boolean = True

    Friend Sub New(ByVal application As _Application, ByVal state As DocData)
        App = application
        Data = state
        ActiveWindow = New Window(CType(Me, Document))
        DocumentTheme = New OfficeTheme
        If state.ThemeColors.Count = 0 Then SetTheme(DocumentTheme, "Office")
        For Each oColor In state.ThemeColors
            DocumentTheme.ThemeColorScheme.Colors(CType(oColor.Key, MsoThemeColorSchemeIndex)).RGB = oColor.Value
        Next
        For Each oFont In state.ThemeFonts
            Dim oFonts As ThemeFonts = If(oFont.Key.StartsWith("major"), DocumentTheme.ThemeFontScheme.MajorFont, DocumentTheme.ThemeFontScheme.MinorFont)
            oFonts(CType(CInt(oFont.Key.Substring(5)), MsoFontLanguageIndex)).Name = oFont.Value
        Next
        Signatures = New SignatureSet
        For Each sText In state.SignatureTexts
            Dim oSignature As New Signature
            oSignature.Details.SignatureText = sText
            Signatures.Add(oSignature)
        Next
    End Sub

    Friend Shared Function Load(ByVal application As _Application, ByVal file As String) As Document
        If Not IO.File.Exists(file) Then Throw New COMException("The file could not be found: " & file)
        Dim oRoot As XElement
        Using oStream As IO.Stream = IO.File.OpenRead(file)
            oRoot = XElement.Load(oStream)
        End Using
        If oRoot.Name.LocalName = "exercise" Then Return Exercise.Build(application, oRoot)
        Using oReader As Xml.XmlReader = oRoot.CreateReader()
            Return New Document(application, CType(Serializer.ReadObject(oReader), DocData))
        End Using
    End Function

    Private Shared ReadOnly Property Serializer As DataContractSerializer
        Get
            Return New DataContractSerializer(GetType(DocData), "document", "", Nothing, Integer.MaxValue, False, True, Nothing)
        End Get
    End Property

    ''' <summary>Writes the document's state to the file (plain XML).</summary>
    Friend Sub Write(ByVal file As String)
        Data.ThemeColors.Clear()
        Data.ThemeFonts.Clear()
        For Each eIndex As MsoThemeColorSchemeIndex In [Enum].GetValues(GetType(MsoThemeColorSchemeIndex))
            Data.ThemeColors(eIndex) = DocumentTheme.ThemeColorScheme.Colors(eIndex).RGB
        Next
        For Each eIndex As MsoFontLanguageIndex In [Enum].GetValues(GetType(MsoFontLanguageIndex))
            Data.ThemeFonts("major" & CInt(eIndex)) = If(DocumentTheme.ThemeFontScheme.MajorFont(eIndex).Name, "")
            Data.ThemeFonts("minor" & CInt(eIndex)) = If(DocumentTheme.ThemeFontScheme.MinorFont(eIndex).Name, "")
        Next
        Data.SignatureTexts = Signatures.Select(Function(o) o.Details.SignatureText).ToList()
        Using oStream As IO.Stream = IO.File.Create(file)
            Serializer.WriteObject(oStream, Data)
        End Using
    End Sub

    ''' <summary>Marks the document as changed since its last save.</summary>
    Friend Sub Touch()
        pioSaved = False
    End Sub

    Public ReadOnly Property Application As _Application
        Get
            Return App
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window

    Public ReadOnly Property Name As String
        Get
            Return If(FilePath = "", NewName, IO.Path.GetFileName(FilePath))
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return If(FilePath = "", NewName, FilePath)
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return If(FilePath = "", "", IO.Path.GetDirectoryName(FilePath))
        End Get
    End Property

    Public Property Saved As Boolean
        Get
            Return pioSaved
        End Get
        Set(ByVal value As Boolean)
            pioSaved = value
        End Set
    End Property

    Public Sub Activate()
        App.ActiveDoc = CType(Me, Document)
        ' Activating moves the selection to the start of the document, whereas Word keeps where
        ' each window's selection was.
        App.Selection.SetRange(0, 0)
    End Sub

    Public Sub Save()
        ' An unsaved new document is written straight to the documents folder as its NewName plus
        ' .docx, with no Save As dialog as Word would show. The file holds the stub's XML, not a
        ' Word package.
        If FilePath = "" Then FilePath = IO.Path.Combine(App.Options.DefaultFilePath(WdDefaultFilePath.wdDocumentsPath), NewName & ".docx")
        Write(FilePath)
        pioSaved = True
    End Sub

    Public Sub SaveAs(Optional ByRef FileName As Object = Nothing, Optional ByRef FileFormat As Object = Nothing, Optional ByRef LockComments As Object = Nothing, Optional ByRef Password As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef WritePassword As Object = Nothing)
        If Password IsNot Nothing Then Me.Password = CStr(Password)
        ' FileFormat, LockComments, WritePassword and AddToRecentFiles are ignored, so every
        ' format is written as the same XML.
        FilePath = IO.Path.GetFullPath(CStr(FileName))
        Save()
    End Sub

    Public Sub Close(Optional ByRef SaveChanges As Object = Nothing, Optional ByRef OriginalFormat As Object = Nothing, Optional ByRef RouteDocument As Object = Nothing)
        ' Omitting SaveChanges, or passing wdPromptToSaveChanges, closes the document without
        ' saving and without the prompt Word would show.
        If SaveChanges IsNot Nothing AndAlso TypeOf SaveChanges IsNot Boolean AndAlso CInt(SaveChanges) = WdSaveOptions.wdSaveChanges Then Save()
        If SaveChanges IsNot Nothing AndAlso TypeOf SaveChanges Is Boolean AndAlso CBool(SaveChanges) Then Save()
        App.DocumentList.Remove(CType(Me, Document))
        If App.ActiveDoc Is Me Then App.ActiveDoc = App.DocumentList.LastOrDefault()
    End Sub

    ''' <summary>The main text story.</summary>
    Public ReadOnly Property Content As Range
        Get
            Return New Range(Me, Data.Body, 0, Data.Body.Text.Length)
        End Get
    End Property

    Public Function Range(Optional ByRef Start As Object = Nothing, Optional ByRef [End] As Object = Nothing) As Range
        Dim iStart As Integer = If(Start Is Nothing, 0, CInt(Start))
        Dim iEnd As Integer = If([End] Is Nothing, Data.Body.Text.Length, CInt([End]))
        Return New Range(Me, Data.Body, iStart, iEnd)
    End Function

    Public ReadOnly Property Paragraphs As Paragraphs
        Get
            Return Content.Paragraphs
        End Get
    End Property

    Public ReadOnly Property Words As Words
        Get
            Return Content.Words
        End Get
    End Property

    Public ReadOnly Property Characters As Characters
        Get
            Return Content.Characters
        End Get
    End Property

    Public ReadOnly Property Bookmarks As New Bookmarks(Me)
    Public ReadOnly Property Tables As New Tables(Me)
    Public ReadOnly Property Fields As New Fields(Me, Nothing)
    Public ReadOnly Property Comments As New Comments(Me)
    Public ReadOnly Property Revisions As New Revisions(Me)
    Public ReadOnly Property Sections As New Sections(Me)
    Public ReadOnly Property Shapes As New Shapes(Me)
    Public ReadOnly Property InlineShapes As New InlineShapes(Me)
    Public ReadOnly Property ContentControls As New ContentControls(Me)
    Public ReadOnly Property FormFields As New FormFields(Me)
    Public ReadOnly Property Footnotes As New Footnotes(Me)
    Public ReadOnly Property Indexes As New Indexes(Me)
    Public ReadOnly Property TablesOfContents As New TablesOfContents(Me)
    Public ReadOnly Property MailMerge As New MailMerge(Me)
    Public ReadOnly Property Bibliography As New Bibliography(Me)

    Public ReadOnly Property Envelope As Envelope
        Get
            Return Data.Envelope
        End Get
    End Property

    Public ReadOnly Property PageSetup As PageSetup
        Get
            Return Sections(1).PageSetup
        End Get
    End Property

    Public ReadOnly Property Signatures As SignatureSet

    ''' <summary>The document's built-in properties (title, author, word count...), read by name or number.</summary>
    Public ReadOnly Property BuiltInDocumentProperties As Object
        Get
            Return New DocumentProperties(Me)
        End Get
    End Property

    Public ReadOnly Property DocumentTheme As OfficeTheme

    ''' <summary>Applies a theme file: its colours and fonts (the stand-in's themes are plain XML).</summary>
    Public Sub ApplyDocumentTheme(ByVal FileName As String)
        If Not IO.File.Exists(FileName) Then Throw New COMException("The file could not be found: " & FileName)
        Dim oTheme As XElement
        Using oStream As IO.Stream = IO.File.OpenRead(FileName)
            oTheme = XElement.Load(oStream)
        End Using
        For Each oColor In oTheme.Elements("color")
            DocumentTheme.ThemeColorScheme.Colors(CType(CInt(oColor.@index), MsoThemeColorSchemeIndex)).RGB = CInt(oColor.@rgb)
        Next
        For Each oFont In oTheme.Elements("font")
            Dim oFonts As ThemeFonts = If(oFont.@scheme = "major", DocumentTheme.ThemeFontScheme.MajorFont, DocumentTheme.ThemeFontScheme.MinorFont)
            oFonts(CType(CInt(oFont.@index), MsoFontLanguageIndex)).Name = oFont.@name
        Next
        Touch()
    End Sub

    ''' <summary>Merges the tracked changes of another copy of the document: each insertion, deletion and format
    ''' change is made here at the same place of the same paragraph, and tracked under its own author.</summary>
    Public Sub Merge(ByVal FileName As String, Optional ByRef MergeTarget As Object = Nothing, Optional ByRef DetectFormatChanges As Object = Nothing, Optional ByRef UseFormattingFrom As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing)
        ' MergeTarget, DetectFormatChanges and UseFormattingFrom are ignored, unlike in Word. Only
        ' the copy's tracked revisions are merged, each placed by paragraph number and offset, so
        ' both copies must share their paragraphs up to that point.
        Dim oCopy As DocData = Load(App, IO.Path.GetFullPath(FileName)).Data
        Dim oOther As Story = oCopy.Body
        Dim bTrack As Boolean = Data.TrackRevisions
        Data.TrackRevisions = False
        For Each oRevision As Revision In oCopy.RevisionList.OrderBy(Function(r) r.Start).ToList()
            Dim iParagraph As Integer = oOther.ParagraphIndex(oRevision.Start)
            Dim iAt As Integer = Data.Body.ParagraphStart(iParagraph) + oRevision.Start - oOther.ParagraphStart(iParagraph)
            Dim oHere As New Range(Me, Data.Body, iAt, iAt)
            Select Case oRevision.Type
                Case WdRevisionType.wdRevisionInsert
                    oHere.Replace(oOther.Text.Substring(oRevision.Start, oRevision.End - oRevision.Start))
                Case WdRevisionType.wdRevisionDelete
                    oHere.End = iAt + oRevision.DeletedText.Length
                    oHere.Replace("")
                Case Else
                    oHere.End = iAt + oRevision.End - oRevision.Start
                    For i As Integer = iParagraph To oOther.ParagraphIndex(Math.Max(oRevision.Start, oRevision.End - 1))
                        Dim oFrom As ParagraphFormat = oOther.Paras(i)
                        Data.Body.Paras(i).CopyFrom(oFrom)
                        Data.Body.Paras(i).FontItalic = oFrom.FontItalic : Data.Body.Paras(i).FontColor = oFrom.FontColor : Data.Body.Paras(i).FontBold = oFrom.FontBold
                    Next
            End Select
            Data.RevisionList.Add(New Revision With {.Start = iAt, .End = oHere.End, .Author = oRevision.Author, .Type = oRevision.Type, .DeletedText = oRevision.DeletedText})
        Next
        Data.TrackRevisions = bTrack
        Touch()
    End Sub

    ''' <summary>The themes the stand-in Word ships: colours (dark 1 to followed hyperlink) and the major and minor fonts.</summary>
    Private Shared ReadOnly BuiltInThemes As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase) From {
        {"Office", {New Integer() {0, 16777215, 8210719, 14806254, 12419407, 5066944, 5880731, 10642560, 13020235, 4626167, 16711680, 8388736}, "Cambria", "Calibri"}},
        {"Opulent", {New Integer() {0, 16777215, 10108849, 15591412, 6831544, 12281516, 3566814, 3782393, 10776015, 4034042, 6741759, 12947668}, "Trebuchet MS", "Trebuchet MS"}},
        {"Verve", {New Integer() {0, 16777215, 6697779, 15132390, 10040013, 16737894, 3381708, 13421619, 6750207, 16751001, 16777062, 6724044}, "Verdana", "Verdana"}}}

    Friend Shared Sub SetTheme(ByVal theme As OfficeTheme, ByVal name As String)
        Dim oTheme As Object() = BuiltInThemes(name)
        Dim iColors As Integer() = CType(oTheme(0), Integer())
        For i As Integer = 0 To 11
            theme.ThemeColorScheme.Colors(CType(i + 1, MsoThemeColorSchemeIndex)).RGB = iColors(i)
        Next
        For i As Integer = 1 To 3
            theme.ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name = If(i = 1, CStr(oTheme(1)), "")
            theme.ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name = If(i = 1, CStr(oTheme(2)), "")
        Next
    End Sub

    ''' <summary>Writes the built-in themes where Word keeps them: "Document Themes" in its install folder.</summary>
    Friend Shared Sub InstallThemes(ByVal installFolder As String)
        Dim sFolder As String = IO.Path.Combine(installFolder, "Document Themes")
        IO.Directory.CreateDirectory(sFolder)
        For Each sName As String In BuiltInThemes.Keys
            Dim oTheme As New OfficeTheme
            SetTheme(oTheme, sName)
            WriteTheme(oTheme, IO.Path.Combine(sFolder, sName & ".thmx"))
        Next
    End Sub

    ''' <summary>Writes a theme file of the document's colours and fonts.</summary>
    Friend Shared Sub WriteTheme(ByVal theme As OfficeTheme, ByVal file As String)
        Dim oTheme As New XElement("theme")
        For Each eIndex As MsoThemeColorSchemeIndex In [Enum].GetValues(GetType(MsoThemeColorSchemeIndex))
            oTheme.Add(New XElement("color", New XAttribute("index", CInt(eIndex)), New XAttribute("rgb", theme.ThemeColorScheme.Colors(eIndex).RGB)))
        Next
        For Each sScheme In {"major", "minor"}
            For Each eIndex As MsoFontLanguageIndex In [Enum].GetValues(GetType(MsoFontLanguageIndex))
                Dim oFonts As ThemeFonts = If(sScheme = "major", theme.ThemeFontScheme.MajorFont, theme.ThemeFontScheme.MinorFont)
                oTheme.Add(New XElement("font", New XAttribute("scheme", sScheme), New XAttribute("index", CInt(eIndex)), New XAttribute("name", If(oFonts(eIndex).Name, ""))))
            Next
        Next
        oTheme.Save(file)
    End Sub

    ''' <summary>The template the document is attached to; set with a template file name. A template file is its own.</summary>
    Public Property AttachedTemplate As Object
        Get
            If Data.Type = WdDocumentType.wdTypeTemplate AndAlso FilePath <> "" Then Return New Template(App, FilePath)
            Return New Template(App, If(Data.TemplateName = "", "Normal.dotm", Data.TemplateName))
        End Get
        Set(ByVal value As Object)
            Data.TemplateName = If(TypeOf value Is Template, CType(value, Template).FullName, IO.Path.GetFullPath(CStr(value)))
            Touch()
        End Set
    End Property

    Public ReadOnly Property Type As WdDocumentType
        Get
            Return Data.Type
        End Get
    End Property

    Public Property ShowSpellingErrors As Boolean
        Get
            Return Data.ShowSpelling
        End Get
        Set(ByVal value As Boolean)
            Data.ShowSpelling = value
        End Set
    End Property

    Public Property ShowGrammaticalErrors As Boolean
        Get
            Return Data.ShowGrammar
        End Get
        Set(ByVal value As Boolean)
            Data.ShowGrammar = value
        End Set
    End Property

    Public Property TrackRevisions As Boolean
        Get
            Return Data.TrackRevisions
        End Get
        Set(ByVal value As Boolean)
            Data.TrackRevisions = value
            Touch()
        End Set
    End Property

    Public Property Final As Boolean
        Get
            Return Data.Final
        End Get
        Set(ByVal value As Boolean)
            Data.Final = value
            Touch()
        End Set
    End Property

    ''' <summary>The password asked for to open the document.</summary>
    Public WriteOnly Property Password As String
        Set(ByVal value As String)
            Data.Password = value
            Touch()
        End Set
    End Property

    Public ReadOnly Property HasPassword As Boolean
        Get
            Return Not String.IsNullOrEmpty(Data.Password)
        End Get
    End Property

    Public ReadOnly Property ProtectionType As WdProtectionType
        Get
            Return Data.Protection
        End Get
    End Property

    Public Sub Protect(ByVal Type As WdProtectionType, Optional ByRef NoReset As Object = Nothing, Optional ByRef Password As Object = Nothing, Optional ByRef UseIRM As Object = Nothing, Optional ByRef EnforceStyleLock As Object = Nothing)
        If Data.Protection <> WdProtectionType.wdNoProtection Then Throw New COMException("The document is already protected.")
        Data.Protection = Type
        Data.ProtectionPassword = If(Password Is Nothing, "", CStr(Password))
        Touch()
    End Sub

    Public Sub Unprotect(Optional ByRef Password As Object = Nothing)
        If Data.Protection = WdProtectionType.wdNoProtection Then Throw New COMException("The document is not protected.")
        If Data.ProtectionPassword <> "" AndAlso Data.ProtectionPassword <> If(Password Is Nothing, "", CStr(Password)) Then Throw New COMException("The password is incorrect.")
        Data.Protection = WdProtectionType.wdNoProtection
        Touch()
    End Sub

    ''' <summary>Selects the ranges every user may edit in a protected document; False when there is none.</summary>
    Public Function SelectAllEditableRanges(Optional ByRef EditorID As Object = Nothing) As Boolean
        If Data.EditableRanges.Count = 0 Then Return False
        ' Only the first editable range is selected, whereas Word selects all of them.
        App.Selection.SetRange(Data.EditableRanges(0).Start, Data.EditableRanges(0).End)
        Return True
    End Function

    ''' <summary>
    ''' The body is empty because the stub keeps no undo history, so nothing is cleared.
    ''' </summary>
    Public Sub UndoClear()
    End Sub

    ''' <summary>Page number (1-based) of a position: pages are ended by page or section breaks (Chr(12)).</summary>
    Friend Function PageOf(ByVal position As Integer) As Integer
        ' Pages end only at Chr(12) and no layout is done, so text of any length without a break
        ' stays on page 1, unlike Word's pagination. Position 10 in "ab" & ChrW(12) & "cd" is cut
        ' to the text's length of 5, which holds one break, giving page 2.
        Dim sText As String = Data.Body.Text
        Return 1 + sText.Substring(0, Math.Min(position, sText.Length)).Count(Function(c) c = ChrW(12))
    End Function

    Friend Function PageStart(ByVal page As Integer) As Integer
        Dim sText As String = Data.Body.Text
        Dim iPosition As Integer = 0
        For i As Integer = 2 To page
            Dim iBreak As Integer = sText.IndexOf(ChrW(12), iPosition)
            If iBreak < 0 Then Exit For
            iPosition = iBreak + 1
        Next
        Return iPosition
    End Function

End Class

Public Class Document
    Inherits _Document

    Friend Sub New(ByVal application As _Application, ByVal state As DocData)
        MyBase.New(application, state)
    End Sub
End Class

''' <summary>Built-in document properties: the title and author are kept, the word count is counted.</summary>
Public Class DocumentProperties
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    ' Lower-case like the names the plug-in asks for by reflection: COM dispatch names ignore case.
    Default Public ReadOnly Property item(ByVal Index As Object) As DocumentProperty
        Get
            Dim eProperty As WdBuiltInProperty
            ' A string name is looked up as wdProperty plus the name, ignoring case. Word's names
            ' with spaces, such as "Last Author" or "Number of Words", throw ArgumentException
            ' from Enum.Parse here, though Word accepts them.
            If TypeOf Index Is String Then eProperty = CType([Enum].Parse(GetType(WdBuiltInProperty), "wdProperty" & CStr(Index), True), WdBuiltInProperty) Else eProperty = CType(Index, WdBuiltInProperty)
            Return New DocumentProperty(pioDocument, eProperty)
        End Get
    End Property
End Class

Public Class DocumentProperty
    Private ReadOnly pioDocument As _Document
    Private ReadOnly pioProperty As WdBuiltInProperty

    Friend Sub New(ByVal document As _Document, ByVal builtIn As WdBuiltInProperty)
        pioDocument = document
        pioProperty = builtIn
    End Sub

    Public Property value As Object
        Get
            If pioProperty = WdBuiltInProperty.wdPropertyWords Then Return pioDocument.Words.Count
            Dim sValue As String = Nothing
            pioDocument.Data.Properties.TryGetValue(pioProperty, sValue)
            Return If(sValue, "")
        End Get
        Set(ByVal value As Object)
            pioDocument.Data.Properties(pioProperty) = CStr(value)
            pioDocument.Touch()
        End Set
    End Property
End Class

''' <summary>The whole saved state of a document.</summary>
<Serializable>
Friend Class DocData
    Public Body As New Story(vbCr)
    Public Marks As New List(Of Bookmark)
    Public TableList As New List(Of Table)
    Public CommentList As New List(Of Comment)
    Public RevisionList As New List(Of Revision)
    Public ShapeList As New List(Of Shape)
    Public InlineShapeList As New List(Of InlineShape)
    Public Sections As New List(Of Section) From {New Section}
    Public OddAndEvenPages As Integer
    Public ContentControlList As New List(Of ContentControl)
    Public FormFieldList As New List(Of FormField)
    Public FootnoteList As New List(Of String)
    Public FootnoteStyle As WdNoteNumberStyle = WdNoteNumberStyle.wdNoteNumberStyleArabic
    Public IndexList As New List(Of Index)
    Public TocList As New List(Of TableOfContents)
    Public Subdocs As New List(Of String)
    Public Properties As New Dictionary(Of WdBuiltInProperty, String)
    Public Protection As WdProtectionType = WdProtectionType.wdNoProtection
    Public ProtectionPassword As String = ""
    Public EditableRanges As New List(Of Bookmark)
    Public Password As String = ""
    Public Final As Boolean
    Public TrackRevisions As Boolean
    Public ShowSpelling As Boolean = True
    Public ShowGrammar As Boolean = True
    Public TemplateName As String = ""
    Public Type As WdDocumentType = WdDocumentType.wdTypeDocument
    Public ThemeColors As New Dictionary(Of Integer, Integer)
    Public ThemeFonts As New Dictionary(Of String, String)
    Public Envelope As New Envelope
    Public MergeType As WdMailMergeMainDocType = WdMailMergeMainDocType.wdNotAMergeDocument
    Public MergeSource As String = ""
    Public MergeFieldCodes As Boolean
    Public Sources As New List(Of Source)
    Public SignatureTexts As New List(Of String)
    Public Styles As New List(Of Style)
    Public BuildingBlocks As New List(Of BuildingBlock)
End Class
