' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): presentations,
' their page setup, designs, masters, layouts and text styles. Opening reads a file saved by this
' stand-in; saving writes one (see Persist.vb).
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class Presentations
        Inherits PpCollection(Of Presentation)

        Private ReadOnly pioApplication As _Application

        Friend Sub New(ByVal application As _Application)
            pioApplication = application
        End Sub

        ''' <summary>Opens a file saved as a presentation; a missing file fails as PowerPoint does.</summary>
        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse, Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            If Not IO.File.Exists(FileName) Then Throw New System.Runtime.InteropServices.COMException("PowerPoint could not open the file " & FileName)
            Dim oPresentation As New Presentation(pioApplication)
            Persist.Load(oPresentation, FileName)
            If Untitled = MsoTriState.msoFalse Then oPresentation.FullName = IO.Path.GetFullPath(FileName)
            oPresentation.IsReadOnly = ([ReadOnly] <> MsoTriState.msoFalse)
            oPresentation.Saved = MsoTriState.msoTrue
            Attach(oPresentation, WithWindow)
            Return oPresentation
        End Function

        ''' <summary>A new presentation with the default design and no slide.</summary>
        Public Function Add(Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Dim oPresentation As New Presentation(pioApplication)
            oPresentation.Designs.Add("Office Theme")
            Dim iNumber As Integer = 1
            While Items.Exists(Function(p) p.Name = "Presentation" & iNumber)
                iNumber += 1
            End While
            oPresentation.FullName = "Presentation" & iNumber
            oPresentation.Saved = MsoTriState.msoTrue
            Attach(oPresentation, WithWindow)
            Return oPresentation
        End Function

        Private Sub Attach(ByVal presentation As Presentation, ByVal withWindow As MsoTriState)
            Items.Add(presentation)
            If withWindow <> MsoTriState.msoFalse Then
                Dim oWindow As New DocumentWindow(pioApplication, presentation)
                pioApplication.WindowList.Insert(0, oWindow)
                If presentation.Slides.Count > 0 Then oWindow.View.GotoSlide(1)
            End If
        End Sub

        ''' <summary>A presentation by its place (from 1) or by its name.</summary>
        Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Presentation
            Get
                If TypeOf Index Is String Then
                    Dim oPresentation As Presentation = Items.Find(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If oPresentation Is Nothing Then Throw New System.Runtime.InteropServices.COMException("No presentation named " & CStr(Index))
                    Return oPresentation
                End If
                Return MyBase.Item(Index)
            End Get
        End Property

        Friend Sub Remove(ByVal presentation As Presentation)
            Items.Remove(presentation)
            pioApplication.WindowList.RemoveAll(Function(w) w.Presentation Is presentation)
        End Sub
    End Class

    Public Class _Presentation
        Friend ReadOnly App As _Application
        Friend IsReadOnly As Boolean
        ''' <summary>Opened from, or saved as, a file of the 97-2003 format: PowerPoint 2007 works on it in compatibility mode.</summary>
        Friend CompatibilityMode As Boolean
        ''' <summary>Made by the ribbon's New Photo Album.</summary>
        Friend PhotoAlbum As Boolean
        Friend NextSlideID As Integer = 256

        Public Property FullName As String
        Public Property Saved As MsoTriState = MsoTriState.msoTrue
        Public Property Final As Boolean
        Public Property SnapToGrid As MsoTriState = MsoTriState.msoTrue
        Public Property TemplateName As String = ""
        Public Property Password As String = ""
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property Slides As Slides
        Public ReadOnly Property Designs As Designs
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property SlideShowSettings As New SlideShowSettings
        Public ReadOnly Property HandoutMaster As Master
        Public ReadOnly Property NotesMaster As Master
        Public ReadOnly Property Signatures As New SignatureSet
        Public ReadOnly Property PublishObjects As PublishObjects
        ''' <summary>Typed Object, as in the program's object model; callers reach it late-bound or by reflection.</summary>
        Public ReadOnly Property BuiltInDocumentProperties As Object
            Get
                Return DocumentProperties
            End Get
        End Property
        Friend ReadOnly DocumentProperties As New DocumentPropertyList

        Friend Sub New(ByVal application As _Application)
            App = application
            Slides = New Slides(CType(Me, Presentation))
            Designs = New Designs(CType(Me, Presentation))
            HandoutMaster = New Master(CType(Me, Presentation), Nothing, "Handout Master")
            NotesMaster = New Master(CType(Me, Presentation), Nothing, "Notes Master")
            SlideShowSettings.Presentation = CType(Me, Presentation)
            PublishObjects = New PublishObjects(CType(Me, Presentation))
            For Each sShape As String In {"Header Placeholder 1", "Date Placeholder 2", "Footer Placeholder 3", "Slide Number Placeholder 4"}
                HandoutMaster.Shapes.AddPlaceholderShape(sShape, PpPlaceholderType.ppPlaceholderBody)
            Next
            Dim sNames As String() = {"Title", "Subject", "Author", "Keywords", "Comments", "Template", "Last author", "Revision number", "Application name", "Last print date", "Creation date", "Last save time", "Total editing time", "Number of pages", "Number of words", "Number of characters", "Security", "Category", "Format", "Manager", "Company", "Number of bytes", "Number of lines", "Number of paragraphs", "Number of slides", "Number of notes", "Number of hidden Slides", "Number of multimedia clips", "Hyperlink base", "Number of characters (with spaces)", "Content type", "Content status"}
            For Each sName As String In sNames
                DocumentProperties.Items.Add(New DocumentProperty With {.Name = sName})
            Next
            DocumentProperties("Creation date").Value = Date.Now
            DocumentProperties("Application name").Value = "Microsoft Office PowerPoint"
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(FullName)
            End Get
        End Property

        ''' <summary>The folder the presentation was saved in; "" for one never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                If Not IO.Path.IsPathRooted(FullName) Then Return ""
                Return IO.Path.GetDirectoryName(FullName)
            End Get
        End Property

        Public ReadOnly Property SlideMaster As Master
            Get
                Return Designs(1).SlideMaster
            End Get
        End Property

        Public ReadOnly Property Windows As DocumentWindows
            Get
                Return New DocumentWindows(App.WindowList.Where(Function(w) w.Presentation Is Me).ToList())
            End Get
        End Property

        Public Sub Save()
            If Path = "" Then Throw New System.Runtime.InteropServices.COMException("The presentation has never been saved.")
            Persist.Save(CType(Me, Presentation), FullName, PpSaveAsFileType.ppSaveAsDefault)
            Saved = MsoTriState.msoTrue
        End Sub

        ''' <summary>
        ''' EmbedTrueTypeFonts is ignored in this stub, whereas PowerPoint embeds the TrueType fonts
        ''' in the saved file when it is msoTrue.
        ''' </summary>
        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoFalse)
            Persist.Save(CType(Me, Presentation), FileName, FileFormat)
            FullName = IO.Path.GetFullPath(FileName)
            ' Saved in the 97-2003 format, the presentation is in compatibility mode at once; saved in the 2007 format, it leaves it.
            If FileFormat = PpSaveAsFileType.ppSaveAsPresentation OrElse FileFormat = PpSaveAsFileType.ppSaveAsTemplate Then CompatibilityMode = True
            If FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation OrElse FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLTemplate OrElse FileFormat = PpSaveAsFileType.ppSaveAsXMLPresentation Then CompatibilityMode = False
            Saved = MsoTriState.msoTrue
        End Sub

        ''' <summary>
        ''' As in SaveAs, EmbedTrueTypeFonts is ignored here, while PowerPoint embeds the fonts in
        ''' the copy when it is msoTrue.
        ''' </summary>
        Public Sub SaveCopyAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoFalse)
            Persist.Save(CType(Me, Presentation), FileName, FileFormat)
        End Sub

        Public Sub Close()
            App.Presentations.Remove(CType(Me, Presentation))
        End Sub

        ''' <summary>Applies a theme file saved by this stand-in: its name, background, colours and fonts go
        ''' to the first design.</summary>
        Public Sub ApplyTheme(ByVal themeName As String)
            If Not IO.File.Exists(themeName) Then Throw New System.Runtime.InteropServices.COMException("Theme not found: " & themeName)
            Dim oTheme As New Presentation(App)
            Persist.Load(oTheme, themeName)
            Dim sName As String = IO.Path.GetFileNameWithoutExtension(themeName)
            If Designs.Count = 0 Then Designs.Add(sName)
            Designs(1).Name = sName
            Designs(1).SlideMaster.Background.Fill.ForeColor.RGB = oTheme.SlideMaster.Background.Fill.ForeColor.RGB
            For i As Integer = 1 To 12
                Designs(1).SlideMaster.Theme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB = oTheme.SlideMaster.Theme.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB
            Next
            For i As Integer = 1 To 3
                Designs(1).SlideMaster.Theme.ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name = oTheme.SlideMaster.Theme.ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name
                Designs(1).SlideMaster.Theme.ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name = oTheme.SlideMaster.Theme.ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name
            Next
            TemplateName = IO.Path.GetFileName(themeName)
            Saved = MsoTriState.msoFalse
        End Sub

        Public Sub ApplyTemplate(ByVal FileName As String)
            ApplyTheme(FileName)
        End Sub
    End Class

    Public Class Presentation
        Inherits _Presentation

        Friend Sub New(ByVal application As _Application)
            MyBase.New(application)
        End Sub
    End Class

    ''' <summary>The document properties of a presentation, read by name or place (from 1), its Item
    ''' reached by reflection too.</summary>
    Friend Class DocumentPropertyList
        Friend ReadOnly Items As New List(Of DocumentProperty)

        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                ' A name not in the list gives Nothing in this stub, unlike Office's
                ' DocumentProperties, which raises an error for an unknown property name.
                If TypeOf Index Is String Then Return Items.Find(Function(p) p.Name = CStr(Index))
                Return Items(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

    Public Class PageSetup
        Private pioSize As PpSlideSizeType = PpSlideSizeType.ppSlideSizeOnScreen
        Public Property SlideWidth As Single = 720
        Public Property SlideHeight As Single = 540
        Public Property SlideOrientation As MsoOrientation = MsoOrientation.msoOrientationHorizontal
        Public Property NotesOrientation As MsoOrientation = MsoOrientation.msoOrientationVertical

        Public Property SlideSize As PpSlideSizeType
            Get
                Return pioSize
            End Get
            Set(ByVal value As PpSlideSizeType)
                pioSize = value
                ' Only the on-screen 4:3 and 16:9 sizes set the width and height here, so other
                ' presets such as A4 paper keep the previous dimensions, whereas PowerPoint
                ' resizes the slide for each preset size.
                Select Case value
                    Case PpSlideSizeType.ppSlideSizeOnScreen
                        SlideWidth = 720 : SlideHeight = 540
                    Case PpSlideSizeType.ppSlideSizeOnScreen16x9
                        SlideWidth = 720 : SlideHeight = 405
                End Select
            End Set
        End Property
    End Class

    Public Class Designs
        Inherits PpCollection(Of Design)

        Private ReadOnly pioPresentation As Presentation

        Friend Sub New(ByVal presentation As Presentation)
            pioPresentation = presentation
        End Sub

        ''' <summary>A design with its master: a title and a body placeholder, and the eleven standard layouts.</summary>
        Public Function Add(ByVal designName As String, Optional ByVal Index As Integer = -1) As Design
            Dim oDesign As New Design(pioPresentation, designName)
            If Index < 1 OrElse Index > Items.Count Then Items.Add(oDesign) Else Items.Insert(Index - 1, oDesign)
            Return oDesign
        End Function

        Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Design
            Get
                If TypeOf Index Is String Then Return Items.Find(Function(d) d.Name = CStr(Index))
                Return MyBase.Item(Index)
            End Get
        End Property
    End Class

    Public Class Design
        Public Property Name As String
        Public ReadOnly Property SlideMaster As Master
        Friend ReadOnly Owner As Presentation

        Friend Sub New(ByVal presentation As Presentation, ByVal name As String)
            Owner = presentation
            Me.Name = name
            SlideMaster = New Master(presentation, Me, "Slide Master")
            MasterText(SlideMaster.Shapes.AddPlaceholderShape("Title Placeholder 1", PpPlaceholderType.ppPlaceholderTitle).TextFrame, False)
            MasterText(SlideMaster.Shapes.AddPlaceholderShape("Text Placeholder 2", PpPlaceholderType.ppPlaceholderBody).TextFrame, True)
            MasterText(SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame, True)
            MasterText(SlideMaster.TextStyles(PpTextStyleType.ppTitleStyle).TextFrame, False)
            Dim sLayouts As String() = {"Title Slide", "Title and Content", "Section Header", "Two Content", "Comparison", "Title Only", "Blank", "Content with Caption", "Picture with Caption", "Title and Vertical Text", "Vertical Title and Text"}
            For Each sLayout As String In sLayouts
                SlideMaster.CustomLayouts.Add(sLayout)
            Next
        End Sub

        ''' <summary>The prompt texts of a master or layout placeholder: a title, or the five body levels.</summary>
        Friend Shared Sub MasterText(ByVal frame As TextFrame, ByVal body As Boolean)
            If Not body Then
                frame.TextRange.Text = "Click to edit Master title style"
                Return
            End If
            frame.TextRange.Text = "Click to edit Master text styles" & vbCr & "Second level" & vbCr & "Third level" & vbCr & "Fourth level" & vbCr & "Fifth level"
            For i As Integer = 1 To 5
                frame.TextRange.Paragraphs(i).IndentLevel = i
            Next
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return Owner.Designs.Items.IndexOf(Me) + 1
            End Get
        End Property

        Public Sub Delete()
            Owner.Designs.Items.Remove(Me)
        End Sub
    End Class

    Public Class TextStyleLevel
        Public ReadOnly Property Frame As New TextFrame

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return Frame.TextRange.ParagraphFormat
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return Frame.TextRange.Font
            End Get
        End Property
    End Class

    Public Class TextStyle
        Public ReadOnly Property TextFrame As New TextFrame
        Private ReadOnly pioLevels As New List(Of TextStyleLevel) From {New TextStyleLevel, New TextStyleLevel, New TextStyleLevel, New TextStyleLevel, New TextStyleLevel}

        Public ReadOnly Property Ruler As Ruler
            Get
                Return TextFrame.Ruler
            End Get
        End Property

        Public Function Levels(ByVal Level As Integer) As TextStyleLevel
            Return pioLevels(Level - 1)
        End Function
    End Class

    Public Class TextStyles
        Private ReadOnly pioStyles As New Dictionary(Of PpTextStyleType, TextStyle)

        Default Public ReadOnly Property Item(ByVal Type As PpTextStyleType) As TextStyle
            Get
                If Not pioStyles.ContainsKey(Type) Then pioStyles(Type) = New TextStyle
                Return pioStyles(Type)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return 3
            End Get
        End Property
    End Class

    Public Class Master
        Public Property Name As String
        Public ReadOnly Property Design As Design
        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property CustomLayouts As CustomLayouts
        Public ReadOnly Property Theme As New OfficeTheme
        Public ReadOnly Property Background As New ShapeRange(New List(Of Shape) From {New Shape(Nothing)})
        Public ReadOnly Property TextStyles As New TextStyles
        Public ReadOnly Property HeadersFooters As New HeadersFooters

        Friend Sub New(ByVal presentation As Presentation, ByVal design As Design, ByVal name As String)
            Me.Name = name
            Me.Design = design
            Shapes = New Shapes(Nothing)
            CustomLayouts = New CustomLayouts(Me)
        End Sub
    End Class

    Public Class CustomLayouts
        Inherits PpCollection(Of CustomLayout)

        Private ReadOnly pioMaster As Master

        Friend Sub New(ByVal master As Master)
            pioMaster = master
        End Sub

        ''' <summary>A layout with a title and a body placeholder.</summary>
        Public Function Add(ByVal layoutName As String, Optional ByVal Index As Integer = -1) As CustomLayout
            Dim oLayout As New CustomLayout(pioMaster) With {.Name = layoutName}
            Design.MasterText(oLayout.Shapes.AddPlaceholderShape("Title 1", PpPlaceholderType.ppPlaceholderTitle).TextFrame, False)
            Design.MasterText(oLayout.Shapes.AddPlaceholderShape("Content Placeholder 2", PpPlaceholderType.ppPlaceholderBody).TextFrame, True)
            If Index < 1 OrElse Index > Items.Count Then Items.Add(oLayout) Else Items.Insert(Index - 1, oLayout)
            Return oLayout
        End Function

        Friend Sub Remove(ByVal layout As CustomLayout)
            Items.Remove(layout)
        End Sub
    End Class

    Public Class CustomLayout
        Public Property Name As String
        Public ReadOnly Property Shapes As New Shapes(Nothing)
        Public ReadOnly Property Design As Design
        Public ReadOnly Property Background As New ShapeRange(New List(Of Shape) From {New Shape(Nothing)})
        Friend ReadOnly Master As Master

        Friend Sub New(ByVal master As Master)
            Me.Master = master
            Design = master.Design
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return Master.CustomLayouts.Items.IndexOf(Me) + 1
            End Get
        End Property

        Public Sub Delete()
            Master.CustomLayouts.Remove(Me)
        End Sub
    End Class

    Public Class HeaderFooter
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property Text As String = ""
    End Class

    Public Class HeadersFooters
        Public ReadOnly Property SlideNumber As New HeaderFooter
        Public ReadOnly Property Footer As New HeaderFooter
        Public ReadOnly Property DateAndTime As New HeaderFooter
        Public ReadOnly Property Header As New HeaderFooter
    End Class

End Namespace
