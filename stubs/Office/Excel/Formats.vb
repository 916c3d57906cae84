' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): fonts, fills, borders, styles,
' comments, hyperlinks, validation and conditional formats of cells, and the sheet's page settings.
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>The 56 colours of the default palette, by ColorIndex (a colour is red + green·256 + blue·65536).</summary>
    Friend NotInheritable Class Palette
        Private Shared ReadOnly piRgb As Integer() = {&H0, &HFFFFFF, &HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF, &HFFFF, &H800000, &H8000, &H80, &H808000, &H800080, &H8080, &HC0C0C0, &H808080,
            &H9999FF, &H993366, &HFFFFCC, &HCCFFFF, &H660066, &HFF8080, &H66CC, &HCCCCFF, &H80, &HFF00FF, &HFFFF00, &HFFFF, &H800080, &H800000, &H8080, &HFF,
            &HCCFF, &HCCFFFF, &HCCFFCC, &HFFFF99, &H99CCFF, &HFF99CC, &HCC99FF, &HFFCC99, &H3366FF, &H33CCCC, &H99CC00, &HFFCC00, &HFF9900, &HFF6600, &H666699, &H969696,
            &H3366, &H339966, &H3300, &H333300, &H993300, &H993366, &H333399, &H333333}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Colours come from this fixed default palette. Excel reads the workbook's own palette
        ''' instead, which Workbook.Colors can change, so after such a change the same index gives
        ''' another colour there.
        ''' </summary>
        Friend Shared Function ColorOf(ByVal index As Integer) As Double
            Dim iRgb As Integer = piRgb(index - 1)
            Return ((iRgb >> 16) And &HFF) + ((iRgb >> 8) And &HFF) * 256 + (iRgb And &HFF) * 65536
        End Function

        ''' <summary>The nearest palette colour's index.</summary>
        Friend Shared Function IndexOf(ByVal color As Double) As Integer
            Dim iBest As Integer = 1, dBest As Double = Double.MaxValue
            Dim c As Long = CLng(color)
            For i As Integer = 1 To piRgb.Length
                Dim p As Long = CLng(ColorOf(i))
                Dim d As Double = Math.Pow((c And &HFF) - (p And &HFF), 2) + Math.Pow(((c >> 8) And &HFF) - ((p >> 8) And &HFF), 2) + Math.Pow(((c >> 16) And &HFF) - ((p >> 16) And &HFF), 2)
                If d < dBest Then dBest = d : iBest = i
            Next
            Return iBest
        End Function
    End Class

    ''' <summary>A facet with Color and ColorIndex kept in step.</summary>
    Public MustInherit Class ColoredFacet
        Inherits StandInFacet

        Public Property Color As Object
            Get
                Return GetF("Color")
            End Get
            Set(ByVal value As Object)
                SetF("Color", CDbl(value))
                SetF("ColorIndex", Palette.IndexOf(CDbl(value)))
                Touched()
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return GetF("ColorIndex")
            End Get
            Set(ByVal value As Object)
                Dim i As Integer = CInt(value)
                SetF("ColorIndex", i)
                ' Any index is stored here. One outside 1–56, including xlColorIndexNone, leaves
                ' Color as Nothing. Excel rejects other out-of-range indices, and for a fill with
                ' no colour its Interior.Color gives white (16777215), not Nothing.
                If i >= 1 AndAlso i <= 56 Then SetF("Color", Palette.ColorOf(i)) Else SetF("Color", Nothing)
                Touched()
            End Set
        End Property

        Public Property TintAndShade As Object
            Get
                Return GetF("TintAndShade")
            End Get
            Set(ByVal value As Object)
                ' The value is only stored, and Color and ColorIndex stay as they were. In Excel,
                ' a tint or shade lightens or darkens the resulting colour.
                SetF("TintAndShade", CDbl(value))
            End Set
        End Property

        Public Property ThemeColor As Object
            Get
                Return GetF("ThemeColor")
            End Get
            Set(ByVal value As Object)
                SetF("ThemeColor", CInt(value))
                ' The colour is the theme's colour of that index (1 dark 1 … 5 accent 1 …).
                Dim oBook As _Workbook = Target.Up(Of _Workbook)()
                If oBook IsNot Nothing Then
                    Dim dColor As Double = oBook.Theme.ThemeColorScheme.Colors(CType(CInt(value), Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB
                    SetF("Color", dColor)
                    SetF("ColorIndex", Palette.IndexOf(dColor))
                End If
                Touched()
            End Set
        End Property

        Friend Overridable Sub Touched()
        End Sub
    End Class

    Public Class Font
        Inherits ColoredFacet

        Public Property Name As Object
            Get
                Return GetF("Name")
            End Get
            Set(ByVal value As Object)
                SetF("Name", CStr(value))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return GetF("Size")
            End Get
            Set(ByVal value As Object)
                SetF("Size", CDbl(value))
            End Set
        End Property

        Public Property Bold As Object
            Get
                Return GetF("Bold")
            End Get
            Set(ByVal value As Object)
                SetF("Bold", CBool(value))
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return GetF("Italic")
            End Get
            Set(ByVal value As Object)
                SetF("Italic", CBool(value))
            End Set
        End Property

        Public Property Underline As Object
            Get
                Return GetF("Underline")
            End Get
            Set(ByVal value As Object)
                SetF("Underline", CInt(value))
            End Set
        End Property

        Public Property Strikethrough As Object
            Get
                Return GetF("Strikethrough")
            End Get
            Set(ByVal value As Object)
                SetF("Strikethrough", CBool(value))
            End Set
        End Property

        Public Property Subscript As Object
            Get
                Return GetF("Subscript")
            End Get
            Set(ByVal value As Object)
                SetF("Subscript", CBool(value))
            End Set
        End Property

        Public Property Superscript As Object
            Get
                Return GetF("Superscript")
            End Get
            Set(ByVal value As Object)
                SetF("Superscript", CBool(value))
            End Set
        End Property

        ''' <summary>"Regular", "Bold", "Italic" or "Bold Italic".</summary>
        Public Property FontStyle As Object
            Get
                Dim b As Object = Bold, i As Object = Italic
                If TypeOf b Is DBNull OrElse TypeOf i Is DBNull Then Return DBNull.Value
                If CBool(b) AndAlso CBool(i) Then Return "Bold Italic"
                If CBool(b) Then Return "Bold"
                If CBool(i) Then Return "Italic"
                Return "Regular"
            End Get
            Set(ByVal value As Object)
                Dim s As String = CStr(value)
                Bold = s.IndexOf("Bold", StringComparison.OrdinalIgnoreCase) >= 0
                Italic = s.IndexOf("Italic", StringComparison.OrdinalIgnoreCase) >= 0
            End Set
        End Property
    End Class

    Public Class Interior
        Inherits ColoredFacet

        Public Property Pattern As Object
            Get
                Return GetF("Pattern")
            End Get
            Set(ByVal value As Object)
                SetF("Pattern", CInt(value))
            End Set
        End Property

        Public Property PatternColorIndex As Object
            Get
                Return GetF("PatternColorIndex")
            End Get
            Set(ByVal value As Object)
                SetF("PatternColorIndex", CInt(value))
            End Set
        End Property

        ''' <summary>A fill is solid once it has a colour.</summary>
        Friend Overrides Sub Touched()
            ' Any colour makes the pattern xlSolid here, even when another pattern was set before.
            ' Excel keeps an existing pattern other than xlNone when only the colour changes.
            If CInt(If(TryCast(GetF("ColorIndex"), IConvertible), -4142)) = XlColorIndex.xlColorIndexNone AndAlso GetF("ThemeColor") Is Nothing Then
                SetF("Pattern", CInt(Constants.xlNone))
            Else
                SetF("Pattern", CInt(Constants.xlSolid))
            End If
        End Sub
    End Class

    Public Class Border
        Inherits ColoredFacet

        Public Property LineStyle As Object
            Get
                Return If(GetF("LineStyle"), CObj(CInt(Constants.xlNone)))
            End Get
            Set(ByVal value As Object)
                SetF("LineStyle", CInt(value))
                Mirror("LineStyle", CInt(value))
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return If(GetF("Weight"), CObj(CInt(XlBorderWeight.xlThin)))
            End Get
            Set(ByVal value As Object)
                SetF("Weight", CInt(value))
                Mirror("Weight", CInt(value))
            End Set
        End Property

        ''' <summary>An edge never coloured: xlColorIndexNone without a line, xlColorIndexAutomatic with one.</summary>
        Public Shadows Property ColorIndex As Object
            Get
                Dim o As Object = MyBase.ColorIndex
                If o IsNot Nothing AndAlso Not TypeOf o Is DBNull Then Return o
                If o Is Nothing Then Return If(CInt(LineStyle) = Constants.xlNone, CInt(XlColorIndex.xlColorIndexNone), CInt(XlColorIndex.xlColorIndexAutomatic))
                Return o
            End Get
            Set(ByVal value As Object)
                MyBase.ColorIndex = value
            End Set
        End Property

        Friend Overrides Sub Touched()
            Mirror("Color", GetF("Color"))
            Mirror("ColorIndex", GetF("ColorIndex"))
        End Sub

        ''' <summary>Two neighbouring cells share an edge: a cell's right border is the left border of the cell on
        ''' its right, its bottom border the top border of the cell below.</summary>
        Private Sub Mirror(ByVal name As String, ByVal value As Object)
            Dim oRange As Range = TryCast(Target, Range)
            If oRange Is Nothing OrElse TypeOf value Is DBNull Then Return
            Dim m = System.Text.RegularExpressions.Regex.Match(Prefix, "^Borders\.(\d+)\.$")
            If Not m.Success Then Return
            Dim iRow As Integer = 0, iCol As Integer = 0, iOther As Integer
            Select Case CInt(m.Groups(1).Value)
                Case XlBordersIndex.xlEdgeRight : iCol = 1 : iOther = XlBordersIndex.xlEdgeLeft
                Case XlBordersIndex.xlEdgeLeft : iCol = -1 : iOther = XlBordersIndex.xlEdgeRight
                Case XlBordersIndex.xlEdgeBottom : iRow = 1 : iOther = XlBordersIndex.xlEdgeTop
                Case XlBordersIndex.xlEdgeTop : iRow = -1 : iOther = XlBordersIndex.xlEdgeBottom
                ' Inside and diagonal borders are not copied to any cell. In Excel,
                ' xlInsideHorizontal and xlInsideVertical on a range draw the inner edges of its
                ' cells, so those cells' own edge borders change as well; here they stay as they
                ' were.
                Case Else : Return
            End Select
            Dim a = oRange.AreaList(0)
            If a.Row1 + iRow < 1 OrElse a.Col1 + iCol < 1 OrElse a.Row2 + iRow > RangeAddress.MaxRows OrElse a.Col2 + iCol > RangeAddress.MaxColumns Then Return
            Dim oNeighbour As New Range(oRange.Sheet, New RangeArea(a.Row1 + iRow, a.Col1 + iCol, a.Row2 + iRow, a.Col2 + iCol))
            For Each p In oNeighbour.CellPositions()
                oRange.Sheet.GetCell(p.Item1, p.Item2, True).SetP("Borders." & iOther & "." & name, value)
            Next
        End Sub
    End Class

    ''' <summary>The borders of a range; the edges of a range are the cells' own sides on that edge.</summary>
    Public Class Borders
        Implements IEnumerable

        Private ReadOnly pioRange As Range

        Friend Sub New(ByVal range As Range)
            pioRange = range
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As XlBordersIndex) As Border
            Get
                Dim oRange As Range = pioRange
                Dim a = oRange.AreaList(0)
                Select Case Index
                    Case XlBordersIndex.xlEdgeTop : oRange = New Range(oRange.Sheet, New RangeArea(a.Row1, a.Col1, a.Row1, a.Col2))
                    Case XlBordersIndex.xlEdgeBottom : oRange = New Range(oRange.Sheet, New RangeArea(a.Row2, a.Col1, a.Row2, a.Col2))
                    Case XlBordersIndex.xlEdgeLeft : oRange = New Range(oRange.Sheet, New RangeArea(a.Row1, a.Col1, a.Row2, a.Col1))
                    Case XlBordersIndex.xlEdgeRight : oRange = New Range(oRange.Sheet, New RangeArea(a.Row1, a.Col2, a.Row2, a.Col2))
                End Select
                Return StandInFacet.Make(Of Border)(oRange, "Borders." & CInt(Index) & ".")
            End Get
        End Property

        Private Function All() As List(Of Border)
            Return New XlBordersIndex() {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}.Select(Function(i) Item(i)).ToList()
        End Function

        ''' <summary>The four edges together.</summary>
        Public Property LineStyle As Object
            Get
                Dim t = All().Select(Function(b) b.LineStyle).Distinct().ToList()
                Return If(t.Count = 1, t(0), DBNull.Value)
            End Get
            Set(ByVal value As Object)
                ' Only the four outer edges are set here, and the same holds for Color and Weight.
                ' In Excel, setting Range.Borders.LineStyle also draws the inside lines, so a
                ' block of cells gets a full grid.
                All().ForEach(Sub(b) b.LineStyle = value)
            End Set
        End Property

        Public Property Color As Object
            Get
                Dim t = All().Select(Function(b) b.Color).Distinct().ToList()
                Return If(t.Count = 1, t(0), DBNull.Value)
            End Get
            Set(ByVal value As Object)
                All().ForEach(Sub(b) b.Color = value)
            End Set
        End Property

        Public Property Weight As Object
            Get
                Dim t = All().Select(Function(b) b.Weight).Distinct().ToList()
                Return If(t.Count = 1, t(0), DBNull.Value)
            End Get
            Set(ByVal value As Object)
                All().ForEach(Sub(b) b.Weight = value)
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    ''' <summary>Part of a cell's text; its Font is the cell's font (the stand-in formats whole cells).</summary>
    Public Class Characters
        Private ReadOnly pioRange As Range
        Private ReadOnly piStart, piLength As Integer

        Friend Sub New(ByVal range As Range, ByVal start As Integer, ByVal length As Integer)
            pioRange = range : piStart = start : piLength = length
        End Sub

        Public Property Caption As String
            Get
                Dim s As String = CStr(pioRange.Text)
                If piStart > s.Length Then Return ""
                Return If(piLength < 0, s.Substring(piStart - 1), Mid(s, piStart, piLength))
            End Get
            Set(ByVal value As String)
                ' The whole cell value is replaced by the new text. In Excel, only the characters
                ' from Start for Length are replaced and the rest of the cell's text stays.
                pioRange.Value = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Caption
            End Get
            Set(ByVal value As String)
                Caption = value
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return pioRange.Font
            End Get
        End Property
    End Class

    ''' <summary>A cell style; Name is the style's name.</summary>
    Public Class Style
        Inherits StandInFacet

        Public ReadOnly Property Name As String
            Get
                Return CStr(GetF(""))
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return Name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class Comment
        Private ReadOnly pioSheet As Worksheet
        Private ReadOnly pioCell As Cell

        Friend Sub New(ByVal sheet As Worksheet, ByVal cell As Cell)
            pioSheet = sheet : pioCell = cell
        End Sub

        ''' <summary>Reads the text, or writes it (Overwrite False inserts at Start).</summary>
        Public Function Text(Optional ByVal NewText As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Overwrite As Object = Nothing) As String
            If NewText IsNot Nothing Then
                Dim sOld As String = CStr(pioCell.GetP("Comment", ""))
                ' When Start is given but Overwrite is omitted, the whole text is replaced here.
                ' Excel takes an omitted Overwrite as False and inserts the new text at Start.
                If Start IsNot Nothing AndAlso Overwrite IsNot Nothing AndAlso Not CBool(Overwrite) Then
                    pioCell.SetP("Comment", sOld.Insert(Math.Min(CInt(Start) - 1, sOld.Length), CStr(NewText)))
                Else
                    pioCell.SetP("Comment", CStr(NewText))
                End If
                pioSheet.Changed()
            End If
            Return CStr(pioCell.GetP("Comment", ""))
        End Function

        Public Sub Delete()
            pioCell.SetP("Comment", Nothing)
            pioSheet.Changed()
        End Sub

        Public ReadOnly Property Parent As Range
            Get
                Return New Range(pioSheet, New RangeArea(pioCell.Row, pioCell.Column, pioCell.Row, pioCell.Column))
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return CBool(pioCell.GetP("CommentVisible", False))
            End Get
            Set(ByVal value As Boolean)
                pioCell.SetP("CommentVisible", value)
            End Set
        End Property
    End Class

    Public Class Comments
        Implements IEnumerable

        Private ReadOnly pioList As List(Of Comment)

        Friend Sub New(ByVal sheet As _Worksheet)
            ' The list is taken once, when the collection is made. Comments added or deleted later
            ' do not show in it or in Count, whereas Excel's Comments collection follows the
            ' sheet.
            pioList = sheet.CellMap.Values.Where(Function(c) c.GetP("Comment") IsNot Nothing).OrderBy(Function(c) c.Row).ThenBy(Function(c) c.Column).Select(Function(c) New Comment(CType(sheet, Worksheet), c)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Comment
            Get
                Return pioList(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioList.GetEnumerator()
        End Function
    End Class

    Public Class Hyperlink
        Inherits StandInObject

        Public Property Address As String
            Get
                Return CStr(GetP("Address", ""))
            End Get
            Set(ByVal value As String)
                SetP("Address", value)
            End Set
        End Property

        Public Property SubAddress As String
            Get
                Return CStr(GetP("SubAddress", ""))
            End Get
            Set(ByVal value As String)
                SetP("SubAddress", value)
            End Set
        End Property

        Public Property ScreenTip As String
            Get
                Return CStr(GetP("ScreenTip", ""))
            End Get
            Set(ByVal value As String)
                SetP("ScreenTip", value)
            End Set
        End Property

        Public Property TextToDisplay As String
            Get
                Return CStr(GetP("TextToDisplay", ""))
            End Get
            Set(ByVal value As String)
                SetP("TextToDisplay", value)
            End Set
        End Property

        Public Sub Delete()
            Owner.Kids.Remove(Me)
        End Sub
    End Class

    ''' <summary>The hyperlinks of a sheet, or of the cells of a range.</summary>
    Public Class Hyperlinks
        Implements IEnumerable

        Private ReadOnly pioSheet As Worksheet
        Private ReadOnly pioRange As Range

        Friend Sub New(ByVal sheet As Worksheet, ByVal range As Range)
            pioSheet = sheet : pioRange = range
        End Sub

        Private Function List() As List(Of Hyperlink)
            Return pioSheet.KidsOf(Of Hyperlink)().Where(Function(h) pioRange Is Nothing OrElse pioRange.Contains(RangeAddress.ParseCell(CStr(h.GetP("Anchor"))).Item1, RangeAddress.ParseCell(CStr(h.GetP("Anchor"))).Item2)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Hyperlink
            Get
                Return List()(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Anchor As Object, ByVal Address As String, Optional ByVal SubAddress As Object = Nothing, Optional ByVal ScreenTip As Object = Nothing, Optional ByVal TextToDisplay As Object = Nothing) As Object
            Dim oRange As Range = CType(Anchor, Range)
            ' A new link is added even when the anchor cell already has one. Excel keeps one
            ' hyperlink per cell and replaces the old one.
            Dim o As Hyperlink = pioSheet.AddKid(Of Hyperlink)()
            o.SetP("Anchor", RangeAddress.CellName(oRange.Row, oRange.Column))
            o.Address = Address
            If SubAddress IsNot Nothing Then o.SubAddress = CStr(SubAddress)
            If ScreenTip IsNot Nothing Then o.ScreenTip = CStr(ScreenTip)
            ' TextToDisplay is written only into the cell, so the new link's TextToDisplay
            ' property still reads "". When it is omitted, the cell is left as it was, whereas
            ' Excel shows the address in an empty anchor cell.
            If TextToDisplay IsNot Nothing Then oRange.Value = TextToDisplay
            pioSheet.Changed()
            Return o
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Validation
        Inherits StandInFacet

        Public ReadOnly Property Type As Integer
            Get
                Dim o As Object = GetF("Type")
                ' A cell without validation gives xlValidateInputOnly here. Excel raises an error
                ' when Type is read on a cell that has no validation.
                If o Is Nothing OrElse TypeOf o Is DBNull Then Return XlDVType.xlValidateInputOnly
                Return CInt(o)
            End Get
        End Property

        Public ReadOnly Property Formula1 As String
            Get
                Return CStr(If(TryCast(GetF("Formula1"), String), ""))
            End Get
        End Property

        Public Property ErrorMessage As String
            Get
                Return CStr(If(TryCast(GetF("ErrorMessage"), String), ""))
            End Get
            Set(ByVal value As String)
                SetF("ErrorMessage", value)
            End Set
        End Property

        Public Property ErrorTitle As String
            Get
                Return CStr(If(TryCast(GetF("ErrorTitle"), String), ""))
            End Get
            Set(ByVal value As String)
                SetF("ErrorTitle", value)
            End Set
        End Property

        Public Sub Add(ByVal Type As XlDVType, Optional ByVal AlertStyle As Object = Nothing, Optional ByVal [Operator] As Object = Nothing, Optional ByVal Formula1 As Object = Nothing, Optional ByVal Formula2 As Object = Nothing)
            ' AlertStyle, Operator and Formula2 are ignored here, and an existing rule is
            ' overwritten. Excel stores all of them and raises an error when Add is called on
            ' cells that already have validation, so code for Excel calls Delete first.
            SetF("Type", CInt(Type))
            If Formula1 IsNot Nothing Then SetF("Formula1", CStr(Formula1))
        End Sub

        Public Sub Delete()
            For Each s As String In New String() {"Type", "Formula1", "ErrorMessage", "ErrorTitle"}
                SetF(s, Nothing)
            Next
        End Sub
    End Class

    ''' <summary>A conditional format of a range (kept on the range's first cell, for the whole range).</summary>
    Public Class FormatCondition
        Inherits StandInObject

        Public ReadOnly Property Type As Integer
            Get
                Return CInt(GetP("Type", XlFormatConditionType.xlCellValue))
            End Get
        End Property

        Public ReadOnly Property [Operator] As Integer
            Get
                Return CInt(GetP("Operator", XlFormatConditionOperator.xlBetween))
            End Get
        End Property

        Public ReadOnly Property Formula1 As String
            Get
                Return CStr(GetP("Formula1", ""))
            End Get
        End Property

        Public ReadOnly Property Formula2 As String
            Get
                Return CStr(GetP("Formula2", ""))
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return StandInFacet.Make(Of Font)(Me, "Font.")
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return StandInFacet.Make(Of Interior)(Me, "Interior.")
            End Get
        End Property

        Public ReadOnly Property Borders As Object
            Get
                Return New XlFormatBorders With {.Condition = Me}
            End Get
        End Property

        ''' <summary>A format the condition does not set is Null (DBNull); colours not set are 0.</summary>
        Friend Overrides Function GetP(ByVal key As String, Optional ByVal def As Object = Nothing) As Object
            Dim v As Object = Nothing
            If Props.TryGetValue(key, v) Then Return v
            If key.Contains(".") Then Return If(key.EndsWith(".Color", StringComparison.OrdinalIgnoreCase), CObj(0.0), DBNull.Value)
            Return def
        End Function

        Public Sub Delete()
            Owner.Kids.Remove(Me)
        End Sub
    End Class

    Public Class FormatConditions
        Implements IEnumerable

        Private ReadOnly pioRange As Range

        Friend Sub New(ByVal range As Range)
            pioRange = range
        End Sub

        Private Function List() As List(Of FormatCondition)
            ' A condition is listed only if the top-left cell of one of the range's areas lies in
            ' its AppliesTo. Excel also lists conditions that cover other cells of the range, such
            ' as one on B2 when asked from A1:C3.
            Return pioRange.Sheet.KidsOf(Of FormatCondition)().Where(Function(f)
                                                                         Dim a = RangeAddress.ParseArea(CStr(f.GetP("AppliesTo")))
                                                                         Return pioRange.AreaList.Any(Function(x) a.Value.Contains(x.Row1, x.Col1))
                                                                     End Function).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return List()(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Type As XlFormatConditionType, Optional ByVal [Operator] As Object = Nothing, Optional ByVal Formula1 As Object = Nothing, Optional ByVal Formula2 As Object = Nothing) As Object
            Dim o As FormatCondition = pioRange.Sheet.AddKid(Of FormatCondition)()
            o.SetP("AppliesTo", pioRange.Address(False, False))
            o.SetP("Type", CInt(Type))
            If [Operator] IsNot Nothing Then o.SetP("Operator", CInt([Operator]))
            If Formula1 IsNot Nothing Then o.SetP("Formula1", CStr(Formula1))
            If Formula2 IsNot Nothing Then o.SetP("Formula2", CStr(Formula2))
            pioRange.Sheet.Changed()
            Return o
        End Function

        Public Sub Delete()
            For Each o In List()
                o.Delete()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    ''' <summary>A defined name of a workbook.</summary>
    Public Class Name
        Inherits StandInObject

        Public Property Name As String
            Get
                Return CStr(GetP("Name", ""))
            End Get
            Set(ByVal value As String)
                SetP("Name", value)
            End Set
        End Property

        Public Property RefersTo As Object
            Get
                Return GetP("RefersTo", "")
            End Get
            Set(ByVal value As Object)
                SetP("RefersTo", value)
            End Set
        End Property

        Public ReadOnly Property RefersToRange As Range
            Get
                Dim oBook As _Workbook = Up(Of _Workbook)()
                ' The range is always taken on the workbook's first worksheet, whatever sheet
                ' RefersTo names. Excel resolves the reference on the sheet it names.
                Return New Range(CType(oBook.AllSheets.OfType(Of Worksheet).First(), Worksheet), CStr(RefersTo))
            End Get
        End Property

        Public Sub Delete()
            Owner.Kids.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return CStr(RefersTo)
        End Function
    End Class

    Public Class Names
        Implements IEnumerable

        Private ReadOnly pioBook As _Workbook

        Friend Sub New(ByVal book As _Workbook)
            pioBook = book
        End Sub

        Friend Function Find(ByVal name As String) As Name
            Return pioBook.KidsOf(Of Name)().FirstOrDefault(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pioBook.KidsOf(Of Name)().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object, Optional ByVal IndexLocal As Object = Nothing, Optional ByVal RefersTo As Object = Nothing) As Name
            Get
                If TypeOf Index Is String Then
                    Dim o = Find(CStr(Index))
                    If o Is Nothing Then Throw New COMException("No name " & CStr(Index))
                    Return o
                End If
                Return pioBook.KidsOf(Of Name)()(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal RefersTo As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal MacroType As Object = Nothing, Optional ByVal ShortcutKey As Object = Nothing, Optional ByVal Category As Object = Nothing, Optional ByVal NameLocal As Object = Nothing, Optional ByVal RefersToLocal As Object = Nothing) As Name
            Dim o As Name = Find(CStr(Name))
            If o Is Nothing Then o = pioBook.AddKid(Of Name)()
            o.Name = CStr(Name)
            ' The sheet name is joined without quotes. Excel quotes a sheet name that needs them,
            ' as in 'My Sheet'!$A$1.
            Dim sRef As String = If(TypeOf RefersTo Is Range, "=" & CType(RefersTo, Range).Sheet.Name & "!" & CType(RefersTo, Range).Address(), CStr(If(RefersTo, RefersToLocal)))
            o.RefersTo = sRef
            pioBook.Changed()
            Return o
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pioBook.KidsOf(Of Name)().GetEnumerator()
        End Function
    End Class

    Public Class PageSetup
        Inherits StandInFacet

        Private Function S(ByVal name As String) As String
            Return CStr(If(GetF(name), ""))
        End Function

        Public Property Orientation As XlPageOrientation
            Get
                Return CType(If(GetF("Orientation"), XlPageOrientation.xlPortrait), XlPageOrientation)
            End Get
            Set(ByVal value As XlPageOrientation)
                SetF("Orientation", CInt(value))
            End Set
        End Property

        Public Property PrintArea As String
            Get
                Return S("PrintArea")
            End Get
            Set(ByVal value As String)
                SetF("PrintArea", value)
            End Set
        End Property

        Public Property PrintTitleRows As String
            Get
                Return S("PrintTitleRows")
            End Get
            Set(ByVal value As String)
                SetF("PrintTitleRows", value)
            End Set
        End Property

        Public Property PrintTitleColumns As String
            Get
                Return S("PrintTitleColumns")
            End Get
            Set(ByVal value As String)
                SetF("PrintTitleColumns", value)
            End Set
        End Property

        Public Property CenterHorizontally As Boolean
            Get
                Return CBool(If(GetF("CenterHorizontally"), False))
            End Get
            Set(ByVal value As Boolean)
                SetF("CenterHorizontally", value)
            End Set
        End Property

        Public Property LeftHeader As String
            Get
                Return S("LeftHeader")
            End Get
            Set(ByVal value As String)
                SetF("LeftHeader", value)
            End Set
        End Property

        Public Property CenterHeader As String
            Get
                Return S("CenterHeader")
            End Get
            Set(ByVal value As String)
                SetF("CenterHeader", value)
            End Set
        End Property

        Public Property RightHeader As String
            Get
                Return S("RightHeader")
            End Get
            Set(ByVal value As String)
                SetF("RightHeader", value)
            End Set
        End Property

        Public Property LeftFooter As String
            Get
                Return S("LeftFooter")
            End Get
            Set(ByVal value As String)
                SetF("LeftFooter", value)
            End Set
        End Property

        Public Property CenterFooter As String
            Get
                Return S("CenterFooter")
            End Get
            Set(ByVal value As String)
                SetF("CenterFooter", value)
            End Set
        End Property

        Public Property RightFooter As String
            Get
                Return S("RightFooter")
            End Get
            Set(ByVal value As String)
                SetF("RightFooter", value)
            End Set
        End Property
    End Class

    Public Class Tab
        Inherits StandInFacet

        Public Property ColorIndex As Object
            Get
                Return If(GetF("ColorIndex"), CObj(CInt(XlColorIndex.xlColorIndexNone)))
            End Get
            Set(ByVal value As Object)
                ' Only the index is stored here, and Color keeps its old value. In Excel, setting
                ' Tab.ColorIndex also changes Tab.Color.
                SetF("ColorIndex", CInt(value))
            End Set
        End Property

        Public Property Color As Object
            Get
                Return If(GetF("Color"), CObj(False))
            End Get
            Set(ByVal value As Object)
                SetF("Color", CDbl(value))
                SetF("ColorIndex", Palette.IndexOf(CDbl(value)))
            End Set
        End Property
    End Class

    Public Class Outline
        Inherits StandInFacet

        Public Property SummaryRow As XlSummaryRow
            Get
                Return CType(If(GetF("SummaryRow"), XlSummaryRow.xlSummaryBelow), XlSummaryRow)
            End Get
            Set(ByVal value As XlSummaryRow)
                SetF("SummaryRow", CInt(value))
            End Set
        End Property

        ''' <summary>Shows rows up to the level: deeper rows are hidden.</summary>
        Public Function ShowLevels(Optional ByVal RowLevels As Object = Nothing, Optional ByVal ColumnLevels As Object = Nothing) As Object
            ' ColumnLevels is ignored, so column outline levels never change here, unlike Excel. A
            ' call that passes only ColumnLevels does nothing.
            If RowLevels Is Nothing Then Return True
            Dim oSheet As _Worksheet = CType(Target, _Worksheet)
            For Each k In oSheet.Props.Keys.Where(Function(s) s.StartsWith("OutlineLevel.", StringComparison.OrdinalIgnoreCase)).ToList()
                Dim r As Integer = CInt(k.Substring(13))
                oSheet.SetP("RowHidden." & r, If(CInt(oSheet.Props(k)) > CInt(RowLevels), CObj(True), Nothing))
            Next
            Return True
        End Function
    End Class

End Namespace

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>The four edges of a conditional format.</summary>
    Public Class XlFormatBorders
        Implements IEnumerable

        Friend Condition As FormatCondition

        Default Public ReadOnly Property Item(ByVal Index As XlBordersIndex) As Border
            Get
                Return StandInFacet.Make(Of Border)(Condition, "Borders." & CInt(Index) & ".")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return 4
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New XlBordersIndex() {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}.Select(Function(i) Item(i)).GetEnumerator()
        End Function
    End Class

End Namespace
