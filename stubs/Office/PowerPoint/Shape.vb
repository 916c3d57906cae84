' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): shapes, shape
' ranges and groups, and what a shape carries (fill, line, 3-D, animation, actions, picture, table...).
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>
    ''' Imitates the PowerPoint shape object model as plain in-memory objects. A slide's Shapes list
    ''' creates every shape through Append, which gives it the next id from 2 up, names it after its
    ''' kind when no name was given, and marks the owning presentation unsaved. Grouping moves the
    ''' member shapes out of the slide list and into the group's Members, and ungrouping puts them
    ''' back at the group's place. Tables, charts, SmartArt and animation settings hang off each
    ''' shape and change only their own fields, except where they reach into the slide's main
    ''' animation sequence.
    ''' </summary>
    Public Class Shapes
        Inherits PpCollection(Of Shape)

        Friend ReadOnly Owner As Slide
        Private pioNextId As Integer = 2

        Friend Sub New(ByVal slide As Slide)
            Owner = slide
        End Sub

        Default Public Overrides ReadOnly Property Item(ByVal Index As Object) As Shape
            Get
                If TypeOf Index Is String Then
                    Dim oShape As Shape = Items.Find(Function(s) s.Name = CStr(Index))
                    If oShape Is Nothing Then Throw New System.Runtime.InteropServices.COMException("No shape named " & CStr(Index))
                    Return oShape
                End If
                Return MyBase.Item(Index)
            End Get
        End Property

        Friend Function Append(ByVal shape As Shape, ByVal baseName As String) As Shape
            shape.Parent = Me
            shape.Id = pioNextId
            If String.IsNullOrEmpty(shape.Name) Then shape.Name = baseName & " " & pioNextId
            pioNextId += 1
            Items.Add(shape)
            If Owner IsNot Nothing AndAlso Owner.Owner IsNot Nothing Then Owner.Owner.Saved = MsoTriState.msoFalse
            Return shape
        End Function

        Friend Function AddPlaceholderShape(ByVal name As String, ByVal type As PpPlaceholderType) As Shape
            Dim oShape As New Shape(Me) With {.Name = name, .Type = MsoShapeType.msoPlaceholder}
            oShape.PlaceholderFormat.Type = type
            Return Append(oShape, name)
        End Function

        ''' <summary>Adds a placeholder of a type (as on a layout in master view), named after its kind.</summary>
        Public Function AddPlaceholder(ByVal Type As PpPlaceholderType, Optional ByVal Left As Single = 0, Optional ByVal Top As Single = 0, Optional ByVal Width As Single = 100, Optional ByVal Height As Single = 100) As Shape
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoPlaceholder, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            oShape.PlaceholderFormat.Type = Type
            Return Append(oShape, If(Type = PpPlaceholderType.ppPlaceholderPicture, "Picture Placeholder", If(Type = PpPlaceholderType.ppPlaceholderTitle, "Title", "Content Placeholder")))
        End Function

        Public Function AddShape(ByVal Type As MsoAutoShapeType, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoAutoShape, .AutoShapeType = Type, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            Return Append(oShape, Type.ToString().Replace("msoShape", ""))
        End Function

        ''' <summary>
        ''' Orientation is ignored here, so the text box keeps the default orientation, while
        ''' PowerPoint applies the given one.
        ''' </summary>
        Public Function AddTextbox(ByVal Orientation As MsoTextOrientation, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoTextBox, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            Return Append(oShape, "TextBox")
        End Function

        ''' <summary>
        ''' Width and Height default to 100 here, while PowerPoint takes -1 to mean the picture's
        ''' own size. SaveWithDocument is never checked, whereas PowerPoint rejects msoFalse for a
        ''' picture that is not linked.
        ''' </summary>
        Public Function AddPicture(ByVal FileName As String, ByVal LinkToFile As MsoTriState, ByVal SaveWithDocument As MsoTriState, ByVal Left As Single, ByVal Top As Single, Optional ByVal Width As Single = 100, Optional ByVal Height As Single = 100) As Shape
            If Not IO.File.Exists(FileName) Then Throw New System.Runtime.InteropServices.COMException("Picture not found: " & FileName)
            Dim oShape As New Shape(Me) With {.Type = If(LinkToFile = MsoTriState.msoFalse, MsoShapeType.msoPicture, MsoShapeType.msoLinkedPicture), .Left = Left, .Top = Top, .Width = Width, .Height = Height, .AlternativeText = IO.Path.GetFileName(FileName)}
            Return Append(oShape, "Picture")
        End Function

        Public Function AddTable(ByVal NumRows As Integer, ByVal NumColumns As Integer, Optional ByVal Left As Single = 0, Optional ByVal Top As Single = 0, Optional ByVal Width As Single = 600, Optional ByVal Height As Single = 200) As Shape
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoTable, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            oShape.TableData = New Table(NumRows, NumColumns, Width, Height)
            Return Append(oShape, "Table")
        End Function

        ''' <summary>
        ''' FontName, FontSize, FontBold and FontItalic are ignored here, and the shape is always
        ''' 300 by 60. In PowerPoint the font is applied and the WordArt is sized to its text.
        ''' </summary>
        Public Function AddTextEffect(ByVal PresetTextEffect As MsoPresetTextEffect, ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal FontBold As MsoTriState, ByVal FontItalic As MsoTriState, ByVal Left As Single, ByVal Top As Single) As Shape
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoTextEffect, .Left = Left, .Top = Top, .Width = 300, .Height = 60}
            oShape.TextEffect.PresetTextEffect = PresetTextEffect
            oShape.TextFrame.TextRange.Text = Text
            Return Append(oShape, "WordArt")
        End Function

        ''' <summary>
        ''' Only ClassName is recorded here, and FileName and the icon arguments are ignored. A call
        ''' with both ClassName and FileName empty still succeeds in this stub, while PowerPoint
        ''' needs one of the two.
        ''' </summary>
        Public Function AddOLEObject(Optional ByVal Left As Single = 0, Optional ByVal Top As Single = 0, Optional ByVal Width As Single = 100, Optional ByVal Height As Single = 100, Optional ByVal ClassName As String = "", Optional ByVal FileName As String = "", Optional ByVal DisplayAsIcon As MsoTriState = MsoTriState.msoFalse, Optional ByVal IconFileName As String = "", Optional ByVal IconIndex As Integer = 0, Optional ByVal IconLabel As String = "", Optional ByVal Link As MsoTriState = MsoTriState.msoFalse) As Shape
            Dim oShape As New Shape(Me) With {.Type = If(Link = MsoTriState.msoFalse, MsoShapeType.msoEmbeddedOLEObject, MsoShapeType.msoLinkedOLEObject), .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            oShape.OLEFormat.ProgID = ClassName
            Return Append(oShape, "Object")
        End Function

        ''' <summary>
        ''' The media type is always sound here, whatever the file holds, while PowerPoint sets the
        ''' type from the file.
        ''' </summary>
        Public Function AddMediaObject(ByVal FileName As String, Optional ByVal Left As Single = 0, Optional ByVal Top As Single = 0, Optional ByVal Width As Single = 32, Optional ByVal Height As Single = 32) As Shape
            If Not IO.File.Exists(FileName) Then Throw New System.Runtime.InteropServices.COMException("Media not found: " & FileName)
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoMedia, .MediaType = PpMediaType.ppMediaTypeSound, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            oShape.SoundFormat.SourceFullName = IO.Path.GetFullPath(FileName)
            oShape.Name = IO.Path.GetFileName(FileName)
            Return Append(oShape, "Media")
        End Function

        ''' <summary>A new chart (of the given type, as the ribbon's chart gallery inserts it).</summary>
        Public Function AddChart(Optional ByVal Type As Integer = -1, Optional ByVal Left As Single = 100, Optional ByVal Top As Single = 100, Optional ByVal Width As Single = 480, Optional ByVal Height As Single = 320) As Shape
            Dim oShape As New Shape(Me) With {.Type = MsoShapeType.msoChart, .HasChart = MsoTriState.msoTrue, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            If Type <> -1 Then oShape.Chart.ChartType = Type
            Return Append(oShape, "Chart")
        End Function

        Public Function Range(Optional ByVal Index As Object = Nothing) As ShapeRange
            If Index Is Nothing Then Return New ShapeRange(Items.ToList())
            If TypeOf Index Is Array Then Return New ShapeRange((From o As Object In CType(Index, Array) Select Item(o)).ToList())
            Return New ShapeRange(New List(Of Shape) From {Item(Index)})
        End Function

        Public ReadOnly Property Title As Shape
            Get
                Return Items.Find(Function(s) s.Type = MsoShapeType.msoPlaceholder AndAlso s.PlaceholderFormat.Type = PpPlaceholderType.ppPlaceholderTitle)
            End Get
        End Property

        Public ReadOnly Property HasTitle As MsoTriState
            Get
                Return If(Title Is Nothing, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
        End Property
    End Class

    Public Class _Shape
        Friend Parent As Shapes
        Friend GroupParent As Shape
        Friend TableData As Table
        Friend ReadOnly Members As New List(Of Shape)

        Public Property Name As String
        Public Property Id As Integer
        Public Property Type As MsoShapeType = MsoShapeType.msoAutoShape
        Public Property AutoShapeType As MsoAutoShapeType = MsoAutoShapeType.msoShapeRectangle
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single = 100
        Public Property Height As Single = 100
        Public Property Rotation As Single
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property MediaType As PpMediaType = PpMediaType.ppMediaTypeOther
        Public Property HasChart As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property Chart As New Chart
        Public Property HasSmartArt As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property SmartArt As New SmartArt
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property TextFrame As New TextFrame
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property ThreeD As New ThreeDFormat
        Public ReadOnly Property AnimationSettings As New AnimationSettings With {.Shape = CType(Me, Shape)}
        Public ReadOnly Property ActionSettings As New ActionSettings
        Public ReadOnly Property PictureFormat As New PictureFormat
        Public ReadOnly Property PlaceholderFormat As New PlaceholderFormat
        Public ReadOnly Property Adjustments As New Adjustments
        Public ReadOnly Property TextEffect As New TextEffectFormat With {.Frame = TextFrame}
        Public Property AlternativeText As String = ""
        Public Property ShapeStyle As MsoShapeStyleIndex = MsoShapeStyleIndex.msoShapeStylePreset1
        Public ReadOnly Property OLEFormat As New OLEFormat
        Public ReadOnly Property SoundFormat As New SoundFormat

        Friend Sub New(ByVal parent As Shapes)
            Me.Parent = parent
            TextFrame.Store.Owner = CType(Me, Shape)
        End Sub

        Public ReadOnly Property TextFrame2 As TextFrame2
            Get
                Return New TextFrame2 With {.Frame = TextFrame}
            End Get
        End Property

        Public ReadOnly Property HasTextFrame As MsoTriState
            Get
                Select Case Type
                    Case MsoShapeType.msoPicture, MsoShapeType.msoGroup, MsoShapeType.msoTable, MsoShapeType.msoMedia, MsoShapeType.msoEmbeddedOLEObject, MsoShapeType.msoLinkedOLEObject, MsoShapeType.msoChart, MsoShapeType.msoSmartArt
                        Return MsoTriState.msoFalse
                End Select
                Return MsoTriState.msoTrue
            End Get
        End Property

        Public ReadOnly Property HasTable As MsoTriState
            Get
                Return If(TableData Is Nothing, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
        End Property

        Public ReadOnly Property Table As Table
            Get
                If TableData Is Nothing Then Throw New System.Runtime.InteropServices.COMException("This shape has no table.")
                Return TableData
            End Get
        End Property

        Public ReadOnly Property GroupItems As GroupShapes
            Get
                If HasSmartArt = MsoTriState.msoTrue Then Return New GroupShapes(SmartArt.Drawing(CType(Me, Shape)))
                If Type <> MsoShapeType.msoGroup Then Throw New System.Runtime.InteropServices.COMException("This shape is not a group.")
                Return New GroupShapes(Members)
            End Get
        End Property

        Public ReadOnly Property ZOrderPosition As Integer
            Get
                Return Parent.Items.IndexOf(CType(Me, Shape)) + 1
            End Get
        End Property

        ''' <summary>Selects the shape in the active window (adding to the selection when Replace is msoFalse).</summary>
        Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
            Parent.Owner.Owner.App.ActiveWindow.Selection.SelectShapes(New List(Of Shape) From {CType(Me, Shape)}, Replace <> MsoTriState.msoFalse)
        End Sub

        Public Sub Delete()
            Parent.Items.Remove(CType(Me, Shape))
        End Sub

        ''' <summary>A copy of the shape, tags included, a little lower and to the right.</summary>
        Public Function Duplicate() As ShapeRange
            Dim oCopy As Shape = Parent.Append(Persist.CopyShape(CType(Me, Shape), Parent), "Copy")
            oCopy.Name = Nothing
            oCopy.Name = Type.ToString().Replace("mso", "") & " " & oCopy.Id
            oCopy.Left += 10
            oCopy.Top += 10
            Return New ShapeRange(New List(Of Shape) From {oCopy})
        End Function

        ''' <summary>
        ''' Only msoBringToFront is told apart here. Every other command sends the shape to the
        ''' back, including msoBringForward and msoSendBackward, which PowerPoint uses to move a
        ''' shape one step.
        ''' </summary>
        Public Sub ZOrder(ByVal ZOrderCmd As MsoZOrderCmd)
            Parent.Items.Remove(CType(Me, Shape))
            If ZOrderCmd = MsoZOrderCmd.msoBringToFront Then Parent.Items.Add(CType(Me, Shape)) Else Parent.Items.Insert(0, CType(Me, Shape))
        End Sub

        ''' <summary>Breaks a group: its members go back on the slide, in place of the group.</summary>
        Public Function Ungroup() As ShapeRange
            If Type <> MsoShapeType.msoGroup Then Throw New System.Runtime.InteropServices.COMException("This shape is not a group.")
            Dim i As Integer = Parent.Items.IndexOf(CType(Me, Shape))
            Parent.Items.RemoveAt(i)
            For Each oMember As Shape In Members
                oMember.GroupParent = Nothing
                oMember.Parent = Parent
            Next
            Parent.Items.InsertRange(i, Members)
            Dim oRange As New ShapeRange(Members.ToList())
            oRange.FormerGroup = CType(Me, Shape)
            Return oRange
        End Function
    End Class

    Public Class Shape
        Inherits _Shape

        Friend Sub New(ByVal parent As Shapes)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class GroupShapes
        Inherits PpCollection(Of Shape)

        Friend Sub New(ByVal list As List(Of Shape))
            MyBase.New(list)
        End Sub
    End Class

    Public Class ShapeRange
        Inherits PpCollection(Of Shape)

        Friend FormerGroup As Shape

        Friend Sub New(ByVal list As List(Of Shape))
            MyBase.New(list)
        End Sub

        ''' <summary>
        ''' Only the first shape's fill is returned here, so changes reach that shape alone.
        ''' PowerPoint's ShapeRange.Fill applies a change to every shape in the range.
        ''' </summary>
        Public ReadOnly Property Fill As FillFormat
            Get
                Return Items(0).Fill
            End Get
        End Property

        ''' <summary>
        ''' Only the first shape's tags are returned here, so adding a tag marks only that shape.
        ''' PowerPoint tags every shape in the range.
        ''' </summary>
        Public ReadOnly Property Tags As Tags
            Get
                Return Items(0).Tags
            End Get
        End Property

        Public ReadOnly Property Type As MsoShapeType
            Get
                Return Items(0).Type
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Items(0).Name
            End Get
        End Property

        Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
            Items(0).Parent.Owner.Owner.App.ActiveWindow.Selection.SelectShapes(Items.ToList(), Replace <> MsoTriState.msoFalse)
        End Sub

        ''' <summary>Aligns the shapes on one another (msoFalse) or on the slide (msoTrue).</summary>
        Public Sub Align(ByVal AlignCmd As MsoAlignCmd, ByVal RelativeTo As MsoTriState)
            Dim sLeft As Single = If(RelativeTo = MsoTriState.msoFalse, Items.Min(Function(s) s.Left), 0)
            Dim sRight As Single = If(RelativeTo = MsoTriState.msoFalse, Items.Max(Function(s) s.Left + s.Width), Items(0).Parent.Owner.Owner.PageSetup.SlideWidth)
            Dim sUpper As Single = If(RelativeTo = MsoTriState.msoFalse, Items.Min(Function(s) s.Top), 0)
            Dim sLower As Single = If(RelativeTo = MsoTriState.msoFalse, Items.Max(Function(s) s.Top + s.Height), Items(0).Parent.Owner.Owner.PageSetup.SlideHeight)
            For Each oShape As Shape In Items
                Select Case AlignCmd
                    Case MsoAlignCmd.msoAlignLefts : oShape.Left = sLeft
                    Case MsoAlignCmd.msoAlignRights : oShape.Left = sRight - oShape.Width
                    Case MsoAlignCmd.msoAlignCenters : oShape.Left = (sLeft + sRight - oShape.Width) / 2
                    Case MsoAlignCmd.msoAlignTops : oShape.Top = sUpper
                    Case MsoAlignCmd.msoAlignBottoms : oShape.Top = sLower - oShape.Height
                    Case MsoAlignCmd.msoAlignMiddles : oShape.Top = (sUpper + sLower - oShape.Height) / 2
                End Select
            Next
        End Sub

        ''' <summary>Makes the shapes one group on their slide, in place of the first of them.</summary>
        Public Function [Group]() As Shape
            Dim oShapes As Shapes = Items(0).Parent
            Dim oGroup As Shape = If(FormerGroup, New Shape(oShapes) With {.Type = MsoShapeType.msoGroup})
            Dim i As Integer = Items.Min(Function(s) oShapes.Items.IndexOf(s))
            oGroup.Members.Clear()
            For Each oShape As Shape In Items
                oShapes.Items.Remove(oShape)
                oShape.GroupParent = oGroup
                oGroup.Members.Add(oShape)
            Next
            oGroup.Left = Items.Min(Function(s) s.Left)
            oGroup.Top = Items.Min(Function(s) s.Top)
            oGroup.Width = Items.Max(Function(s) s.Left + s.Width) - oGroup.Left
            oGroup.Height = Items.Max(Function(s) s.Top + s.Height) - oGroup.Top
            If FormerGroup Is Nothing Then
                oShapes.Append(oGroup, "Group")
                oShapes.Items.Remove(oGroup)
            End If
            oGroup.Parent = oShapes
            oShapes.Items.Insert(i, oGroup)
            Return oGroup
        End Function

        ''' <summary>Groups the shapes again as the group they were ungrouped from.</summary>
        Public Function Regroup() As Shape
            Return [Group]()
        End Function
    End Class

    Public Class FillFormat
        Public Property Type As MsoFillType = MsoFillType.msoFillSolid
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Transparency As Single
        Public Property GradientColorType As MsoGradientColorType = MsoGradientColorType.msoGradientMixed
        Public Property PresetGradientType As MsoPresetGradientType = MsoPresetGradientType.msoPresetGradientMixed
        Public Property TextureTile As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property ForeColor As New ColorFormat
        Public ReadOnly Property BackColor As New ColorFormat

        Public Sub Solid()
            Type = MsoFillType.msoFillSolid
        End Sub

        ''' <summary>
        ''' Style and Variant are ignored here; only the fill type and preset are recorded.
        ''' </summary>
        Public Sub PresetGradient(ByVal Style As MsoGradientStyle, ByVal [Variant] As Integer, ByVal PresetGradientType As MsoPresetGradientType)
            Type = MsoFillType.msoFillGradient
            GradientColorType = MsoGradientColorType.msoGradientPresetColors
            Me.PresetGradientType = PresetGradientType
        End Sub

        ''' <summary>
        ''' The file is only checked for existence here; no picture is loaded.
        ''' </summary>
        Public Sub UserPicture(ByVal PictureFile As String)
            If Not IO.File.Exists(PictureFile) Then Throw New System.Runtime.InteropServices.COMException("Picture not found: " & PictureFile)
            Type = MsoFillType.msoFillPicture
        End Sub

        ''' <summary>
        ''' The texture number is ignored here; only the fill type and tiling change.
        ''' </summary>
        Public Sub PresetTextured(ByVal PresetTexture As Integer)
            Type = MsoFillType.msoFillTextured
            TextureTile = MsoTriState.msoTrue
        End Sub
    End Class

    Public Class LineFormat
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Weight As Single = 0.75
        Public Property Transparency As Single
        Public Property DashStyle As MsoLineDashStyle = MsoLineDashStyle.msoLineSolid
        Public ReadOnly Property ForeColor As New ColorFormat
    End Class

    ''' <summary>A SmartArt graphic as the SmartArt Tools galleries set it: its layout, colours and style, each
    ''' chosen by its name in the gallery and kept as the id and category its part carries.</summary>
    Public Class SmartArt
        Friend Shared ReadOnly Layouts As New Dictionary(Of String, String()) From {
            {"Basic Block List", {"default", "list"}}, {"Basic Process", {"process1", "process"}},
            {"Organization Chart", {"orgChart1", "hierarchy"}}, {"Hierarchy", {"hierarchy1", "hierarchy"}}}
        Friend Shared ReadOnly ColorSets As New Dictionary(Of String, String()) From {
            {"Colored Outline - Accent 1", {"accent1_1", "accent1"}}, {"Colored Fill - Accent 1", {"accent1_2", "accent1"}},
            {"Gradient Range - Accent 1", {"accent1_3", "accent1"}}, {"Gradient Loop - Accent 1", {"accent1_4", "accent1"}},
            {"Transparent Gradient Range - Accent 1", {"accent1_5", "accent1"}}}
        Friend Shared ReadOnly Styles As New Dictionary(Of String, String()) From {
            {"Simple Fill", {"simple1", "simple"}}, {"Subtle Effect", {"simple3", "simple"}}, {"Intense Effect", {"simple5", "simple"}},
            {"Polished", {"3d1", "3D"}}, {"Inset", {"3d2", "3D"}}, {"Cartoon", {"3d3", "3D"}}}
        Private pioLayout As String = "Basic Block List"
        Private pioColor As String = "Colored Fill - Accent 1"
        Private pioStyle As String = "Simple Fill"

        ''' <summary>The graphic's points in text-pane order, each at its outline level (1 = top); a new graphic
        ''' has the five top-level points of the default list.</summary>
        Public ReadOnly Property AllNodes As New SmartArtNodes

        Public Sub New()
            For i As Integer = 1 To 5
                AllNodes.Items.Add(New SmartArtNode With {.Owner = Me, .pioLevel = 1})
            Next
        End Sub

        ''' <summary>The shapes the graphic is drawn with: a box per point and, in a hierarchy, a connector from each
        ''' point below the top to its parent.</summary>
        Friend Function Drawing(ByVal owner As Shape) As List(Of Shape)
            Dim oShapes As New List(Of Shape)
            For Each oNode As SmartArtNode In AllNodes.Items
                oShapes.Add(New Shape(owner.Parent) With {.GroupParent = owner, .Name = "Rectangle " & (oShapes.Count + 1)})
            Next
            If Layouts(pioLayout)(1) = "hierarchy" Then
                For Each oNode As SmartArtNode In AllNodes.Items.Where(Function(n) n.Level > 1)
                    oShapes.Add(New Shape(owner.Parent) With {.GroupParent = owner, .Name = "Elbow Connector " & (oShapes.Count + 1)})
                Next
            End If
            Return oShapes
        End Function

        Private Shared Function Pick(ByVal gallery As Dictionary(Of String, String()), ByVal name As String) As String
            If Not gallery.ContainsKey(name) Then Throw New System.Runtime.InteropServices.COMException("Not in the gallery: " & name)
            Return name
        End Function

        ''' <summary>
        ''' Layout, Color and QuickStyle are plain gallery names here, checked against the short
        ''' dictionaries above. PowerPoint uses SmartArtLayout, SmartArtColor and SmartArtQuickStyle
        ''' objects instead.
        ''' </summary>
        Public Property Layout As String
            Get
                Return pioLayout
            End Get
            Set(ByVal value As String)
                pioLayout = Pick(Layouts, value)
            End Set
        End Property

        Public Property Color As String
            Get
                Return pioColor
            End Get
            Set(ByVal value As String)
                pioColor = Pick(ColorSets, value)
            End Set
        End Property

        Public Property QuickStyle As String
            Get
                Return pioStyle
            End Get
            Set(ByVal value As String)
                pioStyle = Pick(Styles, value)
            End Set
        End Property
    End Class

    Public Class SmartArtNodes
        Inherits PpCollection(Of SmartArtNode)
    End Class

    ''' <summary>A point of a SmartArt graphic (a box in its drawing).</summary>
    Public Class SmartArtNode
        Friend Owner As SmartArt
        Friend pioLevel As Integer

        Public ReadOnly Property Level As Integer
            Get
                Return pioLevel
            End Get
        End Property

        ''' <summary>Deletes the point with the points below it.</summary>
        Public Sub Delete()
            Dim oItems As List(Of SmartArtNode) = Owner.AllNodes.Items
            Dim i As Integer = oItems.IndexOf(Me)
            Do While i + 1 < oItems.Count AndAlso oItems(i + 1).Level > Level
                oItems.RemoveAt(i + 1)
            Loop
            oItems.RemoveAt(i)
        End Sub
    End Class

    ''' <summary>The chart of a chart shape: the style it is drawn with (1 to 48; 2 by default), its type (the
    ''' object model's XlChartType numbers, clustered column 51 by default) and its series (a new chart has three;
    ''' a saved chart has those the file describes).</summary>
    Public Class Chart
        Public Property ChartStyle As Integer = 2
        Public Property ChartType As Integer = 51
        Friend SeriesCount As Integer = 3

        ''' <summary>A series of the chart's data, by its place (from 1).</summary>
        Public Function SeriesCollection(ByVal Index As Integer) As Series
            If Index < 1 OrElse Index > SeriesCount Then Throw New System.Runtime.InteropServices.COMException("The chart has no such series.")
            Return New Series With {.Chart = Me}
        End Function
        Public Property HasTitle As Boolean
        Public Property HasLegend As Boolean = True
        Public ReadOnly Property Legend As New Legend
        Private ReadOnly pioAxes As New Dictionary(Of Integer, Axis) From {{1, New Axis}, {2, New Axis}, {3, New Axis}}

        ''' <summary>Saves the chart as a chart template (the chart's part), in a folder made if missing.</summary>
        Public Sub SaveChartTemplate(ByVal FileName As String)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(FileName)))
            FlatPackage.ChartSpace(Me).Save(FileName)
        End Sub

        ''' <summary>True for the 3-D types that have a series (depth) axis: 3-D column, line, area.</summary>
        Friend ReadOnly Property HasDepth As Boolean
            Get
                ' Only 3-D column, line and area count as having a series axis here, so 3-D
                ' surface charts get no series axis, unlike in Excel charting.
                Return ChartType = -4100 OrElse ChartType = -4101 OrElse ChartType = -4098
            End Get
        End Property

        ''' <summary>An axis: xlCategory (1), xlValue (2), xlSeriesAxis (3, only on 3-D charts).</summary>
        Public Function Axes(ByVal Type As Integer, Optional ByVal AxisGroup As Integer = 1) As Axis
            If Not pioAxes.ContainsKey(Type) OrElse (Type = 3 AndAlso Not HasDepth) OrElse Not pioAxes(Type).Shown Then Throw New System.Runtime.InteropServices.COMException("The chart has no such axis.")
            Return pioAxes(Type)
        End Function

        Public Property HasAxis(ByVal Index1 As Integer, Optional ByVal Index2 As Integer = 1) As Boolean
            Get
                Return pioAxes(Index1).Shown AndAlso (Index1 <> 3 OrElse HasDepth)
            End Get
            Set(ByVal value As Boolean)
                pioAxes(Index1).Shown = value
            End Set
        End Property
    End Class

    Public Class Series
        Friend Chart As Chart

        ''' <summary>Takes the series off the chart's data.</summary>
        Public Sub Delete()
            Chart.SeriesCount -= 1
        End Sub
    End Class

    Public Class Axis
        Friend Shown As Boolean = True
        Public Property HasTitle As Boolean
        ''' <summary>XlTickMark: none -4142, inside 2, outside 3 (the default), cross 4.</summary>
        Public Property MajorTickMark As Integer = 3
    End Class

    Public Class Legend
        ''' <summary>XlLegendPosition: right -4152 (the default), left -4131, top -4160, bottom -4107, corner 2.</summary>
        Public Property Position As Integer = -4152
        Public Property IncludeInLayout As Boolean = True
    End Class

    Public Class ThreeDFormat
        Public Property PresetLighting As MsoLightRigType = MsoLightRigType.msoLightRigMixed
        Public Property PresetCamera As MsoPresetCamera = MsoPresetCamera.msoPresetCameraMixed
        Public Property RotationX As Single
        Public Property RotationY As Single
        Public Property RotationZ As Single
        Public Property BevelTopType As MsoBevelType = MsoBevelType.msoBevelNone
        Public Property PresetMaterial As MsoPresetMaterial = MsoPresetMaterial.msoMaterialPlastic2

        Public Sub SetPresetCamera(ByVal PresetCamera As MsoPresetCamera)
            Me.PresetCamera = PresetCamera
        End Sub
    End Class

    Public Class PlaySettings
        Public Property PlayOnEntry As MsoTriState = MsoTriState.msoFalse
        Public Property HideWhileNotPlaying As MsoTriState = MsoTriState.msoFalse
    End Class

    ''' <summary>The older view of a shape's entrance animation; an entry effect set here stands in the
    ''' slide's main animation sequence (and goes from it when set to none).</summary>
    Public Class AnimationSettings
        Friend Shape As Shape
        Private pioEntryEffect As PpEntryEffect = PpEntryEffect.ppEffectNone
        Private pioTextLevel As PpTextLevelEffect = PpTextLevelEffect.ppAnimateLevelNone
        Public Property TextUnitEffect As PpTextUnitEffect = PpTextUnitEffect.ppAnimateByParagraph
        Public Property AnimateTextInReverse As MsoTriState = MsoTriState.msoFalse
        Public Property AfterEffect As PpAfterEffect = PpAfterEffect.ppAfterEffectNothing
        Public Property AdvanceTime As Single

        ''' <summary>Animating the text by its first to fifth level gives each paragraph of those levels an
        ''' effect of its own in the main sequence, where the shape's first effect stood.</summary>
        Public Property TextLevelEffect As PpTextLevelEffect
            Get
                Return pioTextLevel
            End Get
            Set(ByVal value As PpTextLevelEffect)
                pioTextLevel = value
                Dim oSequence As Sequence = If(Shape Is Nothing OrElse Shape.Parent Is Nothing OrElse Shape.Parent.Owner Is Nothing, Nothing, Shape.Parent.Owner.TimeLine.MainSequence)
                If oSequence Is Nothing OrElse value < PpTextLevelEffect.ppAnimateByFirstLevel OrElse value > PpTextLevelEffect.ppAnimateByFifthLevel Then Return
                Dim i As Integer = oSequence.Items.FindIndex(Function(e) e.Shape Is Shape)
                If i < 0 Then Return
                Dim oFirst As Effect = oSequence.Items(i)
                oSequence.Items.RemoveAll(Function(e) e.Shape Is Shape)
                Dim iCount As Integer = Math.Max(1, Shape.TextFrame.Store.Paras.Where(Function(p) p.IndentLevel <= CInt(value)).Count())
                For k As Integer = 1 To iCount
                    Dim oEffect As New Effect(Shape, oFirst.EffectType)
                    oEffect.Timing.TriggerType = oFirst.Timing.TriggerType
                    oSequence.Items.Insert(i + k - 1, oEffect)
                Next
            End Set
        End Property
        Public ReadOnly Property SoundEffect As New SoundEffect
        Public ReadOnly Property PlaySettings As New PlaySettings

        Public Property Animate As MsoTriState
            Get
                Return If(pioEntryEffect = PpEntryEffect.ppEffectNone, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
            Set(ByVal value As MsoTriState)
                If value = MsoTriState.msoFalse Then EntryEffect = PpEntryEffect.ppEffectNone Else If pioEntryEffect = PpEntryEffect.ppEffectNone Then EntryEffect = PpEntryEffect.ppEffectCut
            End Set
        End Property

        Public Property EntryEffect As PpEntryEffect
            Get
                Return pioEntryEffect
            End Get
            Set(ByVal value As PpEntryEffect)
                pioEntryEffect = value
                Dim oSequence As Sequence = If(Shape Is Nothing OrElse Shape.Parent Is Nothing OrElse Shape.Parent.Owner Is Nothing, Nothing, Shape.Parent.Owner.TimeLine.MainSequence)
                If oSequence Is Nothing Then Return
                Dim bIn As Boolean = oSequence.Items.Exists(Function(e) e.Shape Is Shape)
                If value = PpEntryEffect.ppEffectNone Then
                    oSequence.Items.RemoveAll(Function(e) e.Shape Is Shape)
                ElseIf Not bIn Then
                    ' The sequence always gets an msoAnimEffectCustom effect here, whatever entry
                    ' effect was chosen. A later change from one effect to another leaves the
                    ' existing effect as it is.
                    oSequence.AddEffect(Shape, MsoAnimEffect.msoAnimEffectCustom)
                End If
            End Set
        End Property
    End Class

    Public Class ActionSetting
        Public Property Action As PpActionType = PpActionType.ppActionNone
        Public ReadOnly Property SoundEffect As New SoundEffect
        Public ReadOnly Property Hyperlink As Hyperlink

        Friend Sub New(ByVal link As Hyperlink)
            Hyperlink = link
        End Sub
    End Class

    ''' <summary>What clicking or pointing at a shape (or at a text range, whose link shows on its slide) does.</summary>
    Public Class ActionSettings
        Private ReadOnly pioSettings As New Dictionary(Of PpMouseActivation, ActionSetting)
        Private ReadOnly pioMakeLink As Func(Of Hyperlink)

        Public Sub New()
            pioMakeLink = Function() New Hyperlink
        End Sub

        Friend Sub New(ByVal makeLink As Func(Of Hyperlink))
            pioMakeLink = makeLink
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As PpMouseActivation) As ActionSetting
            Get
                If Not pioSettings.ContainsKey(Index) Then pioSettings(Index) = New ActionSetting(pioMakeLink())
                Return pioSettings(Index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return 2
            End Get
        End Property
    End Class

    Public Class PictureFormat
        Public Property TransparentBackground As MsoTriState = MsoTriState.msoFalse
        Public Property TransparencyColor As Integer
        Public Property CropTop As Single
        Public Property CropBottom As Single
        Public Property CropLeft As Single
        Public Property CropRight As Single
    End Class

    Public Class PlaceholderFormat
        Public Property Type As PpPlaceholderType = PpPlaceholderType.ppPlaceholderObject
        Public Property ContainedType As MsoShapeType = MsoShapeType.msoAutoShape
    End Class

    Public Class Adjustments
        Private ReadOnly pioValues As New Dictionary(Of Integer, Single)

        Default Public Property Item(ByVal Index As Integer) As Single
            Get
                ' Any index gives 0.5 until it is set, and Count is at least 1 whatever the shape.
                ' In PowerPoint the number of adjustments depends on the autoshape type, and an
                ' index out of range is an error.
                Return If(pioValues.ContainsKey(Index), pioValues(Index), 0.5F)
            End Get
            Set(ByVal value As Single)
                pioValues(Index) = value
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Math.Max(1, pioValues.Count)
            End Get
        End Property
    End Class

    ''' <summary>The WordArt view of a shape: its preset and its text (the shape's own text).</summary>
    Public Class TextEffectFormat
        Friend Frame As TextFrame
        Public Property PresetTextEffect As MsoPresetTextEffect = MsoPresetTextEffect.msoTextEffectMixed

        Public Property Text As String
            Get
                Return Frame.TextRange.Text
            End Get
            Set(ByVal value As String)
                Frame.TextRange.Text = value
            End Set
        End Property
    End Class

    Public Class OLEFormat
        Public Property ProgID As String = ""
    End Class

    Public Class SoundFormat
        Public Property SourceFullName As String = ""
    End Class

    Public Class TableStyle
        Public Property Name As String = "Medium Style 2 - Accent 1"
        Public Property Id As String = "{5C22544A-7EE6-4342-B048-85BDC9FD1C3A}"
    End Class

    Public Class Cell
        Public ReadOnly Property Shape As New Shape(Nothing)
    End Class

    Public Class CellRange
        Inherits PpCollection(Of Cell)

        Friend Sub New(ByVal list As List(Of Cell))
            MyBase.New(list)
        End Sub
    End Class

    Public Class Row
        Public Property Height As Single
        Friend ReadOnly CellList As New List(Of Cell)

        Public ReadOnly Property Cells As CellRange
            Get
                Return New CellRange(CellList)
            End Get
        End Property
    End Class

    Public Class Column
        Public Property Width As Single
    End Class

    Public Class Rows
        Inherits PpCollection(Of Row)

        Friend Sub New(ByVal list As List(Of Row))
            MyBase.New(list)
        End Sub
    End Class

    Public Class Columns
        Inherits PpCollection(Of Column)

        Friend Sub New(ByVal list As List(Of Column))
            MyBase.New(list)
        End Sub
    End Class

    Public Class Table
        Friend ReadOnly RowList As New List(Of Row)
        Friend ReadOnly ColumnList As New List(Of Column)
        Public ReadOnly Property Style As New TableStyle

        Friend Sub New(ByVal rows As Integer, ByVal columns As Integer, ByVal width As Single, ByVal height As Single)
            For r As Integer = 1 To rows
                Dim oRow As New Row With {.Height = height / rows}
                For c As Integer = 1 To columns
                    oRow.CellList.Add(New Cell)
                Next
                RowList.Add(oRow)
            Next
            For c As Integer = 1 To columns
                ColumnList.Add(New Column With {.Width = width / columns})
            Next
        End Sub

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(RowList)
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(ColumnList)
            End Get
        End Property

        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
            ' An index out of range raises ArgumentOutOfRangeException here, not the COMException
            ' that PowerPoint raises.
            Return RowList(Row - 1).CellList(Column - 1)
        End Function

        ''' <summary>Built-in table styles this stand-in knows by id.</summary>
        Private Shared ReadOnly pioStyles As New Dictionary(Of String, String) From {
            {"{5C22544A-7EE6-4342-B048-85BDC9FD1C3A}", "Medium Style 2 - Accent 1"},
            {"{2D5ABB26-0587-4C30-8999-92F81FD0307C}", "No Style, No Grid"}}

        ''' <summary>
        ''' Only the two ids in the dictionary are accepted here, and any other built-in style id
        ''' throws. SaveFormatting is ignored.
        ''' </summary>
        Public Sub ApplyStyle(ByVal StyleID As String, Optional ByVal SaveFormatting As Boolean = False)
            If Not pioStyles.ContainsKey(StyleID) Then Throw New System.Runtime.InteropServices.COMException("Unknown table style " & StyleID)
            Style.Id = StyleID
            Style.Name = pioStyles(StyleID)
        End Sub
    End Class

End Namespace
