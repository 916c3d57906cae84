' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): a range of cells. Reading a
' setting gives the cells' common value (Nothing when they differ); writing one sets it in every cell.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Excel

    Friend Enum RangeMode
        Cells
        Rows
        Columns
    End Enum

    Public Class Range
        Inherits StandInObject
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly AreaList As New List(Of RangeArea)
        Friend Mode As RangeMode = RangeMode.Cells

        ''' <summary>The settings a cell has until one is written.</summary>
        Friend Shared ReadOnly Defaults As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"NumberFormat", "General"}, {"Font.Name", "Calibri"}, {"Font.Size", 11.0}, {"Font.Bold", False}, {"Font.Italic", False},
            {"Font.Underline", CInt(XlUnderlineStyle.xlUnderlineStyleNone)}, {"Font.Strikethrough", False}, {"Font.Subscript", False},
            {"Font.Superscript", False}, {"Font.Color", 0.0}, {"Font.ColorIndex", 1}, {"Interior.Color", 16777215.0},
            {"Interior.ColorIndex", CInt(XlColorIndex.xlColorIndexNone)}, {"Interior.Pattern", CInt(Constants.xlNone)},
            {"Interior.PatternColorIndex", CInt(XlColorIndex.xlColorIndexNone)}, {"Interior.TintAndShade", 0.0}, {"Interior.ThemeColor", 0},
            {"HorizontalAlignment", CInt(Constants.xlGeneral)}, {"VerticalAlignment", CInt(Constants.xlBottom)}, {"Orientation", CInt(Constants.xlHorizontal)},
            {"WrapText", False}, {"Locked", True}, {"FormulaHidden", False}, {"Style", "Normal"}, {"MergeCells", False}, {"HasArray", False}}

        Friend Sub New(ByVal sheet As Worksheet, ByVal area As RangeArea)
            Me.Sheet = sheet
            AreaList.Add(area)
            Owner = sheet
        End Sub

        Friend Sub New(ByVal sheet As Worksheet, ByVal areas As IEnumerable(Of RangeArea))
            Me.Sheet = sheet
            AreaList.AddRange(areas)
            Owner = sheet
        End Sub

        ''' <summary>An address on the sheet: A1 areas separated by commas, a sheet-qualified address or a defined name.</summary>
        Friend Sub New(ByVal sheet As Worksheet, ByVal address As String)
            Me.New(sheet, New List(Of RangeArea))
            Dim s As String = address.Trim()
            If s.StartsWith("=") Then s = s.Substring(1)
            Dim iBang As Integer = s.LastIndexOf("!"c)
            If iBang > 0 Then
                Dim sSheet As String = s.Substring(0, iBang).Trim("'"c)
                Me.Sheet = CType(sheet.Book.Worksheets(sSheet), Worksheet)
                Owner = Me.Sheet
                s = s.Substring(iBang + 1)
            End If
            For Each sPart As String In s.Split(","c)
                Dim a = RangeAddress.ParseArea(sPart)
                If a.HasValue Then
                    AreaList.Add(a.Value)
                Else
                    Dim oName As Name = sheet.Book.Names.Find(sPart.Trim())
                    If oName Is Nothing Then Throw New COMException("Exception from HRESULT: 0x800A03EC (no range '" & address & "')")
                    Dim oTarget As New Range(sheet, CStr(oName.RefersTo))
                    Me.Sheet = oTarget.Sheet
                    Owner = Me.Sheet
                    AreaList.AddRange(oTarget.AreaList)
                End If
            Next
        End Sub

        Private ReadOnly Property First As RangeArea
            Get
                Return AreaList(0)
            End Get
        End Property

        ''' <summary>Every cell of the range, capped at the sheet's used part for whole rows and columns.</summary>
        Friend Iterator Function CellPositions() As IEnumerable(Of Tuple(Of Integer, Integer))
            Dim iMaxRow As Integer = 1, iMaxCol As Integer = 1
            For Each oCell In Sheet.CellMap.Values
                iMaxRow = Math.Max(iMaxRow, oCell.Row)
                iMaxCol = Math.Max(iMaxCol, oCell.Column)
            Next
            For Each a In AreaList
                Dim r2 As Integer = If(a.Row2 = RangeAddress.MaxRows, Math.Max(a.Row1, iMaxRow), a.Row2)
                Dim c2 As Integer = If(a.Col2 = RangeAddress.MaxColumns, Math.Max(a.Col1, iMaxCol), a.Col2)
                For r As Integer = a.Row1 To r2
                    For c As Integer = a.Col1 To c2
                        Yield Tuple.Create(r, c)
                    Next
                Next
            Next
        End Function

        Friend Function Contains(ByVal row As Integer, ByVal col As Integer) As Boolean
            Return AreaList.Any(Function(a) a.Contains(row, col))
        End Function

        Private ReadOnly Property CellCount As Long
            Get
                Return AreaList.Sum(Function(a) a.Count)
            End Get
        End Property

        ''' <summary>A cell setting: the one value all cells share, Nothing (Null) when they differ.</summary>
        Friend Overrides Function GetP(ByVal key As String, Optional ByVal def As Object = Nothing) As Object
            Dim oDefault As Object = def
            If oDefault Is Nothing Then Defaults.TryGetValue(key, oDefault)
            ' Cells are in the body font of the workbook's theme until set.
            If def Is Nothing AndAlso String.Equals(key, "Font.Name", StringComparison.OrdinalIgnoreCase) AndAlso Sheet.Book IsNot Nothing Then oDefault = CStr(Sheet.Book.GetP("Theme.MinorFonts", "Calibri,,")).Split(","c)(0)
            Dim oResult As Object = Nothing
            Dim bFirst As Boolean = True
            Dim lFound As Long = 0
            For Each oCell In Sheet.CellMap.Values
                If Contains(oCell.Row, oCell.Column) Then
                    lFound += 1
                    Dim v As Object = oCell.GetP(key, oDefault)
                    If bFirst Then
                        oResult = v : bFirst = False
                    ElseIf Not SameValue(oResult, v) Then
                        Return DBNull.Value
                    End If
                End If
            Next
            If lFound < CellCount Then
                If bFirst Then Return oDefault
                If Not SameValue(oResult, oDefault) Then Return DBNull.Value
            End If
            Return oResult
        End Function

        Friend Overrides Sub SetP(ByVal key As String, ByVal value As Object)
            For Each p In CellPositions()
                Sheet.GetCell(p.Item1, p.Item2, True).SetP(key, value)
            Next
            Sheet.Changed()
        End Sub

        Private Function Cell(Optional ByVal create As Boolean = False) As Cell
            Return Sheet.GetCell(First.Row1, First.Col1, create)
        End Function

        ' ---- position ----

        Public ReadOnly Property Row As Integer
            Get
                Return First.Row1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return First.Col1
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case Mode
                    Case RangeMode.Rows : Return AreaList.Sum(Function(a) a.Row2 - a.Row1 + 1)
                    Case RangeMode.Columns : Return AreaList.Sum(Function(a) a.Col2 - a.Col1 + 1)
                End Select
                Return CInt(Math.Min(CellCount, Integer.MaxValue))
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        Public ReadOnly Property Address(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing, Optional ByVal ReferenceStyle As Object = Nothing, Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
            Get
                ' Only RowAbsolute and ColumnAbsolute are honoured in this stub, so the address is
                ' always A1 style with no sheet or workbook part; Excel gives R1C1 form for
                ' ReferenceStyle xlR1C1 and adds the book and sheet for External True.
                Dim bRow As Boolean = RowAbsolute Is Nothing OrElse CBool(RowAbsolute)
                Dim bCol As Boolean = ColumnAbsolute Is Nothing OrElse CBool(ColumnAbsolute)
                Return String.Join(",", AreaList.Select(Function(a) RangeAddress.Format(a, bRow, bCol)))
            End Get
        End Property

        Public ReadOnly Property AddressLocal(Optional ByVal RowAbsolute As Object = Nothing, Optional ByVal ColumnAbsolute As Object = Nothing, Optional ByVal ReferenceStyle As Object = Nothing, Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
            Get
                Return Address(RowAbsolute, ColumnAbsolute)
            End Get
        End Property

        ''' <summary>A cell (or with Rows/Columns, a row or column) of the range, counted from its top-left.</summary>
        Default Public Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                If TypeOf RowIndex Is String AndAlso Mode = RangeMode.Columns AndAlso Not CStr(RowIndex).Contains(":") Then RowIndex = CStr(RowIndex) & ":" & CStr(RowIndex)
                If TypeOf RowIndex Is String AndAlso ColumnIndex Is Nothing Then Return New Range(Sheet, CStr(RowIndex)) With {.Mode = Mode}
                Dim i As Integer = CInt(RowIndex)
                Select Case Mode
                    Case RangeMode.Rows
                        Return New Range(Sheet, New RangeArea(First.Row1 + i - 1, First.Col1, First.Row1 + i - 1, First.Col2))
                    Case RangeMode.Columns
                        Dim c As Integer = If(TypeOf RowIndex Is String, RangeAddress.ColumnNumber(CStr(RowIndex)), First.Col1 + i - 1)
                        Return New Range(Sheet, New RangeArea(First.Row1, c, First.Row2, c))
                End Select
                If ColumnIndex Is Nothing Then
                    Dim iWidth As Integer = First.Col2 - First.Col1 + 1
                    Return New Range(Sheet, New RangeArea(First.Row1 + (i - 1) \ iWidth, First.Col1 + (i - 1) Mod iWidth, First.Row1 + (i - 1) \ iWidth, First.Col1 + (i - 1) Mod iWidth))
                End If
                Dim c2 As Integer = If(TypeOf ColumnIndex Is String, RangeAddress.ColumnNumber(CStr(ColumnIndex)), First.Col1 + CInt(ColumnIndex) - 1)
                Return New Range(Sheet, New RangeArea(First.Row1 + i - 1, c2, First.Row1 + i - 1, c2))
            End Get
            Set(ByVal value As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, AreaList)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, AreaList) With {.Mode = RangeMode.Rows}
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, AreaList) With {.Mode = RangeMode.Columns}
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, AreaList.Select(Function(a) New RangeArea(a.Row1, 1, a.Row2, RangeAddress.MaxColumns))) With {.Mode = RangeMode.Rows}
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, AreaList.Select(Function(a) New RangeArea(1, a.Col1, RangeAddress.MaxRows, a.Col2))) With {.Mode = RangeMode.Columns}
            End Get
        End Property

        Public ReadOnly Property Offset(Optional ByVal RowOffset As Object = Nothing, Optional ByVal ColumnOffset As Object = Nothing) As Range
            Get
                Dim r As Integer = If(RowOffset Is Nothing, 0, CInt(RowOffset)), c As Integer = If(ColumnOffset Is Nothing, 0, CInt(ColumnOffset))
                ' This stub does not check the shifted areas against the sheet's edges, so an
                ' offset above row 1 or left of column A gives an area with row or column numbers
                ' below 1, where Excel raises an error.
                Return New Range(Sheet, AreaList.Select(Function(a) New RangeArea(a.Row1 + r, a.Col1 + c, a.Row2 + r, a.Col2 + c)))
            End Get
        End Property

        Public ReadOnly Property Resize(Optional ByVal RowSize As Object = Nothing, Optional ByVal ColumnSize As Object = Nothing) As Range
            Get
                Dim a = First
                Dim r As Integer = If(RowSize Is Nothing, a.Row2 - a.Row1 + 1, CInt(RowSize)), c As Integer = If(ColumnSize Is Nothing, a.Col2 - a.Col1 + 1, CInt(ColumnSize))
                Return New Range(Sheet, New RangeArea(a.Row1, a.Col1, a.Row1 + r - 1, a.Col1 + c - 1))
            End Get
        End Property

        Public ReadOnly Property Areas As Object
            Get
                ' A zero-based List is returned here, so Areas(1) gives the second area; Excel's
                ' Areas collection counts from 1.
                Return AreaList.Select(Function(a) New Range(Sheet, a)).ToList()
            End Get
        End Property

        Public ReadOnly Property MergeArea As Range
            Get
                Dim a = Sheet.MergeAreaOf(Row, Column)
                If a.HasValue Then Return New Range(Sheet, a.Value)
                Return New Range(Sheet, New RangeArea(Row, Column, Row, Column))
            End Get
        End Property

        Public Property MergeCells As Object
            Get
                ' A range that is partly merged reads False in this stub, where Excel gives Null
                ' for mixed merge states.
                Dim a = Sheet.MergeAreaOf(Row, Column)
                Return a.HasValue AndAlso AreaList.All(Function(x) a.Value.Contains(x.Row1, x.Col1) AndAlso a.Value.Contains(x.Row2, x.Col2))
            End Get
            Set(ByVal value As Object)
                If CBool(value) Then Merge() Else UnMerge()
            End Set
        End Property

        ''' <summary>
        ''' Across is ignored, so each area becomes one merged block; in Excel, Across True merges
        ''' each row of the range separately.
        ''' </summary>
        Public Sub Merge(Optional ByVal Across As Object = Nothing)
            For Each a In AreaList
                Sheet.Merge(a)
            Next
        End Sub

        Public Sub UnMerge()
            For Each a In AreaList
                Sheet.UnMerge(a)
            Next
        End Sub

        ' ---- contents ----

        ''' <summary>The cell's value (a formula's result); for several cells an array from (1, 1).</summary>
        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
            Get
                ' RangeValueDataType is ignored here, so the XML forms Excel returns for
                ' xlRangeValueXMLSpreadsheet or xlRangeValueMSPersistXML are never produced.
                Return Values(True)
            End Get
            Set(ByVal value As Object)
                WriteValues(value)
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return Values(False)
            End Get
            Set(ByVal value As Object)
                WriteValues(value)
            End Set
        End Property

        Public Property _Default(Optional ByVal RowIndex As Object = Nothing, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                If RowIndex IsNot Nothing Then Return CType(Item(RowIndex, ColumnIndex), Range).Value
                Return Value
            End Get
            Set(ByVal value As Object)
                If RowIndex IsNot Nothing Then CType(Item(RowIndex, ColumnIndex), Range).Value = value Else Me.Value = value
            End Set
        End Property

        Private Function Values(ByVal asDates As Boolean) As Object
            If CellCount = 1 Then Return CellValue(Row, Column, asDates)
            Dim a = First
            ' Reading a larger range in this stub stops at 10,000 rows and 1,000 columns, and only
            ' the first area is read; Excel returns the whole first area.
            Dim r2 As Integer = Math.Min(a.Row2, a.Row1 + 9999), c2 As Integer = Math.Min(a.Col2, a.Col1 + 999)
            Dim t(,) As Object = CType(Array.CreateInstance(GetType(Object), New Integer() {r2 - a.Row1 + 1, c2 - a.Col1 + 1}, New Integer() {1, 1}), Object(,))
            For r As Integer = a.Row1 To r2
                For c As Integer = a.Col1 To c2
                    t(r - a.Row1 + 1, c - a.Col1 + 1) = CellValue(r, c, asDates)
                Next
            Next
            Return t
        End Function

        Friend Function CellValue(ByVal row As Integer, ByVal col As Integer, ByVal asDates As Boolean) As Object
            Dim oCell As Cell = Sheet.GetCell(row, col, False)
            If oCell Is Nothing Then Return Nothing
            Dim v As Object
            Dim sFormula As String = CStr(oCell.GetP("Formula"))
            If sFormula IsNot Nothing Then
                v = FormulaEngine.CellResult(Sheet, sFormula, row, col, CStr(oCell.GetP("ArrayOrigin")))
            Else
                v = oCell.GetP("Value")
            End If
            If asDates AndAlso TypeOf v Is Double AndAlso IsDateFormat(CStr(oCell.GetP("NumberFormat", "General"))) Then Return Date.FromOADate(CDbl(v))
            Return v
        End Function

        Private Sub WriteValues(ByVal value As Object)
            ' A two-dimensional array is written over its own extent from the top-left cell,
            ' whatever the range's size, and any other array goes into each cell as a single
            ' value; Excel fills the range itself, truncates a larger array, puts #N/A in surplus
            ' cells and spreads a one-dimensional array along a row.
            If TypeOf value Is Array AndAlso CType(value, Array).Rank = 2 Then
                Dim t As Array = CType(value, Array)
                For i As Integer = 0 To t.GetLength(0) - 1
                    For j As Integer = 0 To t.GetLength(1) - 1
                        WriteCell(First.Row1 + i, First.Col1 + j, t.GetValue(i + t.GetLowerBound(0), j + t.GetLowerBound(1)))
                    Next
                Next
            Else
                For Each p In CellPositions()
                    WriteCell(p.Item1, p.Item2, value)
                Next
            End If
            Sheet.Changed()
        End Sub

        ''' <summary>Writes what a person types or a program sets: "=…" is a formula, numeric text a number (unless
        ''' the cell is formatted as text), a date a date serial.</summary>
        Friend Sub WriteCell(ByVal row As Integer, ByVal col As Integer, ByVal value As Object)
            Dim oCell As Cell = Sheet.GetCell(row, col, True)
            Dim oBook = Sheet.Up(Of _Workbook)()
            If oBook IsNot Nothing Then oBook.TrackChange(Sheet.Name, RangeAddress.CellName(row, col), value)
            oCell.SetP("Formula", Nothing)
            oCell.SetP("HasArray", Nothing)
            oCell.SetP("ArrayOrigin", Nothing)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                oCell.SetP("Value", Nothing)
                Return
            End If
            Dim sFormat As String = CStr(oCell.GetP("NumberFormat", "General"))
            If TypeOf value Is Date Then
                oCell.SetP("Value", CDate(value).ToOADate())
                If sFormat = "General" Then oCell.SetP("NumberFormat", If(CDate(value).TimeOfDay.Ticks = 0, "m/d/yyyy", "m/d/yyyy h:mm"))
            ElseIf TypeOf value Is String Then
                Dim s As String = CStr(value)
                Dim d As Double
                If sFormat = "@" Then
                    oCell.SetP("Value", s)
                ElseIf s.StartsWith("'") Then
                    ' A leading apostrophe keeps what follows as text; it is not part of the value.
                    oCell.SetP("Value", s.Substring(1))
                ElseIf s.StartsWith("=") AndAlso s.Length > 1 Then
                    oCell.SetP("Formula", s)
                    ' A formula that starts with a date function gets a date format, as typing it does.
                    Dim m = System.Text.RegularExpressions.Regex.Match(s, "^=\s*(TODAY|NOW|DATE)\(", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If m.Success AndAlso sFormat = "General" Then oCell.SetP("NumberFormat", If(m.Groups(1).Value.ToUpperInvariant() = "NOW", "m/d/yyyy h:mm", "m/d/yyyy"))
                ElseIf Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then
                    oCell.SetP("Value", d)
                Else
                    oCell.SetP("Value", s)
                End If
            ElseIf IsNumericValue(value) Then
                oCell.SetP("Value", Convert.ToDouble(value))
            Else
                oCell.SetP("Value", value)
            End If
        End Sub

        Public Property Formula As Object
            Get
                ' Only the top-left cell's formula is returned, even for several cells; Excel
                ' returns an array of formulas for a multi-cell range.
                Return FormulaOf(Function(f, r, c) f)
            End Get
            Set(ByVal value As Object)
                WriteValues(value)
            End Set
        End Property

        Public Property FormulaLocal As Object
            Get
                Return Formula
            End Get
            Set(ByVal value As Object)
                Formula = value
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                Return FormulaOf(Function(f, r, c) RangeAddress.ToR1C1(f, r, c))
            End Get
            Set(ByVal value As Object)
                For Each p In CellPositions()
                    Dim s As String = CStr(value)
                    WriteCell(p.Item1, p.Item2, If(s.StartsWith("="), RangeAddress.FromR1C1(s, p.Item1, p.Item2), value))
                Next
                Sheet.Changed()
            End Set
        End Property

        ''' <summary>An array formula entered in every cell of the range.</summary>
        Public Property FormulaArray As Object
            Get
                Return Formula
            End Get
            Set(ByVal value As Object)
                WriteValues(value)
                SetP("HasArray", True)
                SetP("ArrayOrigin", RangeAddress.CellName(Row, Column))
            End Set
        End Property

        Private Function FormulaOf(ByVal map As Func(Of String, Integer, Integer, String)) As Object
            Dim oCell As Cell = Cell()
            If oCell Is Nothing Then Return ""
            Dim sFormula As String = CStr(oCell.GetP("Formula"))
            If sFormula IsNot Nothing Then Return map(sFormula, Row, Column)
            Dim v As Object = oCell.GetP("Value")
            If v Is Nothing Then Return ""
            If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
            Return CStr(v)
        End Function

        Public ReadOnly Property HasFormula As Object
            Get
                Dim bAny As Boolean = False, bAll As Boolean = True
                For Each p In CellPositions()
                    Dim oCell As Cell = Sheet.GetCell(p.Item1, p.Item2, False)
                    If oCell IsNot Nothing AndAlso oCell.GetP("Formula") IsNot Nothing Then bAny = True Else bAll = False
                Next
                If bAny AndAlso Not bAll Then Return DBNull.Value
                Return bAny
            End Get
        End Property

        Public ReadOnly Property HasArray As Object
            Get
                Return GetP("HasArray")
            End Get
        End Property

        ''' <summary>The value as the cell shows it, formatted by its number format.</summary>
        Public ReadOnly Property Text As Object
            Get
                ' The text of the top-left cell is returned even for several cells, and it is
                ' never shown as "####"; Excel gives Null when the cells' texts differ and "####"
                ' when a number does not fit the column.
                Dim v As Object = CellValue(Row, Column, False)
                Return FormatValue(v, CStr(GetP("NumberFormat")))
            End Get
        End Property

        Friend Shared Function IsDateFormat(ByVal format As String) As Boolean
            If format Is Nothing OrElse format = "General" OrElse format = "@" Then Return False
            Dim s As String = System.Text.RegularExpressions.Regex.Replace(format, "\[[^\]]*\]|""[^""]*""", "")
            Return s.IndexOfAny("dDyY".ToCharArray()) >= 0
        End Function

        ''' <summary>A date or a time format (a time alone, "h:mm", gives its value as a number, not a Date).</summary>
        Friend Shared Function IsDateTimeFormat(ByVal format As String) As Boolean
            If format Is Nothing OrElse format = "General" OrElse format = "@" Then Return False
            Dim s As String = System.Text.RegularExpressions.Regex.Replace(format, "\[[^\]]*\]|""[^""]*""", "")
            Return IsDateFormat(format) OrElse (s.IndexOfAny("hH".ToCharArray()) >= 0 AndAlso s.Contains(":"))
        End Function

        Friend Shared Function FormatValue(ByVal v As Object, ByVal format As String) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Integer AndAlso FormulaEngine.ErrorText(CInt(v)) IsNot Nothing Then Return FormulaEngine.ErrorText(CInt(v))
            If Not TypeOf v Is Double Then Return CStr(v)
            Dim d As Double = CDbl(v)
            If format Is Nothing OrElse format = "General" OrElse format = "@" Then Return d.ToString("G10", CultureInfo.CurrentCulture)
            Dim sFormat As String = System.Text.RegularExpressions.Regex.Replace(format, "\[[^\]]*\]", "")
            If IsDateTimeFormat(format) Then
                ' Excel's m is a month except beside h or s, where it is minutes.
                Dim sNet As String = System.Text.RegularExpressions.Regex.Replace(sFormat, "(?<![hH][:]?)m+(?![:]?s)", Function(m) m.Value.ToUpperInvariant())
                sNet = sNet.Replace("yyyy", "yyyy").Replace("AM/PM", "tt")
                Return Date.FromOADate(d).ToString(sNet, CultureInfo.CurrentCulture)
            End If
            Return d.ToString(sFormat.Replace("\", ""), CultureInfo.CurrentCulture)
        End Function

        Public Property NumberFormat As Object
            Get
                Return GetP("NumberFormat")
            End Get
            Set(ByVal value As Object)
                SetP("NumberFormat", value)
            End Set
        End Property

        Public Property NumberFormatLocal As Object
            Get
                Return NumberFormat
            End Get
            Set(ByVal value As Object)
                NumberFormat = value
            End Set
        End Property

        Public Sub ClearContents()
            WriteValues(Nothing)
        End Sub

        Public Sub Clear()
            For Each p In CellPositions().ToList()
                Dim oCell = Sheet.GetCell(p.Item1, p.Item2, False)
                If oCell IsNot Nothing Then Sheet.RemoveCell(oCell)
            Next
            Sheet.Changed()
        End Sub

        ''' <summary>Removes the cells; the cells below move up (xlShiftUp) or those on the right move left.</summary>
        Public Sub Delete(Optional ByVal Shift As Object = Nothing)
            Dim a = First
            ' With no Shift this stub moves cells up unless the range spans whole rows, so whole
            ' columns deleted without Shift leave the cells to their right in place; Excel chooses
            ' the direction from the range's shape and shifts left for whole columns. Only the
            ' first area is shifted, although Clear empties every area.
            Dim bUp As Boolean = Shift Is Nothing OrElse CInt(Shift) = XlDeleteShiftDirection.xlShiftUp OrElse (a.Col1 = 1 AndAlso a.Col2 = RangeAddress.MaxColumns)
            Clear()
            ' Formulas that refer to moved or deleted cells keep their old text here; Excel
            ' rewrites them to follow the cells, or to #REF! when their target is gone. Names are
            ' adjusted only when they lie wholly inside the deleted block or wholly in the strip
            ' that moves.
            For Each oCell In Sheet.CellMap.Values.ToList()
                If bUp AndAlso oCell.Row > a.Row2 AndAlso oCell.Column >= a.Col1 AndAlso oCell.Column <= a.Col2 Then
                    Sheet.MoveCell(oCell, oCell.Row - (a.Row2 - a.Row1 + 1), oCell.Column)
                ElseIf Not bUp AndAlso oCell.Column > a.Col2 AndAlso oCell.Row >= a.Row1 AndAlso oCell.Row <= a.Row2 Then
                    Sheet.MoveCell(oCell, oCell.Row, oCell.Column - (a.Col2 - a.Col1 + 1))
                End If
            Next
            ' Names: one of deleted cells only refers to #REF!; one of cells that moved follows them.
            Dim oBook = Sheet.Up(Of _Workbook)()
            If oBook IsNot Nothing Then
                For Each oName In oBook.KidsOf(Of Name)()
                    Dim m = System.Text.RegularExpressions.Regex.Match(CStr(oName.RefersTo), "^=(?:'?([^'!]+)'?!)?(.+)$")
                    If Not m.Success OrElse Not (m.Groups(1).Value = "" OrElse String.Equals(m.Groups(1).Value, Sheet.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    Dim n = RangeAddress.ParseArea(m.Groups(2).Value)
                    If Not n.HasValue Then Continue For
                    Dim sSheet As String = Sheet.Name
                    If sSheet.Contains(" ") Then sSheet = "'" & sSheet & "'"
                    If a.Contains(n.Value.Row1, n.Value.Col1) AndAlso a.Contains(n.Value.Row2, n.Value.Col2) Then
                        oName.RefersTo = "=" & sSheet & "!#REF!"
                    ElseIf bUp AndAlso n.Value.Row1 > a.Row2 AndAlso n.Value.Col1 >= a.Col1 AndAlso n.Value.Col2 <= a.Col2 Then
                        Dim iBy As Integer = a.Row2 - a.Row1 + 1
                        oName.RefersTo = "=" & sSheet & "!" & RangeAddress.Format(New RangeArea(n.Value.Row1 - iBy, n.Value.Col1, n.Value.Row2 - iBy, n.Value.Col2))
                    ElseIf Not bUp AndAlso n.Value.Col1 > a.Col2 AndAlso n.Value.Row1 >= a.Row1 AndAlso n.Value.Row2 <= a.Row2 Then
                        Dim iBy As Integer = a.Col2 - a.Col1 + 1
                        oName.RefersTo = "=" & sSheet & "!" & RangeAddress.Format(New RangeArea(n.Value.Row1, n.Value.Col1 - iBy, n.Value.Row2, n.Value.Col2 - iBy))
                    End If
                Next
            End If
            Sheet.Changed()
        End Sub

        ''' <summary>Copies values, formulas and formats to the destination, repeated over a larger destination;
        ''' relative references of formulas move with the cells, as a paste does.</summary>
        Public Sub Copy(Optional ByVal Destination As Object = Nothing)
            ' Without a Destination, oDest is Nothing and the next line throws, where Excel copies
            ' the range to the clipboard.
            Dim oDest As Range = CType(Destination, Range)
            Dim a = First, d = oDest.AreaList(0)
            Dim iHeight As Integer = a.Row2 - a.Row1 + 1, iWidth As Integer = a.Col2 - a.Col1 + 1
            Dim iRows As Integer = Math.Max(1, (d.Row2 - d.Row1 + 1) \ iHeight), iCols As Integer = Math.Max(1, (d.Col2 - d.Col1 + 1) \ iWidth)
            Dim tSource = CellPositions().Select(Function(p) Tuple.Create(p, Sheet.GetCell(p.Item1, p.Item2, False))).ToList()
            For ir As Integer = 0 To iRows - 1
                For ic As Integer = 0 To iCols - 1
                    For Each oSource In tSource
                        Dim r As Integer = d.Row1 + ir * iHeight + oSource.Item1.Item1 - a.Row1, c As Integer = d.Col1 + ic * iWidth + oSource.Item1.Item2 - a.Col1
                        Dim oNew = oDest.Sheet.GetCell(r, c, True)
                        For Each kv In oNew.Props.ToList()
                            If kv.Key <> "Ref" Then oNew.Props.Remove(kv.Key)
                        Next
                        If oSource.Item2 IsNot Nothing Then
                            For Each kv In oSource.Item2.Props
                                If kv.Key <> "Ref" Then oNew.Props(kv.Key) = kv.Value
                            Next
                            Dim sFormula As String = CStr(oSource.Item2.GetP("Formula"))
                            If sFormula IsNot Nothing Then oNew.Props("Formula") = RangeAddress.FromR1C1(RangeAddress.ToR1C1(sFormula, oSource.Item1.Item1, oSource.Item1.Item2), r, c)
                        End If
                    Next
                Next
            Next
            oDest.Sheet.Changed()
        End Sub

        ''' <summary>Moves the cells (values, formats, comments) to Destination, leaving empty cells behind; formulas keep
        ''' their references, and names of cells in the range follow them. (Without a destination Excel cuts to the clipboard; the stand-in moves only.)</summary>
        Public Function Cut(Optional ByVal Destination As Object = Nothing) As Object
            ' Formulas in other cells that point into the cut range keep their old references in
            ' this stub, and only names lying wholly inside it follow the cells; Excel updates
            ' both.
            If Destination Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The stand-in cuts only to a destination.")
            Dim oDest As Range = CType(Destination, Range)
            Dim a = First, d = oDest.AreaList(0)
            Dim tSource = CellPositions().Select(Function(p) Tuple.Create(p, Sheet.GetCell(p.Item1, p.Item2, False))).
                Select(Function(t) Tuple.Create(t.Item1, If(t.Item2 Is Nothing, Nothing, t.Item2.Props.Where(Function(kv) kv.Key <> "Ref").ToList()))).ToList()
            Clear()
            For Each oSource In tSource
                Dim r As Integer = d.Row1 + oSource.Item1.Item1 - a.Row1, c As Integer = d.Col1 + oSource.Item1.Item2 - a.Col1
                Dim oOld = oDest.Sheet.GetCell(r, c, False)
                If oOld IsNot Nothing Then oDest.Sheet.RemoveCell(oOld)
                If oSource.Item2 IsNot Nothing Then
                    Dim oNew = oDest.Sheet.GetCell(r, c, True)
                    For Each kv In oSource.Item2
                        oNew.Props(kv.Key) = kv.Value
                    Next
                End If
            Next
            ' A name that refers to cells inside the moved range follows them.
            Dim oBook = Sheet.Up(Of _Workbook)()
            If oBook IsNot Nothing Then
                For Each oName In oBook.KidsOf(Of Name)()
                    Dim m = System.Text.RegularExpressions.Regex.Match(CStr(oName.RefersTo), "^=(?:'?([^'!]+)'?!)?(.+)$")
                    If Not m.Success OrElse Not (m.Groups(1).Value = "" OrElse String.Equals(m.Groups(1).Value, Sheet.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    Dim n = RangeAddress.ParseArea(m.Groups(2).Value)
                    If Not n.HasValue OrElse Not a.Contains(n.Value.Row1, n.Value.Col1) OrElse Not a.Contains(n.Value.Row2, n.Value.Col2) Then Continue For
                    Dim oMoved As New RangeArea(n.Value.Row1 + d.Row1 - a.Row1, n.Value.Col1 + d.Col1 - a.Col1, n.Value.Row2 + d.Row1 - a.Row1, n.Value.Col2 + d.Col1 - a.Col1)
                    Dim sSheet As String = oDest.Sheet.Name
                    If sSheet.Contains(" ") Then sSheet = "'" & sSheet & "'"
                    oName.RefersTo = "=" & sSheet & "!" & RangeAddress.Format(oMoved)
                Next
            End If
            oDest.Sheet.Changed()
            Return True
        End Function

        ''' <summary>Consolidates the source ranges (addresses in R1C1 form, "Sheet1!R2C2:R4C3") into the range: each
        ''' cell gets the function (xlSum: the sum) of the cells at the same place in the sources.</summary>
        Public Function Consolidate(Optional ByVal Sources As Object = Nothing, Optional ByVal [Function] As Object = Nothing, Optional ByVal TopRow As Object = Nothing, Optional ByVal LeftColumn As Object = Nothing, Optional ByVal CreateLinks As Object = Nothing) As Object
            Dim tSources As List(Of String) = CType(Sources, IEnumerable).Cast(Of Object).Select(Function(o) CStr(o)).ToList()
            Sheet.SetP("Consolidation.Sources", String.Join("|", tSources))
            Sheet.SetP("Consolidation.Function", CInt(If([Function], XlConsolidationFunction.xlSum)))
            Sheet.SetP("Consolidation.TopRow", CBool(If(TopRow, False)))
            Sheet.SetP("Consolidation.LeftColumn", CBool(If(LeftColumn, False)))
            Sheet.SetP("Consolidation.CreateLinks", CBool(If(CreateLinks, False)))
            Dim tRanges = tSources.Select(Function(s) New Range(Sheet, RangeAddress.FromR1C1(s, 1, 1))).ToList()
            Dim a = tRanges(0).AreaList(0)
            For r As Integer = 0 To a.Row2 - a.Row1
                For c As Integer = 0 To a.Col2 - a.Col1
                    Dim tValues = tRanges.Select(Function(x) x.CellValue(x.AreaList(0).Row1 + r, x.AreaList(0).Col1 + c, False)).Where(AddressOf IsNumericValue).Select(Function(v) Convert.ToDouble(v)).ToList()
                    Dim dResult As Double
                    ' TopRow, LeftColumn and CreateLinks are only stored, so sources are matched
                    ' by position rather than by labels and no links are made. Any function other
                    ' than the four handled cases, for example xlProduct or xlStDev, is summed
                    ' here, while Excel applies that function.
                    Select Case CInt(If([Function], XlConsolidationFunction.xlSum))
                        Case XlConsolidationFunction.xlMax : dResult = tValues.DefaultIfEmpty(0).Max()
                        Case XlConsolidationFunction.xlMin : dResult = tValues.DefaultIfEmpty(0).Min()
                        Case XlConsolidationFunction.xlCount : dResult = tValues.Count
                        Case XlConsolidationFunction.xlAverage : dResult = tValues.DefaultIfEmpty(0).Average()
                        Case Else : dResult = tValues.Sum()
                    End Select
                    If tValues.Count > 0 Then WriteCell(Row + r, Column + c, dResult)
                Next
            Next
            Return True
        End Function

        ''' <summary>Turns the filter buttons on for the range (or off, with no field), or filters a field (from 1): the
        ''' rows whose cell does not meet the criteria are hidden.</summary>
        Public Function AutoFilter(Optional ByVal Field As Object = Nothing, Optional ByVal Criteria1 As Object = Nothing, Optional ByVal [Operator] As Object = Nothing, Optional ByVal Criteria2 As Object = Nothing, Optional ByVal VisibleDropDown As Object = Nothing) As Object
            If Field Is Nothing Then
                If Sheet.AutoFilterMode Then Sheet.AutoFilterMode = False Else Sheet.SetP("AutoFilter.Range", Address(False, False))
                Return True
            End If
            If Not Sheet.AutoFilterMode Then Sheet.SetP("AutoFilter.Range", Address(False, False))
            Dim sKey As String = "AutoFilter." & CInt(Field) & "."
            Dim tCriteria As Object() = If(TypeOf Criteria1 Is Array, CType(Criteria1, IEnumerable).Cast(Of Object).ToArray(), New Object() {Criteria1})
            Sheet.SetP(sKey & "Criteria1", String.Join(ChrW(1), tCriteria.Select(Function(c) CStr(c))))
            Sheet.SetP(sKey & "Operator", CInt(If([Operator], If(TypeOf Criteria1 Is Array, XlAutoFilterOperator.xlFilterValues, XlAutoFilterOperator.xlAnd))))
            Sheet.SetP(sKey & "Criteria2", If(Criteria2 Is Nothing, Nothing, CObj(CStr(Criteria2))))
            ' Each call judges the rows by this field alone and unhides every row that meets it,
            ' even one that criteria stored for another field would hide; Excel hides a row when
            ' any active field criteria rejects it. VisibleDropDown is ignored.
            Dim a As RangeArea = New Range(Sheet, CStr(Sheet.GetP("AutoFilter.Range"))).AreaList(0)
            Dim iCol As Integer = a.Col1 + CInt(Field) - 1
            For r As Integer = a.Row1 + 1 To a.Row2
                Dim v As Object = CellValue(r, iCol, False)
                Dim bFirst As Boolean = tCriteria.Any(Function(c) FormulaEngine.Matches(v, c))
                Dim bKeep As Boolean = bFirst
                If Criteria2 IsNot Nothing Then
                    Dim bSecond As Boolean = FormulaEngine.Matches(v, Criteria2)
                    bKeep = If(CInt([Operator]) = XlAutoFilterOperator.xlOr, bFirst OrElse bSecond, bFirst AndAlso bSecond)
                End If
                Sheet.SetP("RowHidden." & r, If(bKeep, Nothing, CObj(True)))
            Next
            Return True
        End Function

        ''' <summary>Sorts the rows of the range by the column of Key1 (xlAscending or xlDescending); with Header xlYes
        ''' (1) the first row stays on top. Numbers come before text, empty cells last.</summary>
        Public Function Sort(Optional ByVal Key1 As Object = Nothing, Optional ByVal Order1 As Object = Nothing, Optional ByVal Key2 As Object = Nothing, Optional ByVal Type As Object = Nothing, Optional ByVal Order2 As Object = Nothing, Optional ByVal Key3 As Object = Nothing, Optional ByVal Order3 As Object = Nothing, Optional ByVal Header As Object = Nothing) As Object
            Dim a = First
            ' Only Header 1 counts as a header row, so xlGuess sorts the first row too, where
            ' Excel decides whether it is a header. Key2, Key3, Order2, Order3 and Type are
            ' ignored, so ties keep their original order instead of being sorted by the later
            ' keys.
            Dim iFirst As Integer = a.Row1 + If(Header IsNot Nothing AndAlso CInt(Header) = 1, 1, 0)
            Dim iKey As Integer = If(Key1 Is Nothing, a.Col1, CType(Key1, Range).Column)
            Dim bDown As Boolean = Order1 IsNot Nothing AndAlso CInt(Order1) = XlSortOrder.xlDescending
            Dim tRows As New List(Of Dictionary(Of Integer, Dictionary(Of String, Object)))
            For r As Integer = iFirst To a.Row2
                Dim tRow As New Dictionary(Of Integer, Dictionary(Of String, Object))
                For c As Integer = a.Col1 To a.Col2
                    Dim oCell = Sheet.GetCell(r, c, False)
                    If oCell IsNot Nothing Then
                        tRow(c) = oCell.Props.Where(Function(kv) kv.Key <> "Ref").ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
                        Sheet.RemoveCell(oCell)
                    End If
                Next
                tRows.Add(tRow)
            Next
            Dim fKey As Func(Of Dictionary(Of Integer, Dictionary(Of String, Object)), Object) = Function(t) If(t.ContainsKey(iKey) AndAlso t(iKey).ContainsKey("Value"), t(iKey)("Value"), Nothing)
            Dim tSorted = tRows.Select(Function(t, i) Tuple.Create(t, i)).ToList()
            tSorted.Sort(Function(x, y)
                             Dim vx = fKey(x.Item1), vy = fKey(y.Item1)
                             If vx Is Nothing OrElse vy Is Nothing Then Return If(vx Is Nothing, If(vy Is Nothing, x.Item2.CompareTo(y.Item2), 1), -1)
                             Dim c As Integer
                             If IsNumericValue(vx) <> IsNumericValue(vy) Then
                                 c = If(IsNumericValue(vx), -1, 1)
                             ElseIf IsNumericValue(vx) Then
                                 c = Convert.ToDouble(vx).CompareTo(Convert.ToDouble(vy))
                             Else
                                 c = String.Compare(CStr(vx), CStr(vy), StringComparison.OrdinalIgnoreCase)
                             End If
                             If bDown Then c = -c
                             Return If(c = 0, x.Item2.CompareTo(y.Item2), c)
                         End Function)
            For i As Integer = 0 To tSorted.Count - 1
                For Each kv In tSorted(i).Item1
                    Dim oCell = Sheet.GetCell(iFirst + i, kv.Key, True)
                    For Each p In kv.Value
                        oCell.Props(p.Key) = p.Value
                    Next
                Next
            Next
            Sheet.Changed()
            Return True
        End Function

        ''' <summary>Replaces What by Replacement in the text and formulas of the cells (xlPart: anywhere in them).</summary>
        Public Function Replace(ByVal What As Object, ByVal Replacement As Object, Optional ByVal LookAt As Object = Nothing, Optional ByVal SearchOrder As Object = Nothing, Optional ByVal MatchCase As Object = Nothing, Optional ByVal MatchByte As Object = Nothing, Optional ByVal SearchFormat As Object = Nothing, Optional ByVal ReplaceFormat As Object = Nothing) As Boolean
            Dim sWhat As String = CStr(What), sWith As String = CStr(Replacement)
            Dim bWhole As Boolean = LookAt IsNot Nothing AndAlso CInt(LookAt) = XlLookAt.xlWhole
            Dim eCompare As StringComparison = If(MatchCase IsNot Nothing AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each oCell In Sheet.CellMap.Values.Where(Function(c) Contains(c.Row, c.Column)).ToList()
                Dim sText As String = If(CStr(oCell.GetP("Formula")), FormatValue(oCell.GetP("Value"), "General"))
                If sText = "" OrElse sText.IndexOf(sWhat, eCompare) < 0 Then Continue For
                If bWhole AndAlso Not String.Equals(sText, sWhat, eCompare) Then Continue For
                ' What is matched literally, including any * and ? characters, where Excel treats
                ' these as wildcards. SearchOrder, MatchByte, SearchFormat and ReplaceFormat are
                ' ignored.
                Dim sNew As String = System.Text.RegularExpressions.Regex.Replace(sText, System.Text.RegularExpressions.Regex.Escape(sWhat), sWith.Replace("$", "$$"), If(eCompare = StringComparison.Ordinal, System.Text.RegularExpressions.RegexOptions.None, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                WriteCell(oCell.Row, oCell.Column, sNew)
            Next
            Sheet.Changed()
            Return True
        End Function

        Public Sub Activate()
            Sheet.Activate()
            Sheet.ActiveCellAddress = RangeAddress.CellName(Row, Column)
            Sheet.SelectionAddress = Address(False, False)
            Sheet.SelectedObject = Nothing
        End Sub

        Public Sub [Select]()
            Sheet.Activate()
            Sheet.SelectionAddress = Address(False, False)
            Sheet.ActiveCellAddress = RangeAddress.CellName(Row, Column)
            Sheet.SelectedObject = Nothing
        End Sub

        ''' <summary>The first cell after After (or the range's start) whose value or formula contains (or is) What.</summary>
        Public Function Find(ByVal What As Object, Optional ByVal After As Object = Nothing, Optional ByVal LookIn As Object = Nothing, Optional ByVal LookAt As Object = Nothing, Optional ByVal SearchOrder As Object = Nothing, Optional ByVal SearchDirection As Object = Nothing, Optional ByVal MatchCase As Object = Nothing, Optional ByVal MatchByte As Object = Nothing, Optional ByVal SearchFormat As Object = Nothing) As Range
            ' After, when given, must be a cell of the searched range, as in Excel.
            If TypeOf After Is Range AndAlso Not Contains(CType(After, Range).Row, CType(After, Range).Column) Then Throw New System.Runtime.InteropServices.COMException("Type mismatch")
            Dim sWhat As String = CStr(What)
            Dim bWhole As Boolean = LookAt IsNot Nothing AndAlso CInt(LookAt) = XlLookAt.xlWhole
            Dim bCase As Boolean = MatchCase IsNot Nothing AndAlso CBool(MatchCase)
            Dim bFormulas As Boolean = LookIn Is Nothing OrElse CInt(LookIn) = XlFindLookIn.xlFormulas
            ' The search always starts at the range's top-left cell and runs by rows, whatever
            ' After, SearchOrder and SearchDirection say, and * or ? in What are matched
            ' literally; Excel starts at the cell after After, wraps around and examines the
            ' top-left cell last when After is omitted.
            Dim tCells = Sheet.CellMap.Values.Where(Function(c) Contains(c.Row, c.Column)).OrderBy(Function(c) c.Row).ThenBy(Function(c) c.Column).ToList()
            For Each oCell In tCells
                Dim oText As Object = If(bFormulas AndAlso oCell.GetP("Formula") IsNot Nothing, oCell.GetP("Formula"), FormatValue(CellValue(oCell.Row, oCell.Column, False), "General"))
                ' LookIn xlComments searches the cells' comments.
                If LookIn IsNot Nothing AndAlso CInt(LookIn) = XlFindLookIn.xlComments Then oText = oCell.GetP("Comment", "")
                Dim s As String = CStr(oText)
                Dim bHit As Boolean = If(bWhole, String.Equals(s, sWhat, If(bCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)), s.IndexOf(sWhat, If(bCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) >= 0)
                If bHit Then Return New Range(Sheet, New RangeArea(oCell.Row, oCell.Column, oCell.Row, oCell.Column))
            Next
            Return Nothing
        End Function

        ' ---- formats ----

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

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        ''' <summary>A border around the range (its four edges).</summary>
        Public Function BorderAround(Optional ByVal LineStyle As Object = Nothing, Optional ByVal Weight As XlBorderWeight = XlBorderWeight.xlThin, Optional ByVal ColorIndex As XlColorIndex = XlColorIndex.xlColorIndexAutomatic, Optional ByVal Color As Object = Nothing) As Object
            For Each i As XlBordersIndex In New XlBordersIndex() {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}
                Dim oBorder As Border = Borders(i)
                oBorder.LineStyle = If(LineStyle, CObj(CInt(XlLineStyle.xlContinuous)))
                oBorder.Weight = CInt(Weight)
                If Color IsNot Nothing Then
                    oBorder.Color = Color
                ElseIf ColorIndex <> XlColorIndex.xlColorIndexAutomatic Then
                    oBorder.ColorIndex = CInt(ColorIndex)
                End If
            Next
            Return True
        End Function

        Public ReadOnly Property Characters(Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As Characters
            Get
                Return New Characters(Me, If(Start Is Nothing, 1, CInt(Start)), If(Length Is Nothing, -1, CInt(Length)))
            End Get
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetP("HorizontalAlignment")
            End Get
            Set(ByVal value As Object)
                SetP("HorizontalAlignment", CInt(value))
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return GetP("VerticalAlignment")
            End Get
            Set(ByVal value As Object)
                SetP("VerticalAlignment", CInt(value))
            End Set
        End Property

        Public Property Orientation As Object
            Get
                Return GetP("Orientation")
            End Get
            Set(ByVal value As Object)
                SetP("Orientation", CInt(value))
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return GetP("WrapText")
            End Get
            Set(ByVal value As Object)
                SetP("WrapText", CBool(value))
            End Set
        End Property

        Public Property Locked As Object
            Get
                Return GetP("Locked")
            End Get
            Set(ByVal value As Object)
                SetP("Locked", CBool(value))
            End Set
        End Property

        Public Property FormulaHidden As Object
            Get
                Return GetP("FormulaHidden")
            End Get
            Set(ByVal value As Object)
                SetP("FormulaHidden", CBool(value))
            End Set
        End Property

        ''' <summary>The cell style; reading gives a Style whose Name is the style's name.</summary>
        Public Property Style As Object
            Get
                Return New Style With {.Target = Me, .Prefix = "Style"}
            End Get
            Set(ByVal value As Object)
                SetP("Style", If(TypeOf value Is Style, CType(value, Style).Name, CStr(value)))
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                ' The first column's width is returned even when the range's widths differ, where
                ' Excel gives Null. When a width is set, only the first 1,000 columns of each area
                ' change here, and the same cap of 10,000 rows applies to RowHeight; Excel sets
                ' them all.
                Return Sheet.GetP("ColumnWidth." & Column, 8.43)
            End Get
            Set(ByVal value As Object)
                For Each a In AreaList
                    For c As Integer = a.Col1 To Math.Min(a.Col2, a.Col1 + 999)
                        Sheet.SetP("ColumnWidth." & c, CDbl(value))
                    Next
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Return Sheet.GetP("RowHeight." & Row, 15.0)
            End Get
            Set(ByVal value As Object)
                For Each a In AreaList
                    For r As Integer = a.Row1 To Math.Min(a.Row2, a.Row1 + 9999)
                        Sheet.SetP("RowHeight." & r, CDbl(value))
                    Next
                Next
            End Set
        End Property

        ''' <summary>Whole rows or columns hidden.</summary>
        Public Property Hidden As Object
            Get
                If Mode = RangeMode.Columns OrElse (First.Row1 = 1 AndAlso First.Row2 = RangeAddress.MaxRows) Then Return CBool(Sheet.GetP("ColumnHidden." & Column, False))
                Return CBool(Sheet.GetP("RowHidden." & Row, False))
            End Get
            Set(ByVal value As Object)
                ' Rows are hidden here for any range that does not span all rows, including one
                ' that is only part of a row; Excel accepts Hidden only on entire rows or columns
                ' and raises an error otherwise.
                Dim bColumns As Boolean = Mode = RangeMode.Columns OrElse (First.Row1 = 1 AndAlso First.Row2 = RangeAddress.MaxRows)
                For Each a In AreaList
                    If bColumns Then
                        For c As Integer = a.Col1 To a.Col2
                            Sheet.SetP("ColumnHidden." & c, If(CBool(value), CObj(True), Nothing))
                        Next
                    Else
                        For r As Integer = a.Row1 To a.Row2
                            Sheet.SetP("RowHidden." & r, If(CBool(value), CObj(True), Nothing))
                        Next
                    End If
                Next
            End Set
        End Property

        Public Property OutlineLevel As Object
            Get
                Return CInt(Sheet.GetP("OutlineLevel." & Row, 1))
            End Get
            Set(ByVal value As Object)
                For Each a In AreaList
                    For r As Integer = a.Row1 To Math.Min(a.Row2, a.Row1 + 9999)
                        Sheet.SetP("OutlineLevel." & r, If(CInt(value) = 1, Nothing, CObj(CInt(value))))
                    Next
                Next
            End Set
        End Property

        ''' <summary>Groups the rows (one outline level deeper).</summary>
        Public Function Group(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing, Optional ByVal By As Object = Nothing, Optional ByVal Periods As Object = Nothing) As Object
            ' Only rows of the first area are grouped, even for whole columns; Excel groups
            ' columns when the range spans entire columns and limits outline levels to eight.
            For r As Integer = First.Row1 To First.Row2
                Sheet.SetP("OutlineLevel." & r, CInt(Sheet.GetP("OutlineLevel." & r, 1)) + 1)
            Next
            Return True
        End Function

        Public Function Ungroup() As Object
            For r As Integer = First.Row1 To First.Row2
                Dim i As Integer = CInt(Sheet.GetP("OutlineLevel." & r, 1))
                Sheet.SetP("OutlineLevel." & r, If(i <= 2, Nothing, CObj(i - 1)))
            Next
            Return True
        End Function

        ''' <summary>A manual page break above the row (or left of the column) of the range.</summary>
        Public Property PageBreak As Integer
            Get
                Return CInt(Sheet.GetP("PageBreak." & RangeAddress.CellName(Row, Column), XlPageBreak.xlPageBreakNone))
            End Get
            Set(ByVal value As Integer)
                Sheet.SetP("PageBreak." & RangeAddress.CellName(Row, Column), If(value = XlPageBreak.xlPageBreakNone, Nothing, CObj(value)))
            End Set
        End Property

        ' ---- comments, links, rules ----

        Public ReadOnly Property Comment As Comment
            Get
                Dim oCell As Cell = Cell()
                If oCell Is Nothing OrElse oCell.GetP("Comment") Is Nothing Then Return Nothing
                Return New Comment(Sheet, oCell)
            End Get
        End Property

        Public Function AddComment(Optional ByVal Text As Object = Nothing) As Comment
            Dim oCell As Cell = Cell(True)
            If oCell.GetP("Comment") IsNot Nothing Then Throw New COMException("The cell already has a comment.")
            oCell.SetP("Comment", If(Text Is Nothing, "", CStr(Text)))
            Sheet.Changed()
            Return New Comment(Sheet, oCell)
        End Function

        Public Sub ClearComments()
            SetP("Comment", Nothing)
        End Sub

        ''' <summary>Reads (or with Text, writes) the cell's note.</summary>
        Public Function NoteText(Optional ByVal Text As Object = Nothing, Optional ByVal Start As Object = Nothing, Optional ByVal Length As Object = Nothing) As String
            ' Start and Length are ignored, so the whole note is read or replaced; in Excel they
            ' pick the part of the note that is returned or overwritten.
            If TypeOf Text Is System.Reflection.Missing Then Text = Nothing
            Dim oCell As Cell = Cell(Text IsNot Nothing)
            If Text IsNot Nothing Then
                oCell.SetP("Comment", CStr(Text))
                Sheet.Changed()
            End If
            If oCell Is Nothing Then Return ""
            Return CStr(oCell.GetP("Comment", ""))
        End Function

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(Sheet, Me)
            End Get
        End Property

        Public ReadOnly Property Validation As Validation
            Get
                Return StandInFacet.Make(Of Validation)(Me, "Validation.")
            End Get
        End Property

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Me)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim tItems As New List(Of Range)
            Select Case Mode
                Case RangeMode.Rows
                    For Each a In AreaList
                        For r As Integer = a.Row1 To Math.Min(a.Row2, a.Row1 + 9999)
                            tItems.Add(New Range(Sheet, New RangeArea(r, a.Col1, r, a.Col2)))
                        Next
                    Next
                Case RangeMode.Columns
                    For Each a In AreaList
                        For c As Integer = a.Col1 To Math.Min(a.Col2, a.Col1 + 999)
                            tItems.Add(New Range(Sheet, New RangeArea(a.Row1, c, a.Row2, c)))
                        Next
                    Next
                Case Else
                    For Each p In CellPositions()
                        tItems.Add(New Range(Sheet, New RangeArea(p.Item1, p.Item2, p.Item1, p.Item2)))
                    Next
            End Select
            Return tItems.GetEnumerator()
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim o As Range = TryCast(obj, Range)
            Return o IsNot Nothing AndAlso o.Sheet Is Sheet AndAlso o.Address() = Address()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Address().GetHashCode()
        End Function
    End Class

End Namespace
