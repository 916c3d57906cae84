' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): shapes on a sheet (form controls,
' text boxes, pictures, arrows), embedded charts and chart sheets, with their series, axes, labels and formats.
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>A list of the kids of one kind of an object, counted from 1, by index or by Name.</summary>
    Public MustInherit Class StandInCollection(Of T As {StandInObject, New})
        Implements IEnumerable

        Friend ReadOnly Holder As StandInObject

        Friend Sub New(ByVal holder As StandInObject)
            Me.Holder = holder
        End Sub

        Friend Overridable Function List() As List(Of T)
            Return Holder.KidsOf(Of T)()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Friend Function At(ByVal Index As Object) As T
            Dim t = List()
            If TypeOf Index Is String Then
                Dim o = t.FirstOrDefault(Function(x) String.Equals(CStr(x.GetP("Name")), CStr(Index), StringComparison.OrdinalIgnoreCase))
                If o Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The item with the specified name wasn't found.")
                Return o
            End If
            Dim i As Integer = CInt(Index)
            If i < 1 OrElse i > t.Count Then Throw New System.Runtime.InteropServices.COMException("The index into the specified collection is out of bounds.")
            Return t(i - 1)
        End Function

        Friend Function AddNew() As T
            Dim o As T = Holder.AddKid(Of T)()
            Dim oBook = Holder.Up(Of _Workbook)()
            If oBook IsNot Nothing Then oBook.Changed()
            Return o
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    ''' <summary>Base of the drawn objects: position and size in points, name.</summary>
    Public MustInherit Class DrawnObject
        Inherits WorkbookPart

        Public Property Name As String
            Get
                Return CStr(GetP("Name", ""))
            End Get
            Set(ByVal value As String)
                SetP("Name", value)
            End Set
        End Property

        Public Property Left As Double
            Get
                Return CDbl(GetP("Left", 0.0))
            End Get
            Set(ByVal value As Double)
                SetP("Left", value)
            End Set
        End Property

        Public Property Top As Double
            Get
                Return CDbl(GetP("Top", 0.0))
            End Get
            Set(ByVal value As Double)
                SetP("Top", value)
            End Set
        End Property

        Public Property Width As Double
            Get
                Return CDbl(GetP("Width", 0.0))
            End Get
            Set(ByVal value As Double)
                SetP("Width", value)
            End Set
        End Property

        Public Property Height As Double
            Get
                Return CDbl(GetP("Height", 0.0))
            End Get
            Set(ByVal value As Double)
                SetP("Height", value)
            End Set
        End Property

        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            Dim oSheet = Up(Of _Worksheet)()
            If oSheet IsNot Nothing Then
                oSheet.Activate()
                oSheet.SelectedObject = Me
            End If
        End Sub

        Public Sub Delete()
            Owner.Kids.Remove(Me)
            Dim oBook = Up(Of _Workbook)()
            If oBook IsNot Nothing Then oBook.Changed()
        End Sub
    End Class

    ''' <summary>A shape of a sheet. A chart shape holds its Chart; form controls keep their state in ControlFormat.</summary>
    Public Class Shape
        Inherits DrawnObject

        Public Property Type As MsoShapeType
            Get
                Return CType(GetP("Type", MsoShapeType.msoAutoShape), MsoShapeType)
            End Get
            Set(ByVal value As MsoShapeType)
                SetP("Type", CInt(value))
            End Set
        End Property

        Public Property AutoShapeType As MsoAutoShapeType
            Get
                Return CType(GetP("AutoShapeType", MsoAutoShapeType.msoShapeRectangle), MsoAutoShapeType)
            End Get
            Set(ByVal value As MsoAutoShapeType)
                SetP("AutoShapeType", CInt(value))
            End Set
        End Property

        Public ReadOnly Property FormControlType As XlFormControl
            Get
                Return CType(GetP("FormControlType", XlFormControl.xlButtonControl), XlFormControl)
            End Get
        End Property

        Public Property Rotation As Single
            Get
                Return CSng(GetP("Rotation", 0.0))
            End Get
            Set(ByVal value As Single)
                SetP("Rotation", CDbl(value))
            End Set
        End Property

        Public ReadOnly Property ZOrderPosition As Integer
            Get
                Return Owner.Kids.OfType(Of Shape).ToList().IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>Brings the shape to the front or sends it to the back.</summary>
        Public Sub ZOrder(ByVal ZOrderCmd As Integer)
            Dim oOwner = Owner
            oOwner.Kids.Remove(Me)
            ' Any ZOrderCmd other than 0 sends the shape to the back in this stub. In Excel,
            ' msoBringForward (2) and msoSendBackward (3) move the shape only one step, and
            ' msoBringToFront and msoSendToBack are 0 and 1.
            If ZOrderCmd = 0 Then
                oOwner.Kids.Add(Me)
            Else
                oOwner.Kids.Insert(0, Me)
            End If
        End Sub

        Public ReadOnly Property ControlFormat As ControlFormat
            Get
                Return StandInFacet.Make(Of ControlFormat)(Me, "ControlFormat.")
            End Get
        End Property

        Public ReadOnly Property Fill As FillFormat
            Get
                Return StandInFacet.Make(Of FillFormat)(Me, "Fill.")
            End Get
        End Property

        Public ReadOnly Property TextEffect As TextEffectFormat
            Get
                Return StandInFacet.Make(Of TextEffectFormat)(Me, "TextEffect.")
            End Get
        End Property

        Public ReadOnly Property ThreeD As ThreeDFormat
            Get
                Return StandInFacet.Make(Of ThreeDFormat)(Me, "ThreeD.")
            End Get
        End Property

        Public ReadOnly Property PictureFormat As PictureFormat
            Get
                Return StandInFacet.Make(Of PictureFormat)(Me, "PictureFormat.")
            End Get
        End Property

        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return StandInFacet.Make(Of TextFrame)(Me, "TextFrame.")
            End Get
        End Property

        Public ReadOnly Property Chart As Chart
            Get
                Return KidsOf(Of Chart)().FirstOrDefault()
            End Get
        End Property

        Public Sub IncrementRotation(ByVal Increment As Single)
            Rotation = CSng((Rotation + Increment) Mod 360)
        End Sub
    End Class

    Public Class Shapes
        Inherits StandInCollection(Of Shape)

        Friend Sub New(ByVal sheet As StandInObject)
            MyBase.New(sheet)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Shape
            Get
                Return At(Index)
            End Get
        End Property

        Private Function AddShape(ByVal type As MsoShapeType, ByVal name As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As Shape
            Dim o As Shape = AddNew()
            o.Type = type
            o.Name = name & " " & Count
            o.Left = left : o.Top = top : o.Width = width : o.Height = height
            Return o
        End Function

        Public Function AddTextbox(ByVal Orientation As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            ' The Orientation argument is ignored here. In Excel it sets the direction of the text
            ' box's text.
            Return AddShape(MsoShapeType.msoTextBox, "TextBox", Left, Top, Width, Height)
        End Function

        Public Function AddShape(ByVal Type As MsoAutoShapeType, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Dim o = AddShape(MsoShapeType.msoAutoShape, "AutoShape", Left, Top, Width, Height)
            o.AutoShapeType = Type
            Return o
        End Function

        Public Function AddPicture(ByVal Filename As String, ByVal LinkToFile As MsoTriState, ByVal SaveWithDocument As MsoTriState, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            If Not IO.File.Exists(Filename) Then Throw New IO.FileNotFoundException("The picture file was not found.", Filename)
            ' LinkToFile and SaveWithDocument are ignored, so the stub only checks that the file
            ' exists and records the shape. Excel also embeds or links the image according to
            ' them.
            Return AddShape(MsoShapeType.msoPicture, "Picture", Left, Top, Width, Height)
        End Function

        Public Function AddTextEffect(ByVal PresetTextEffect As Integer, ByVal Text As String, ByVal FontName As String, ByVal FontSize As Single, ByVal FontBold As MsoTriState, ByVal FontItalic As MsoTriState, ByVal Left As Single, ByVal Top As Single) As Shape
            ' PresetTextEffect and the font name, size, bold and italic arguments are ignored, and
            ' the size is fixed at 100 by 50 points. Excel applies the preset and the font, and
            ' sizes the WordArt to its text.
            Dim o = AddShape(MsoShapeType.msoTextEffect, "WordArt", Left, Top, 100, 50)
            o.TextEffect.Text = Text
            Return o
        End Function

        ''' <summary>A form control (check box, option button…); its value starts unchecked.</summary>
        Public Function AddFormControl(ByVal Type As XlFormControl, ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer) As Shape
            ' Every type except xlCheckBox is named "Option Button" here, including buttons, list
            ' boxes and the other form controls. Excel names each control after its own type.
            Dim o = AddShape(MsoShapeType.msoFormControl, If(Type = XlFormControl.xlCheckBox, "Check Box", "Option Button"), Left, Top, Width, Height)
            o.SetP("FormControlType", CInt(Type))
            Return o
        End Function

        ''' <summary>An embedded chart of the given type.</summary>
        Public Function AddChart(Optional ByVal XlChartType As Object = Nothing, Optional ByVal Left As Object = Nothing, Optional ByVal Top As Object = Nothing, Optional ByVal Width As Object = Nothing, Optional ByVal Height As Object = Nothing) As Shape
            Dim o = AddShape(MsoShapeType.msoChart, "Chart", CSng(If(Left, 0)), CSng(If(Top, 0)), CSng(If(Width, 360)), CSng(If(Height, 216)))
            Dim oChart = o.AddKid(Of Chart)()
            If XlChartType IsNot Nothing Then oChart.ChartType = CType(XlChartType, XlChartType)
            Return o
        End Function
    End Class

    Public Class ControlFormat
        Inherits StandInFacet

        ''' <summary>A check box's or option button's state: xlOn (1) or xlOff (-4146).</summary>
        Public Property Value As Integer
            Get
                Return CInt(If(GetF("Value"), CObj(CInt(Constants.xlOff))))
            End Get
            Set(ByVal value As Integer)
                SetF("Value", value)
                ' Option buttons of a sheet form one group: turning one on turns the others off.
                Dim oShape As Shape = CType(Target, Shape)
                If value = Constants.xlOn AndAlso oShape.FormControlType = XlFormControl.xlOptionButton Then
                    ' Group boxes are not modelled, so every option button on the sheet is
                    ' switched off. In Excel, option buttons inside a group box form their own
                    ' group apart from the rest of the sheet.
                    For Each oOther In oShape.Owner.Kids.OfType(Of Shape).Where(Function(s) s IsNot oShape AndAlso s.FormControlType = XlFormControl.xlOptionButton)
                        oOther.SetP("ControlFormat.Value", CInt(Constants.xlOff))
                    Next
                End If
            End Set
        End Property
    End Class

    Public Class TextFrame
        Inherits StandInFacet

        Public Function Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As TextFrameCharacters
            ' Start and Length are ignored, so the whole text of the shape is read and written. In
            ' Excel, Characters(Start, Length) gives only that stretch of the text.
            Return New TextFrameCharacters With {.Target = Target, .Prefix = "TextFrame."}
        End Function
    End Class

    ''' <summary>The text of a text box.</summary>
    Public Class TextFrameCharacters
        Inherits StandInFacet

        Public Property Text As String
            Get
                Return CStr(If(GetF("Text"), ""))
            End Get
            Set(ByVal value As String)
                SetF("Text", value)
            End Set
        End Property
    End Class

    Public Class ColorFormat
        Inherits StandInFacet

        Public Property RGB As Integer
            Get
                Return CInt(If(GetF("RGB"), 0))
            End Get
            Set(ByVal value As Integer)
                SetF("RGB", value)
            End Set
        End Property
    End Class

    Public Class FillFormat
        Inherits StandInFacet

        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return StandInFacet.Make(Of ColorFormat)(Target, Prefix & "ForeColor.")
            End Get
        End Property

        Public ReadOnly Property BackColor As ColorFormat
            Get
                Return StandInFacet.Make(Of ColorFormat)(Target, Prefix & "BackColor.")
            End Get
        End Property

        Public Property Visible As MsoTriState
            Get
                Return CType(If(GetF("Visible"), MsoTriState.msoTrue), MsoTriState)
            End Get
            Set(ByVal value As MsoTriState)
                SetF("Visible", CInt(value))
            End Set
        End Property

        Public Sub Solid()
            SetF("Type", CInt(MsoFillType.msoFillSolid))
        End Sub
    End Class

    Public Class TextEffectFormat
        Inherits StandInFacet

        Public Property Text As String
            Get
                Return CStr(If(GetF("Text"), ""))
            End Get
            Set(ByVal value As String)
                SetF("Text", value)
            End Set
        End Property

        Public Property PresetShape As MsoPresetTextEffectShape
            Get
                Return CType(If(GetF("PresetShape"), MsoPresetTextEffectShape.msoTextEffectShapePlainText), MsoPresetTextEffectShape)
            End Get
            Set(ByVal value As MsoPresetTextEffectShape)
                SetF("PresetShape", CInt(value))
            End Set
        End Property
    End Class

    Public Class ThreeDFormat
        Inherits StandInFacet

        Public ReadOnly Property PresetCamera As MsoPresetCamera
            Get
                Return CType(If(GetF("PresetCamera"), MsoPresetCamera.msoCameraOrthographicFront), MsoPresetCamera)
            End Get
        End Property

        Public Sub SetPresetCamera(ByVal PresetCamera As MsoPresetCamera)
            SetF("PresetCamera", CInt(PresetCamera))
        End Sub
    End Class

    Public Class PictureFormat
        Inherits StandInFacet

        Public Property ColorType As MsoPictureColorType
            Get
                Return CType(If(GetF("ColorType"), MsoPictureColorType.msoPictureAutomatic), MsoPictureColorType)
            End Get
            Set(ByVal value As MsoPictureColorType)
                SetF("ColorType", CInt(value))
            End Set
        End Property
    End Class

    ' ---- charts ----

    ''' <summary>The chart of a chart shape, or a chart sheet.</summary>
    Public Class _Chart
        Inherits DrawnObject

        Public Property ChartType As XlChartType
            Get
                Return CType(GetP("ChartType", XlChartType.xlColumnClustered), XlChartType)
            End Get
            Set(ByVal value As XlChartType)
                SetP("ChartType", CInt(value))
            End Set
        End Property

        Public Property ChartStyle As Object
            Get
                Return GetP("ChartStyle", 2)
            End Get
            Set(ByVal value As Object)
                SetP("ChartStyle", value)
            End Set
        End Property

        Public Property HasTitle As Boolean
            Get
                Return CBool(GetP("HasTitle", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("HasTitle", value)
            End Set
        End Property

        Public Property HasLegend As Boolean
            Get
                Return CBool(GetP("HasLegend", True))
            End Get
            Set(ByVal value As Boolean)
                SetP("HasLegend", value)
            End Set
        End Property

        Public Property HasAxis(Optional ByVal Index1 As Object = Nothing, Optional ByVal Index2 As Object = Nothing) As Object
            Get
                Return CBool(GetP("HasAxis." & CInt(If(Index1, 1)) & "." & CInt(If(Index2, 1)), True))
            End Get
            Set(ByVal value As Object)
                SetP("HasAxis." & CInt(If(Index1, 1)) & "." & CInt(If(Index2, 1)), CBool(value))
            End Set
        End Property

        Public ReadOnly Property Legend As Legend
            Get
                Return StandInFacet.Make(Of Legend)(Me, "Legend.")
            End Get
        End Property

        Public ReadOnly Property ChartArea As ChartArea
            Get
                Return StandInFacet.Make(Of ChartArea)(Me, "ChartArea.")
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return StandInFacet.Make(Of PageSetup)(Me, "PageSetup.")
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property PivotLayout As Object
            Get
                If GetP("PivotSource") Is Nothing Then Return Nothing
                Return New PivotLayout(Me)
            End Get
        End Property

        Public Function SeriesCollection(Optional ByVal Index As Object = Nothing) As Object
            Dim o As New SeriesCollection(Me)
            If Index Is Nothing Then Return o
            Return o.Item(Index)
        End Function

        Public Function Axes(Optional ByVal Type As Object = Nothing, Optional ByVal AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Object
            ' An omitted Type becomes 0 through CInt, so Axes() without arguments creates or
            ' returns an axis of type 0. In Excel it returns the Axes collection. AxisGroup is
            ' also ignored here, so primary and secondary axes of one type share one Axis.
            Dim oAxis = KidsOf(Of Axis)().FirstOrDefault(Function(a) CInt(a.GetP("Type")) = CInt(Type))
            If oAxis Is Nothing Then
                oAxis = AddKid(Of Axis)()
                oAxis.Props("Type") = CInt(Type)
            End If
            Return oAxis
        End Function

        Public Function ChartGroups(Optional ByVal Index As Object = Nothing) As Object
            Dim oGroup = KidsOf(Of ChartGroup)().FirstOrDefault()
            If oGroup Is Nothing Then oGroup = AddKid(Of ChartGroup)()
            ' There is only ever one group. With an Index, that first group is returned whatever
            ' number is given, unlike Excel, which picks the group by its index.
            If Index Is Nothing Then Return New ChartGroups(Me)
            Return oGroup
        End Function

        ''' <summary>Applies a chart template file of the stand-in (an XML Chart element): its settings are copied.</summary>
        Public Sub ApplyChartTemplate(ByVal Filename As String)
            Dim oTemplate = CType(FromXml(XElement.Load(Filename), Nothing), _Chart)
            For Each kv In oTemplate.Props
                SetP(kv.Key, kv.Value)
            Next
            ' A template keeps its series with their data; a chart without data takes them.
            If Not Kids.OfType(Of Series)().Any() Then
                For Each oSeries In oTemplate.Kids.OfType(Of Series)().ToList()
                    oSeries.Owner = Me
                    Kids.Add(oSeries)
                Next
            End If
        End Sub

        ''' <summary>Saves the chart's settings as a chart template file.</summary>
        Public Sub SaveChartTemplate(ByVal Filename As String)
            Dim e As New XElement("Chart")
            For Each kv In Props
                e.SetAttributeValue(kv.Key, Encode(kv.Value))
            Next
            For Each oSeries In Kids.OfType(Of Series)()
                e.Add(oSeries.ToXml())
            Next
            e.Save(Filename)
        End Sub

        Public Sub SetSourceData(ByVal Source As Range, Optional ByVal PlotBy As Object = Nothing)
            ' A chart of a pivot table's cells is a pivot chart of that table.
            Dim oPivot = Source.Sheet.KidsOf(Of PivotTable)().FirstOrDefault(Function(p) p.TableRange1.Equals(New Range(Source.Sheet, New RangeArea(Source.Row, Source.Column, Source.Row, Source.Column))))
            If oPivot IsNot Nothing Then
                SetP("PivotSource", oPivot.Name)
                Return
            End If
            ' PlotBy is ignored, and each column after the first always becomes one series. Excel
            ' plots by rows or columns according to PlotBy, and when PlotBy is omitted it chooses
            ' from the shape of the data.
            Kids.RemoveAll(Function(k) TypeOf k Is Series)
            For Each oColumn As Range In Source.Columns
                If oColumn.Column = Source.Column Then Continue For
                Dim oSeries = AddKid(Of Series)()
                oSeries.Formula = "=SERIES(" & oColumn.Sheet.Name & "!" & CType(oColumn.Item(1), Range).Address() & "," & oColumn.Sheet.Name & "!" & Source.Columns(1).Offset(1).Resize(Source.Rows.Count - 1).Address() & "," & oColumn.Sheet.Name & "!" & oColumn.Offset(1).Resize(Source.Rows.Count - 1).Address() & "," & Kids.OfType(Of Series).Count & ")"
            Next
        End Sub

        Public Sub Activate()
            Dim oSheet = Up(Of _Worksheet)()
            If oSheet IsNot Nothing Then
                oSheet.Activate()
                oSheet.SelectedObject = Me
            Else
                Dim oBook = Up(Of _Workbook)()
                oBook.Activate()
                oBook.ActivateSheet(Me)
            End If
        End Sub
    End Class

    Public Class Chart
        Inherits _Chart
    End Class

    Public Class ChartObject
        Inherits StandInObject

        Friend Shape As Shape

        Public ReadOnly Property Chart As Chart
            Get
                Return Shape.Chart
            End Get
        End Property

        Public Property Name As String
            Get
                Return Shape.Name
            End Get
            Set(ByVal value As String)
                Shape.Name = value
            End Set
        End Property

        Public Property Left As Double
            Get
                Return Shape.Left
            End Get
            Set(ByVal value As Double)
                Shape.Left = value
            End Set
        End Property

        Public Property Top As Double
            Get
                Return Shape.Top
            End Get
            Set(ByVal value As Double)
                Shape.Top = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return Shape.Width
            End Get
            Set(ByVal value As Double)
                Shape.Width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return Shape.Height
            End Get
            Set(ByVal value As Double)
                Shape.Height = value
            End Set
        End Property

        Public Sub Activate()
            Shape.Chart.Activate()
        End Sub
    End Class

    ''' <summary>The embedded charts of a sheet: its chart shapes.</summary>
    Public Class ChartObjects
        Implements IEnumerable

        Private ReadOnly pioSheet As StandInObject

        Friend Sub New(ByVal sheet As StandInObject)
            pioSheet = sheet
        End Sub

        Private Function List() As List(Of ChartObject)
            Return pioSheet.KidsOf(Of Shape)().Where(Function(s) s.Chart IsNot Nothing).Select(Function(s) New ChartObject With {.Shape = s, .Owner = pioSheet}).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Dim t = List()
                ' A missing name throws InvalidOperationException from First, and a bad number
                ' throws ArgumentOutOfRangeException, where Excel raises a COMException. Names
                ' here are matched case-sensitively, unlike the Shapes collection's At.
                If TypeOf Index Is String Then Return t.First(Function(c) c.Name = CStr(Index))
                Return t(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>The first chart's Left; setting it sets every chart's.</summary>
        Public Property Left As Double
            Get
                Return List().Select(Function(c) c.Left).DefaultIfEmpty(0).First()
            End Get
            Set(ByVal value As Double)
                For Each c In List()
                    c.Left = value
                Next
            End Set
        End Property

        ''' <summary>The first chart's Top; setting it sets every chart's.</summary>
        Public Property Top As Double
            Get
                Return List().Select(Function(c) c.Top).DefaultIfEmpty(0).First()
            End Get
            Set(ByVal value As Double)
                For Each c In List()
                    c.Top = value
                Next
            End Set
        End Property

        ''' <summary>The first chart's Width; setting it sets every chart's.</summary>
        Public Property Width As Double
            Get
                Return List().Select(Function(c) c.Width).DefaultIfEmpty(0).First()
            End Get
            Set(ByVal value As Double)
                For Each c In List()
                    c.Width = value
                Next
            End Set
        End Property

        ''' <summary>The first chart's Height; setting it sets every chart's.</summary>
        Public Property Height As Double
            Get
                Return List().Select(Function(c) c.Height).DefaultIfEmpty(0).First()
            End Get
            Set(ByVal value As Double)
                For Each c In List()
                    c.Height = value
                Next
            End Set
        End Property

        Public Function Add(ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As ChartObject
            Dim oShape = New Shapes(pioSheet).AddChart(Nothing, Left, Top, Width, Height)
            Return List().Last()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Series
        Inherits DrawnObject

        Public Property Formula As String
            Get
                Return CStr(GetP("Formula", ""))
            End Get
            Set(ByVal value As String)
                SetP("Formula", value)
            End Set
        End Property

        ''' <summary>The series' values (from the third part of its formula).</summary>
        Public Property Values As Object
            Get
                ' Values assigned through the setter are stored but never read back here. The
                ' getter always reads the range in the formula's third part from the workbook's
                ' first worksheet, whatever sheet the formula names. Excel returns the series' own
                ' values.
                Dim oSheet = Up(Of _Workbook)().AllSheets.OfType(Of Worksheet).First()
                Dim oRange As New Range(oSheet, FormulaPart(2))
                Dim tValues = oRange.CellPositions().Select(Function(p) oRange.CellValue(p.Item1, p.Item2, False)).ToList()
                ' A list from 1, as the object model gives it.
                Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {tValues.Count}, New Integer() {1})
                For i As Integer = 0 To tValues.Count - 1
                    a.SetValue(tValues(i), i + 1)
                Next
                Return a
            End Get
            Set(ByVal value As Object)
                SetP("Values", value)
            End Set
        End Property

        Friend Function FormulaPart(ByVal index As Integer) As String
            Dim s As String = Formula
            If Not s.StartsWith("=SERIES(", StringComparison.OrdinalIgnoreCase) Then Return ""
            Dim t As String() = s.Substring(8, s.Length - 9).Split(","c)
            Return If(index < t.Length, t(index), "")
        End Function

        Public Property HasDataLabels As Boolean
            Get
                Return CBool(GetP("HasDataLabels", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("HasDataLabels", value)
            End Set
        End Property

        Public Function DataLabels(Optional ByVal Index As Object = Nothing) As Object
            Return StandInFacet.Make(Of DataLabels)(Me, "DataLabels.")
        End Function

        Public Function Points(Optional ByVal Index As Object = Nothing) As Object
            If Index Is Nothing Then Return New Points(Me)
            Return New Points(Me).Item(CInt(Index))
        End Function

        Public ReadOnly Property Format As ChartFormat
            Get
                Return StandInFacet.Make(Of ChartFormat)(Me, "Format.")
            End Get
        End Property

        Public ReadOnly Property Border As Border
            Get
                Return StandInFacet.Make(Of Border)(Me, "Border.")
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return StandInFacet.Make(Of Interior)(Me, "Interior.")
            End Get
        End Property

        Public Overloads Sub [Select]()
            Dim oChart = Up(Of _Chart)()
            Dim oSheet = Up(Of _Worksheet)()
            If oSheet IsNot Nothing Then
                oSheet.Activate()
                oSheet.SelectedObject = Me
            End If
        End Sub
    End Class

    Public Class SeriesCollection
        Inherits StandInCollection(Of Series)

        Friend Sub New(ByVal chart As StandInObject)
            MyBase.New(chart)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Series
            Get
                Return At(Index)
            End Get
        End Property

        Public Function NewSeries() As Series
            Return AddNew()
        End Function
    End Class

    Public Class Point
        Inherits StandInFacet

        Public Property HasDataLabel As Boolean
            Get
                Return CBool(If(GetF("HasDataLabel"), False))
            End Get
            Set(ByVal value As Boolean)
                SetF("HasDataLabel", value)
            End Set
        End Property

        Public ReadOnly Property Format As ChartFormat
            Get
                Return StandInFacet.Make(Of ChartFormat)(Target, Prefix & "Format.")
            End Get
        End Property
    End Class

    Public Class Points
        Private ReadOnly pioSeries As Series

        Friend Sub New(ByVal series As Series)
            pioSeries = series
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Point
            Get
                Return StandInFacet.Make(Of Point)(pioSeries, "Point." & Index & ".")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Dim v = TryCast(pioSeries.Values, Array)
                Return If(v Is Nothing, 1, v.Length)
            End Get
        End Property
    End Class

    Public Class DataLabels
        Inherits StandInFacet

        Public Property Position As XlDataLabelPosition
            Get
                Return CType(If(GetF("Position"), XlDataLabelPosition.xlLabelPositionOutsideEnd), XlDataLabelPosition)
            End Get
            Set(ByVal value As XlDataLabelPosition)
                SetF("Position", CInt(value))
            End Set
        End Property
    End Class

    Public Class ChartFormat
        Inherits StandInFacet

        Public ReadOnly Property Fill As FillFormat
            Get
                Return StandInFacet.Make(Of FillFormat)(Target, Prefix & "Fill.")
            End Get
        End Property
    End Class

    Public Class Legend
        Inherits StandInFacet

        Public Property Position As XlLegendPosition
            Get
                Return CType(If(GetF("Position"), XlLegendPosition.xlLegendPositionRight), XlLegendPosition)
            End Get
            Set(ByVal value As XlLegendPosition)
                SetF("Position", CInt(value))
            End Set
        End Property
    End Class

    Public Class ChartArea
        Inherits StandInFacet

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.Target = Target, .Prefix = Prefix & "Font."}
            End Get
        End Property
    End Class

    Public Class Axis
        Inherits WorkbookPart

        Public Property HasTitle As Boolean
            Get
                Return CBool(GetP("HasTitle", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("HasTitle", value)
            End Set
        End Property

        Public Property MajorUnit As Double
            Get
                Return CDbl(GetP("MajorUnit", 0.0))
            End Get
            Set(ByVal value As Double)
                SetP("MajorUnit", value)
                SetP("MajorUnitIsAuto", False)
            End Set
        End Property

        Public Property MajorUnitIsAuto As Boolean
            Get
                Return CBool(GetP("MajorUnitIsAuto", True))
            End Get
            Set(ByVal value As Boolean)
                SetP("MajorUnitIsAuto", value)
            End Set
        End Property

        Public Property TickLabelPosition As XlTickLabelPosition
            Get
                Return CType(GetP("TickLabelPosition", XlTickLabelPosition.xlTickLabelPositionNextToAxis), XlTickLabelPosition)
            End Get
            Set(ByVal value As XlTickLabelPosition)
                SetP("TickLabelPosition", CInt(value))
            End Set
        End Property

        Public Property CategoryNames As Object
            Get
                If GetP("CategoryNames") IsNot Nothing Then Return GetP("CategoryNames")
                ' The labels of the categories: the values of the first series' category cells.
                Dim oSeries As Series = Owner.KidsOf(Of Series)().FirstOrDefault()
                If oSeries Is Nothing OrElse oSeries.FormulaPart(1) = "" Then Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {1})
                Dim oBook = Up(Of _Workbook)()
                ' As with Series.Values, the category range is read from the first worksheet of
                ' the workbook, not from the sheet named in the series formula as in Excel.
                Dim oRange As New Range(oBook.AllSheets.OfType(Of Worksheet).First(), oSeries.FormulaPart(1))
                Dim tNames = oRange.CellPositions().Select(Function(p) Range.FormatValue(oRange.CellValue(p.Item1, p.Item2, False), "General")).ToList()
                ' A list from 1, as the object model gives it.
                Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {tNames.Count}, New Integer() {1})
                For i As Integer = 0 To tNames.Count - 1
                    a.SetValue(tNames(i), i + 1)
                Next
                Return a
            End Get
            Set(ByVal value As Object)
                SetP("CategoryNames", value)
            End Set
        End Property

        Public ReadOnly Property TickLabels As TickLabels
            Get
                Return StandInFacet.Make(Of TickLabels)(Me, "TickLabels.")
            End Get
        End Property
    End Class

    Public Class TickLabels
        Inherits StandInFacet

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.Target = Target, .Prefix = Prefix & "Font."}
            End Get
        End Property
    End Class

    Public Class ChartGroup
        Inherits StandInObject

        Public Property GapWidth As Integer
            Get
                Return CInt(GetP("GapWidth", 150))
            End Get
            Set(ByVal value As Integer)
                SetP("GapWidth", value)
            End Set
        End Property

        Public Property Overlap As Integer
            Get
                Return CInt(GetP("Overlap", 0))
            End Get
            Set(ByVal value As Integer)
                SetP("Overlap", value)
            End Set
        End Property
    End Class

    Public Class ChartGroups
        Inherits StandInCollection(Of ChartGroup)

        Friend Sub New(ByVal chart As StandInObject)
            MyBase.New(chart)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As ChartGroup
            Get
                Return At(Index)
            End Get
        End Property
    End Class

    Public Class PivotLayout
        Private ReadOnly pioChart As _Chart

        Friend Sub New(ByVal chart As _Chart)
            pioChart = chart
        End Sub

        Public ReadOnly Property PivotTable As Object
            Get
                Return pioChart.Up(Of _Worksheet)().KidsOf(Of PivotTable)().FirstOrDefault(Function(p) p.Name = CStr(pioChart.GetP("PivotSource")))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This class adds nothing to DrawnObject. Excel's TextBox also exposes its text, font and
    ''' character formatting.
    ''' </summary>
    Public Class TextBox
        Inherits DrawnObject
    End Class

    ''' <summary>
    ''' This class is a single drawn object with no items or Count. Excel's DrawingObjects is a
    ''' collection of the sheet's drawing objects.
    ''' </summary>
    Public Class DrawingObjects
        Inherits DrawnObject
    End Class

End Namespace
