' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): sheets and the collection of a
' workbook's sheets. A worksheet keeps its cells (Cell objects) by row and column.
Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>One cell's value, formula and formats; an absent cell has the defaults.</summary>
    Public Class Cell
        Inherits StandInObject

        Friend Row As Integer
        Friend Column As Integer

        Friend Overrides Sub Loaded()
            Dim oRef = RangeAddress.ParseCell(CStr(GetP("Ref")))
            Row = oRef.Item1
            Column = oRef.Item2
        End Sub
    End Class

    Public Class _Worksheet
        Inherits StandInObject

        Friend ReadOnly CellMap As New Dictionary(Of Long, Cell)
        ''' <summary>Merged areas as addresses.</summary>
        Friend SelectedObject As Object

        Friend Shared Function Key(ByVal row As Integer, ByVal column As Integer) As Long
            Return CLng(row) * 100000L + column
        End Function

        Friend Function GetCell(ByVal row As Integer, ByVal column As Integer, ByVal create As Boolean) As Cell
            Dim oCell As Cell = Nothing
            If CellMap.TryGetValue(Key(row, column), oCell) OrElse Not create Then Return oCell
            oCell = AddKid(Of Cell)()
            oCell.Row = row
            oCell.Column = column
            oCell.SetP("Ref", RangeAddress.CellName(row, column))
            CellMap(Key(row, column)) = oCell
            Return oCell
        End Function

        Friend Sub RemoveCell(ByVal oCell As Cell)
            CellMap.Remove(Key(oCell.Row, oCell.Column))
            Kids.Remove(oCell)
        End Sub

        Friend Overrides Sub Loaded()
            For Each oCell In KidsOf(Of Cell)()
                CellMap(Key(oCell.Row, oCell.Column)) = oCell
            Next
        End Sub

        Friend ReadOnly Property Book As _Workbook
            Get
                Return TryCast(Owner, _Workbook)
            End Get
        End Property

        Friend Overrides Sub SetP(ByVal key As String, ByVal value As Object)
            MyBase.SetP(key, value)
            If Book IsNot Nothing Then Book.Changed()
        End Sub

        Friend Sub Changed()
            If Book IsNot Nothing Then Book.Changed()
        End Sub

        Public Property Name As String
            Get
                Return CStr(GetP("Name", ""))
            End Get
            Set(ByVal value As String)
                SetP("Name", value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Book.AllSheets.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Book.Application
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Return CType(GetP("Visible", XlSheetVisibility.xlSheetVisible), XlSheetVisibility)
            End Get
            Set(ByVal value As XlSheetVisibility)
                SetP("Visible", CInt(value))
            End Set
        End Property

        Public Sub Activate()
            Book.Activate()
            Book.ActivateSheet(Me)
        End Sub

        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            ' Replace is ignored here. In Excel, Replace:=False adds the sheet to the current
            ' group of selected sheets instead of replacing that group.
            Activate()
        End Sub

        ''' <summary>
        ''' Delete only removes the sheet here, with no prompt and no check. Excel asks for
        ''' confirmation while DisplayAlerts is on, and it refuses to delete the workbook's last
        ''' visible sheet.
        ''' </summary>
        Public Sub Delete()
            Book.Kids.Remove(Me)
            Book.Changed()
        End Sub

        ''' <summary>Places the sheet before or after another sheet of the same workbook.</summary>
        Public Sub Move(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            ' With neither Before nor After, the sheet is put first in this workbook here (IndexOf
            ' on the missing sheet gives -1, plus 1 gives 0). Excel instead moves the sheet into a
            ' new workbook.
            Book.Kids.Remove(Me)
            If Before IsNot Nothing Then
                Book.Kids.Insert(Book.Kids.IndexOf(CType(Before, StandInObject)), Me)
            Else
                Book.Kids.Insert(Book.Kids.IndexOf(CType(After, StandInObject)) + 1, Me)
            End If
            Book.Changed()
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(CType(Me, Worksheet), New RangeArea(1, 1, RangeAddress.MaxRows, RangeAddress.MaxColumns))
            End Get
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                If TypeOf Cell2 Is System.Reflection.Missing Then Cell2 = Nothing
                Dim oFirst As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), New Range(CType(Me, Worksheet), CStr(Cell1)))
                If Cell2 Is Nothing Then Return oFirst
                Dim oLast As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), New Range(CType(Me, Worksheet), CStr(Cell2)))
                Dim a = oFirst.AreaList(0)
                Dim b = oLast.AreaList(oLast.AreaList.Count - 1)
                Return New Range(CType(Me, Worksheet), New RangeArea(Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row2, b.Row2), Math.Max(a.Col2, b.Col2)))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Dim o = Cells
                o.Mode = RangeMode.Rows
                Return o
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Dim o = Cells
                o.Mode = RangeMode.Columns
                Return o
            End Get
        End Property

        ''' <summary>The range from A1 to the last used row and column.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                ' The used range always starts at A1 in this stub. Excel's used range starts at
                ' the first used row and column, so data that begins at C3 and ends at E9 gives
                ' A1:E9 here but C3:E9 in Excel.
                Dim iRow As Integer = 1, iCol As Integer = 1
                For Each oCell In CellMap.Values
                    iRow = Math.Max(iRow, oCell.Row)
                    iCol = Math.Max(iCol, oCell.Column)
                Next
                Return New Range(CType(Me, Worksheet), New RangeArea(1, 1, iRow, iCol))
            End Get
        End Property

        ''' <summary>Evaluates a formula (without "=") on this sheet.</summary>
        Public Function Evaluate(ByVal Name As Object) As Object
            ' Evaluated as an array formula at A1: a range gives its first value.
            Return FormulaEngine.Evaluate(CType(Me, Worksheet), CStr(Name), 1, 1, 1, 1)
        End Function

        Friend Property ActiveCellAddress As String
            Get
                Return CStr(GetP("ActiveCell", "A1"))
            End Get
            Set(ByVal value As String)
                Props("ActiveCell") = value
            End Set
        End Property

        Friend Property SelectionAddress As String
            Get
                Return CStr(GetP("Selection", ActiveCellAddress))
            End Get
            Set(ByVal value As String)
                Props("Selection") = value
            End Set
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property ChartObjects(Optional ByVal Index As Object = Nothing) As Object
            Get
                Dim o As New ChartObjects(Me)
                If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return o
                Return o.Item(Index)
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(CType(Me, Worksheet), Nothing)
            End Get
        End Property

        Public ReadOnly Property Comments As Comments
            Get
                Return New Comments(Me)
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return StandInFacet.Make(Of PageSetup)(Me, "PageSetup.")
            End Get
        End Property

        Public ReadOnly Property Tab As Tab
            Get
                Return StandInFacet.Make(Of Tab)(Me, "Tab.")
            End Get
        End Property

        Public ReadOnly Property Outline As Outline
            Get
                Return New Outline With {.Target = Me, .Prefix = "Outline."}
            End Get
        End Property

        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(Me)
            End Get
        End Property

        Public ReadOnly Property VPageBreaks As VPageBreaks
            Get
                Return New VPageBreaks(Me)
            End Get
        End Property

        Public ReadOnly Property ListObjects As ListObjects
            Get
                Return New ListObjects(Me)
            End Get
        End Property

        Public ReadOnly Property PivotTables(Optional ByVal Index As Object = Nothing) As Object
            Get
                Dim o As New PivotTables(Me)
                If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return o
                Return o.Item(Index)
            End Get
        End Property

        Public ReadOnly Property QueryTables As QueryTables
            Get
                Return New QueryTables(Me)
            End Get
        End Property

        Public ReadOnly Property Scenarios(Optional ByVal Index As Object = Nothing) As Object
            Get
                Dim o As New Scenarios(Me)
                If Index Is Nothing OrElse TypeOf Index Is System.Reflection.Missing Then Return o
                Return o.Item(Index)
            End Get
        End Property

        Public ReadOnly Property CustomProperties As CustomProperties
            Get
                Return New CustomProperties(Me)
            End Get
        End Property

        Public ReadOnly Property AutoFilter As AutoFilter
            Get
                If Not AutoFilterMode Then Return Nothing
                Return New AutoFilter(Me)
            End Get
        End Property

        Public Property AutoFilterMode As Boolean
            Get
                Return GetP("AutoFilter.Range") IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If Not value Then
                    For Each k In Props.Keys.Where(Function(s) s.StartsWith("AutoFilter.", StringComparison.OrdinalIgnoreCase)).ToList()
                        Props.Remove(k)
                    Next
                    Changed()
                End If
            End Set
        End Property

        ''' <summary>True while a filter hides rows.</summary>
        Public ReadOnly Property FilterMode As Boolean
            Get
                Return Props.Keys.Any(Function(s) s.StartsWith("AutoFilter.", StringComparison.OrdinalIgnoreCase) AndAlso s.EndsWith(".Criteria1", StringComparison.OrdinalIgnoreCase)) OrElse CBool(GetP("FilterMode", False))
            End Get
        End Property

        ''' <summary>
        ''' This stub clears the filter settings without complaint even when nothing is filtered.
        ''' Excel's ShowAllData raises an error when the sheet has no filter applied.
        ''' </summary>
        Public Sub ShowAllData()
            For Each k In Props.Keys.Where(Function(s) s.StartsWith("AutoFilter.", StringComparison.OrdinalIgnoreCase) AndAlso Not s.Equals("AutoFilter.Range", StringComparison.OrdinalIgnoreCase)).ToList()
                Props.Remove(k)
            Next
            SetP("FilterMode", False)
        End Sub

        Public ReadOnly Property ConsolidationFunction As XlConsolidationFunction
            Get
                Return CType(GetP("Consolidation.Function", XlConsolidationFunction.xlSum), XlConsolidationFunction)
            End Get
        End Property

        ''' <summary>Top row, left column and links of the last consolidation: a list from 1.</summary>
        Public ReadOnly Property ConsolidationOptions As Object
            Get
                Return FromOne(New Object() {CBool(GetP("Consolidation.TopRow", False)), CBool(GetP("Consolidation.LeftColumn", False)), CBool(GetP("Consolidation.CreateLinks", False))})
            End Get
        End Property

        Public ReadOnly Property ConsolidationSources As Object
            Get
                Dim s As String = CStr(GetP("Consolidation.Sources", ""))
                If s = "" Then Return Nothing
                Return FromOne(s.Split("|"c))
            End Get
        End Property

        Private Shared Function FromOne(ByVal items As IList) As Array
            Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {items.Count}, New Integer() {1})
            For i As Integer = 0 To items.Count - 1
                a.SetValue(items(i), i + 1)
            Next
            Return a
        End Function

        Private Function MergeList() As List(Of RangeArea)
            Return CStr(GetP("Merges", "")).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) RangeAddress.ParseArea(s).Value).ToList()
        End Function

        Friend Function MergeAreaOf(ByVal row As Integer, ByVal col As Integer) As RangeArea?
            For Each a In MergeList()
                If a.Contains(row, col) Then Return a
            Next
            Return Nothing
        End Function

        Friend Sub Merge(ByVal area As RangeArea)
            If area.Count < 2 Then Return
            Dim tList = MergeList().Where(Function(a) Not (a.Row1 <= area.Row2 AndAlso area.Row1 <= a.Row2 AndAlso a.Col1 <= area.Col2 AndAlso area.Col1 <= a.Col2)).ToList()
            tList.Add(area)
            SetP("Merges", String.Join("|", tList.Select(Function(a) RangeAddress.Format(a, False, False))))
        End Sub

        Friend Sub UnMerge(ByVal area As RangeArea)
            Dim tList = MergeList().Where(Function(a) Not (a.Row1 <= area.Row2 AndAlso area.Row1 <= a.Row2 AndAlso a.Col1 <= area.Col2 AndAlso area.Col1 <= a.Col2)).ToList()
            SetP("Merges", If(tList.Count = 0, Nothing, String.Join("|", tList.Select(Function(a) RangeAddress.Format(a, False, False)))))
        End Sub

        Friend Sub MoveCell(ByVal oCell As Cell, ByVal row As Integer, ByVal col As Integer)
            CellMap.Remove(Key(oCell.Row, oCell.Column))
            oCell.Row = row
            oCell.Column = col
            oCell.Props("Ref") = RangeAddress.CellName(row, col)
            CellMap(Key(row, col)) = oCell
        End Sub

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Book)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Inherits _Worksheet
    End Class

    ''' <summary>The sheets of a workbook (all of them, only the worksheets or only the chart sheets).</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly pioBook As _Workbook
        Private ReadOnly pibWorksheets As Boolean
        Private ReadOnly pibCharts As Boolean

        Friend Sub New(ByVal book As _Workbook, ByVal worksheetsOnly As Boolean, Optional ByVal chartsOnly As Boolean = False)
            pioBook = book
            pibWorksheets = worksheetsOnly
            pibCharts = chartsOnly
        End Sub

        Private Function List() As List(Of StandInObject)
            Return pioBook.AllSheets.Where(Function(s) (Not pibWorksheets OrElse TypeOf s Is Worksheet) AndAlso (Not pibCharts OrElse TypeOf s Is Chart)).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Dim tList = List()
                If TypeOf Index Is String Then
                    Dim o = tList.FirstOrDefault(Function(s) String.Equals(CStr(CallByName(s, "Name", CallType.Get)), CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If o Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                    Return o
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > tList.Count Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                Return tList(i - 1)
            End Get
        End Property

        ''' <summary>Adds a worksheet (or a chart sheet for Type xlChart) before the active sheet, or before/after the one given.</summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            ' Count is ignored, so each call adds exactly one sheet. Excel adds as many sheets as
            ' Count gives.
            Dim oNew As StandInObject
            If Type IsNot Nothing AndAlso CInt(Type) = XlSheetType.xlChart Then
                Dim oChart As New Chart
                oChart.Name = "Chart" & (pioBook.AllSheets.OfType(Of Chart).Count + 1)
                oNew = oChart
            Else
                Dim oSheet As New Worksheet
                Dim iNumber As Integer = pioBook.AllSheets.Count + 1
                While pioBook.AllSheets.Any(Function(s) String.Equals(CStr(CallByName(s, "Name", CallType.Get)), "Sheet" & iNumber, StringComparison.OrdinalIgnoreCase))
                    iNumber += 1
                End While
                oSheet.Props("Name") = "Sheet" & iNumber
                oNew = oSheet
            End If
            oNew.Owner = pioBook
            Dim oRef As StandInObject = If(CType(Before, StandInObject), CType(After, StandInObject))
            If oRef Is Nothing Then oRef = CType(pioBook.ActiveSheet, StandInObject)
            Dim iAt As Integer = If(oRef Is Nothing, pioBook.Kids.Count, pioBook.Kids.IndexOf(oRef) + If(After IsNot Nothing, 1, 0))
            pioBook.Kids.Insert(iAt, oNew)
            pioBook.ActivateSheet(oNew)
            pioBook.Changed()
            Return oNew
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

End Namespace
