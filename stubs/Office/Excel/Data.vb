' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): tables, filters, pivot tables,
' query tables, scenarios, custom views, page breaks, watches and custom properties of a sheet or workbook.
Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>An object whose settings are its own named values (the stand-in's plain form of most data objects).</summary>
    Public MustInherit Class DataObject
        Inherits WorkbookPart

        Public Property Name As String
            Get
                Return CStr(GetP("Name", ""))
            End Get
            Set(ByVal value As String)
                SetP("Name", value)
            End Set
        End Property

        ''' <summary>
        ''' Delete only takes the object out of its owner's list and marks the workbook changed; for
        ''' a table, Excel's ListObject.Delete also clears the table's cells from the sheet, which
        ''' this stub does not do.
        ''' </summary>
        Public Sub Delete()
            Dim oBook = Up(Of _Workbook)()
            Owner.Kids.Remove(Me)
            If oBook IsNot Nothing Then oBook.Changed()
        End Sub

        Friend ReadOnly Property Sheet As Worksheet
            Get
                Return CType(Up(Of _Worksheet)(), Worksheet)
            End Get
        End Property
    End Class

    ' ---- tables ----

    Public Class ListObject
        Inherits DataObject

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Sheet, CStr(GetP("Range")))
            End Get
        End Property

        ''' <summary>The rows under the header, without the totals row.</summary>
        Public ReadOnly Property DataBodyRange As Range
            Get
                Dim a = Range.AreaList(0)
                Return New Range(Sheet, New RangeArea(a.Row1 + 1, a.Col1, a.Row2 - If(ShowTotals, 1, 0), a.Col2))
            End Get
        End Property

        Public Property ShowTotals As Boolean
            Get
                Return CBool(GetP("ShowTotals", False))
            End Get
            Set(ByVal value As Boolean)
                If value = ShowTotals Then Return
                Dim a = Range.AreaList(0)
                SetP("Range", RangeAddress.Format(New RangeArea(a.Row1, a.Col1, a.Row2 + If(value, 1, -1), a.Col2), False, False))
                SetP("ShowTotals", value)
            End Set
        End Property

        ''' <summary>Gives the table a new range (same header row).</summary>
        Public Sub Resize(ByVal Range As Range)
            SetP("Range", Range.Address(False, False))
        End Sub

        Public Property ShowTableStyleLastColumn As Boolean
            Get
                Return CBool(GetP("ShowTableStyleLastColumn", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("ShowTableStyleLastColumn", value)
            End Set
        End Property

        Public Property ShowTableStyleRowStripes As Boolean
            Get
                Return CBool(GetP("ShowTableStyleRowStripes", True))
            End Get
            Set(ByVal value As Boolean)
                SetP("ShowTableStyleRowStripes", value)
            End Set
        End Property

        Public Property TableStyle As Object
            Get
                Return New TableStyle With {.Target = Me, .Prefix = "TableStyle"}
            End Get
            Set(ByVal value As Object)
                SetP("TableStyle", If(TypeOf value Is TableStyle, CType(value, TableStyle).Name, CStr(value)))
            End Set
        End Property

        Public ReadOnly Property Sort As Sort
            Get
                Return StandInFacet.Make(Of Sort)(Me, "Sort.")
            End Get
        End Property

        Public ReadOnly Property AutoFilter As AutoFilter
            Get
                Return New AutoFilter(Sheet)
            End Get
        End Property
    End Class

    Public Class TableStyle
        Inherits StandInFacet

        Public ReadOnly Property Name As String
            Get
                Return CStr(If(GetF(""), "TableStyleMedium9"))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class Sort
        Inherits StandInFacet

        Public ReadOnly Property SortFields As SortFields
            Get
                Return StandInFacet.Make(Of SortFields)(Target, Prefix & "Fields.")
            End Get
        End Property
    End Class

    ''' <summary>The sort keys of a table, kept as "key|order" entries.</summary>
    Public Class SortFields
        Inherits StandInFacet

        Public ReadOnly Property Count As Integer
            Get
                Return CStr(If(GetF("List"), "")).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Length
            End Get
        End Property

        ''' <summary>
        ''' SortOn is ignored and only the key address and order are stored; this stub returns
        ''' Nothing, unlike Excel, where SortFields.Add returns the new SortField object.
        ''' </summary>
        Public Function Add(ByVal Key As Range, Optional ByVal SortOn As Object = Nothing, Optional ByVal Order As Object = Nothing) As Object
            SetF("List", CStr(If(GetF("List"), "")) & Key.Address(False, False) & "|" & CInt(If(Order, XlSortOrder.xlAscending)) & ";")
            Return Nothing
        End Function

        Public Sub Clear()
            SetF("List", Nothing)
        End Sub
    End Class

    Public Class ListObjects
        Inherits StandInCollection(Of ListObject)

        Friend Sub New(ByVal sheet As StandInObject)
            MyBase.New(sheet)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As ListObject
            Get
                Return At(Index)
            End Get
        End Property

        ''' <summary>
        ''' This stub ignores SourceType, LinkSource, XlListObjectHasHeaders and Destination, and
        ''' Source must be a Range; in Excel the header argument decides whether the first row
        ''' becomes the header row or a new header row is inserted.
        ''' </summary>
        Public Function Add(Optional ByVal SourceType As Object = Nothing, Optional ByVal Source As Object = Nothing, Optional ByVal LinkSource As Object = Nothing, Optional ByVal XlListObjectHasHeaders As Object = Nothing, Optional ByVal Destination As Object = Nothing) As ListObject
            Dim o = AddNew()
            o.Name = "Table" & Count
            o.SetP("Range", CType(Source, Range).Address(False, False))
            Return o
        End Function
    End Class

    ' ---- filters ----

    Public Class Filter
        Inherits StandInFacet

        Public ReadOnly Property [On] As Boolean
            Get
                Return GetF("Criteria1") IsNot Nothing
            End Get
        End Property

        ''' <summary>One criterion ("=x", ">5"), or for a list of values an array from 1.</summary>
        Public ReadOnly Property Criteria1 As Object
            Get
                Dim s As String = CStr(GetF("Criteria1"))
                If s IsNot Nothing AndAlso s.Contains(ChrW(1)) Then
                    Dim t As String() = s.Split(ChrW(1))
                    Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {t.Length}, New Integer() {1})
                    For i As Integer = 0 To t.Length - 1
                        a.SetValue(t(i), i + 1)
                    Next
                    Return a
                End If
                Return s
            End Get
        End Property

        Public ReadOnly Property Criteria2 As Object
            Get
                Return GetF("Criteria2")
            End Get
        End Property

        Public ReadOnly Property [Operator] As XlAutoFilterOperator
            Get
                Return CType(If(GetF("Operator"), XlAutoFilterOperator.xlAnd), XlAutoFilterOperator)
            End Get
        End Property
    End Class

    Public Class Filters
        Private ReadOnly pioSheet As _Worksheet

        Friend Sub New(ByVal sheet As _Worksheet)
            pioSheet = sheet
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Filter
            Get
                Return StandInFacet.Make(Of Filter)(pioSheet, "AutoFilter." & Index & ".")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return New Range(CType(pioSheet, Worksheet), CStr(pioSheet.GetP("AutoFilter.Range"))).Columns.Count
            End Get
        End Property
    End Class

    Public Class AutoFilter
        Private ReadOnly pioSheet As _Worksheet

        Friend Sub New(ByVal sheet As _Worksheet)
            pioSheet = sheet
        End Sub

        Public ReadOnly Property Filters As Filters
            Get
                Return New Filters(pioSheet)
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range(CType(pioSheet, Worksheet), CStr(pioSheet.GetP("AutoFilter.Range")))
            End Get
        End Property
    End Class

    ' ---- pivot tables ----

    Public Class PivotField
        Inherits DataObject

        ''' <summary>xlRowField 1, xlColumnField 2, xlPageField 3, xlDataField 4, xlHidden 0.</summary>
        Public Property Orientation As XlPivotFieldOrientation
            Get
                Return CType(GetP("Orientation", XlPivotFieldOrientation.xlHidden), XlPivotFieldOrientation)
            End Get
            Set(ByVal value As XlPivotFieldOrientation)
                SetP("Orientation", CInt(value))
            End Set
        End Property

        Public Property [Function] As XlConsolidationFunction
            Get
                Return CType(GetP("Function", XlConsolidationFunction.xlSum), XlConsolidationFunction)
            End Get
            Set(ByVal value As XlConsolidationFunction)
                SetP("Function", CInt(value))
            End Set
        End Property

        Public ReadOnly Property SourceName As String
            Get
                Return CStr(GetP("SourceName", Name))
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Public Class PivotFields
        Inherits StandInCollection(Of PivotField)

        Private ReadOnly piOrientation As Integer

        Friend Sub New(ByVal table As StandInObject, ByVal orientation As Integer)
            MyBase.New(table)
            piOrientation = orientation
        End Sub

        Friend Overrides Function List() As List(Of PivotField)
            Return MyBase.List().Where(Function(f) piOrientation < 0 OrElse f.Orientation = piOrientation).ToList()
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Object) As PivotField
            Get
                Return At(Index)
            End Get
        End Property
    End Class

    Public Class PivotTable
        Inherits DataObject

        Public Property SourceData As Object
            Get
                Return GetP("SourceData", "")
            End Get
            Set(ByVal value As Object)
                SetP("SourceData", value)
            End Set
        End Property

        Public Property LayoutRowDefault As XlLayoutRowType
            Get
                Return CType(GetP("LayoutRowDefault", XlLayoutRowType.xlCompactRow), XlLayoutRowType)
            End Get
            Set(ByVal value As XlLayoutRowType)
                SetP("LayoutRowDefault", CInt(value))
            End Set
        End Property

        ''' <summary>The pivot table's place (its top-left cell).</summary>
        Public ReadOnly Property TableRange1 As Range
            Get
                ' This stub gives only the stored destination cell; in Excel, TableRange1 covers
                ' the whole pivot table report apart from its page fields.
                Return New Range(Sheet, CStr(GetP("Destination", "A1")))
            End Get
        End Property

        Public Sub RowAxisLayout(ByVal RowLayout As XlLayoutRowType)
            LayoutRowDefault = RowLayout
        End Sub

        Public Function PivotFields(Optional ByVal Index As Object = Nothing) As Object
            Dim o As New PivotFields(Me, -1)
            If Index Is Nothing Then Return o
            Return o.Item(Index)
        End Function

        Public ReadOnly Property RowFields(Optional ByVal Index As Object = Nothing) As Object
            Get
                Return Fields(XlPivotFieldOrientation.xlRowField, Index)
            End Get
        End Property

        Public ReadOnly Property ColumnFields(Optional ByVal Index As Object = Nothing) As Object
            Get
                Return Fields(XlPivotFieldOrientation.xlColumnField, Index)
            End Get
        End Property

        Public ReadOnly Property DataFields(Optional ByVal Index As Object = Nothing) As Object
            Get
                Return Fields(XlPivotFieldOrientation.xlDataField, Index)
            End Get
        End Property

        Private Function Fields(ByVal orientation As Integer, ByVal index As Object) As Object
            Dim o As New PivotFields(Me, orientation)
            If index Is Nothing Then Return o
            Return o.Item(index)
        End Function

        ''' <summary>Adds a field of the source to the data area with the given function.</summary>
        Public Function AddDataField(ByVal Field As Object, Optional ByVal Caption As Object = Nothing, Optional ByVal [Function] As Object = Nothing) As PivotField
            Dim oSource As PivotField = CType(Field, PivotField)
            Dim o = AddKid(Of PivotField)()
            ' The default caption always starts with "Sum of", whatever function is passed; Excel
            ' names a new data field after its function, so a count field is captioned "Count of".
            o.Props("Name") = CStr(If(Caption, "Sum of " & oSource.Name))
            o.Props("SourceName") = oSource.Name
            o.Props("Orientation") = CInt(XlPivotFieldOrientation.xlDataField)
            o.Props("Function") = CInt(If([Function], XlConsolidationFunction.xlSum))
            Changed()
            Return o
        End Function

        Private Sub Changed()
            Dim oBook = Up(Of _Workbook)()
            If oBook IsNot Nothing Then oBook.Changed()
        End Sub
    End Class

    Public Class PivotTables
        Inherits StandInCollection(Of PivotTable)

        Friend Sub New(ByVal sheet As StandInObject)
            MyBase.New(sheet)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As PivotTable
            Get
                Return At(Index)
            End Get
        End Property

        ''' <summary>A pivot table of the source range: one field per column heading.</summary>
        Public Function Add(ByVal PivotCache As Object, ByVal TableDestination As Object, Optional ByVal TableName As Object = Nothing) As PivotTable
            Dim o = AddNew()
            o.Name = CStr(If(TableName, "PivotTable" & Count))
            Dim oSource As Range = CType(PivotCache, Range)
            o.SetP("Destination", CType(TableDestination, Range).Sheet.Name & "!" & CType(TableDestination, Range).Address())
            o.SourceData = oSource.Sheet.Name & "!" & CStr(RangeAddress.ToR1C1(oSource.Address(), 0, 0))
            For Each oHead As Range In CType(oSource.Rows(1), Range)
                o.AddKid(Of PivotField)().Props("Name") = CStr(oHead.Value)
            Next
            Return o
        End Function
    End Class

    ' ---- query tables ----

    Public Class WorkbookConnection
        Inherits DataObject
    End Class

    Public Class QueryTable
        Inherits DataObject

        Public ReadOnly Property Connection As Object
            Get
                Return GetP("Connection", "")
            End Get
        End Property

        ''' <summary>The query's name; its connection takes the same name.</summary>
        Public Shadows Property Name As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal value As String)
                MyBase.Name = value
                If WorkbookConnection IsNot Nothing Then WorkbookConnection.Name = value
            End Set
        End Property

        Public ReadOnly Property WorkbookConnection As WorkbookConnection
            Get
                Return KidsOf(Of WorkbookConnection)().FirstOrDefault()
            End Get
        End Property

        Public Property TextFilePromptOnRefresh As Boolean
            Get
                Return CBool(GetP("TextFilePromptOnRefresh", False))
            End Get
            Set(ByVal value As Boolean)
                SetP("TextFilePromptOnRefresh", value)
            End Set
        End Property

        ' The import settings, kept as set.
        Public Property FieldNames As Object
            Get
                Return GetP("FieldNames")
            End Get
            Set(ByVal value As Object)
                SetP("FieldNames", value)
            End Set
        End Property

        Public Property RowNumbers As Object
            Get
                Return GetP("RowNumbers")
            End Get
            Set(ByVal value As Object)
                SetP("RowNumbers", value)
            End Set
        End Property

        Public Property FillAdjacentFormulas As Object
            Get
                Return GetP("FillAdjacentFormulas")
            End Get
            Set(ByVal value As Object)
                SetP("FillAdjacentFormulas", value)
            End Set
        End Property

        Public Property PreserveFormatting As Object
            Get
                Return GetP("PreserveFormatting")
            End Get
            Set(ByVal value As Object)
                SetP("PreserveFormatting", value)
            End Set
        End Property

        Public Property RefreshOnFileOpen As Object
            Get
                Return GetP("RefreshOnFileOpen")
            End Get
            Set(ByVal value As Object)
                SetP("RefreshOnFileOpen", value)
            End Set
        End Property

        Public Property RefreshStyle As Object
            Get
                Return GetP("RefreshStyle")
            End Get
            Set(ByVal value As Object)
                SetP("RefreshStyle", value)
            End Set
        End Property

        Public Property SavePassword As Object
            Get
                Return GetP("SavePassword")
            End Get
            Set(ByVal value As Object)
                SetP("SavePassword", value)
            End Set
        End Property

        Public Property SaveData As Object
            Get
                Return GetP("SaveData")
            End Get
            Set(ByVal value As Object)
                SetP("SaveData", value)
            End Set
        End Property

        Public Property AdjustColumnWidth As Object
            Get
                Return GetP("AdjustColumnWidth")
            End Get
            Set(ByVal value As Object)
                SetP("AdjustColumnWidth", value)
            End Set
        End Property

        Public Property RefreshPeriod As Object
            Get
                Return GetP("RefreshPeriod")
            End Get
            Set(ByVal value As Object)
                SetP("RefreshPeriod", value)
            End Set
        End Property

        Public Property TextFilePlatform As Object
            Get
                Return GetP("TextFilePlatform")
            End Get
            Set(ByVal value As Object)
                SetP("TextFilePlatform", value)
            End Set
        End Property

        Public Property TextFileStartRow As Object
            Get
                Return GetP("TextFileStartRow")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileStartRow", value)
            End Set
        End Property

        Public Property TextFileParseType As Object
            Get
                Return GetP("TextFileParseType")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileParseType", value)
            End Set
        End Property

        Public Property TextFileTextQualifier As Object
            Get
                Return GetP("TextFileTextQualifier")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileTextQualifier", value)
            End Set
        End Property

        Public Property TextFileConsecutiveDelimiter As Object
            Get
                Return GetP("TextFileConsecutiveDelimiter")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileConsecutiveDelimiter", value)
            End Set
        End Property

        Public Property TextFileTabDelimiter As Object
            Get
                Return GetP("TextFileTabDelimiter")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileTabDelimiter", value)
            End Set
        End Property

        Public Property TextFileSemicolonDelimiter As Object
            Get
                Return GetP("TextFileSemicolonDelimiter")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileSemicolonDelimiter", value)
            End Set
        End Property

        Public Property TextFileCommaDelimiter As Object
            Get
                Return GetP("TextFileCommaDelimiter")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileCommaDelimiter", value)
            End Set
        End Property

        Public Property TextFileSpaceDelimiter As Object
            Get
                Return GetP("TextFileSpaceDelimiter")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileSpaceDelimiter", value)
            End Set
        End Property

        Public Property TextFileColumnDataTypes As Object
            Get
                Return GetP("TextFileColumnDataTypes")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileColumnDataTypes", value)
            End Set
        End Property

        Public Property TextFileTrailingMinusNumbers As Object
            Get
                Return GetP("TextFileTrailingMinusNumbers")
            End Get
            Set(ByVal value As Object)
                SetP("TextFileTrailingMinusNumbers", value)
            End Set
        End Property

        Public ReadOnly Property Destination As Range
            Get
                Return New Range(Sheet, CStr(GetP("Destination", "A1")))
            End Get
        End Property

        ''' <summary>Imports the text file of the connection ("TEXT;path"): tab- or semicolon-separated lines.</summary>
        Public Function Refresh(Optional ByVal BackgroundQuery As Object = Nothing) As Boolean
            Dim sFile As String = CStr(Connection).Substring(5)
            Dim oStart As Range = Destination
            Dim tLines As String() = IO.File.ReadAllLines(sFile)
            For i As Integer = 0 To tLines.Length - 1
                ' Every line is split on both tab and semicolon, and each piece is written as
                ' text; the TextFile delimiter, start row, qualifier and column-type settings are
                ' stored but never read here, whereas Excel's Refresh parses the file according to
                ' them.
                Dim t As String() = tLines(i).Split(New Char() {ControlChars.Tab, ";"c})
                For j As Integer = 0 To t.Length - 1
                    oStart.WriteCell(oStart.Row + i, oStart.Column + j, t(j))
                Next
            Next
            Dim oArea As New RangeArea(oStart.Row, oStart.Column, oStart.Row + Math.Max(tLines.Length, 1) - 1, oStart.Column + Math.Max(tLines.Select(Function(l) l.Split(New Char() {ControlChars.Tab, ";"c}).Length).DefaultIfEmpty(1).Max(), 1) - 1)
            Sheet.Names.Add(Sheet.Name & "!" & Name, "=" & Sheet.Name & "!" & RangeAddress.Format(oArea))
            Return True
        End Function
    End Class

    Public Class QueryTables
        Inherits StandInCollection(Of QueryTable)

        Friend Sub New(ByVal sheet As StandInObject)
            MyBase.New(sheet)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As QueryTable
            Get
                Return At(Index)
            End Get
        End Property

        Public Function Add(ByVal Connection As Object, ByVal Destination As Range, Optional ByVal Sql As Object = Nothing) As QueryTable
            Dim o = AddNew()
            o.SetP("Connection", CStr(Connection))
            o.SetP("Destination", Destination.Address(False, False))
            o.Name = IO.Path.GetFileNameWithoutExtension(CStr(Connection).Substring(CStr(Connection).IndexOf(";"c) + 1))
            o.AddKid(Of WorkbookConnection)().Props("Name") = o.Name
            Return o
        End Function
    End Class

    ' ---- scenarios, views, breaks, watches, properties ----

    Public Class Scenario
        Inherits DataObject

        Public Property Comment As String
            Get
                Return CStr(GetP("Comment", ""))
            End Get
            Set(ByVal value As String)
                SetP("Comment", value)
            End Set
        End Property

        Public ReadOnly Property ChangingCells As Range
            Get
                Return New Range(Sheet, CStr(GetP("ChangingCells")))
            End Get
        End Property

        ''' <summary>The values of the changing cells, from 1 (or one of them).</summary>
        Public ReadOnly Property Values(Optional ByVal Index As Object = Nothing) As Object
            Get
                Dim t As String() = CStr(GetP("Values", "")).Split(ChrW(1))
                If Index IsNot Nothing Then Return t(CInt(Index) - 1)
                Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {t.Length}, New Integer() {1})
                For i As Integer = 0 To t.Length - 1
                    a.SetValue(t(i), i + 1)
                Next
                Return a
            End Get
        End Property

        Public Function ChangeScenario(ByVal ChangingCells As Object, Optional ByVal Values As Object = Nothing) As Object
            SetP("ChangingCells", CType(ChangingCells, Range).Address(False, False))
            If Values IsNot Nothing Then SetP("Values", String.Join(ChrW(1), If(TypeOf Values Is Array, CType(Values, IEnumerable).Cast(Of Object).Select(Function(v) CStr(v)), New String() {CStr(Values)})))
            Return True
        End Function

        ''' <summary>Puts the scenario's values in its changing cells.</summary>
        Public Function Show() As Object
            Dim t As String() = CStr(GetP("Values", "")).Split(ChrW(1))
            Dim i As Integer = 0
            For Each oCell As Range In ChangingCells
                If i < t.Length Then oCell.Value = t(i)
                i += 1
            Next
            Return True
        End Function
    End Class

    Public Class Scenarios
        Inherits StandInCollection(Of Scenario)

        Friend Sub New(ByVal sheet As StandInObject)
            MyBase.New(sheet)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Scenario
            Get
                Return At(Index)
            End Get
        End Property

        ''' <summary>
        ''' Locked and Hidden are ignored here, while Excel stores them on the scenario and defaults
        ''' Locked to True.
        ''' </summary>
        Public Function Add(ByVal Name As String, ByVal ChangingCells As Object, Optional ByVal Values As Object = Nothing, Optional ByVal Comment As Object = Nothing, Optional ByVal Locked As Object = Nothing, Optional ByVal Hidden As Object = Nothing) As Scenario
            Dim o = AddNew()
            o.Name = Name
            o.ChangeScenario(ChangingCells, Values)
            If Comment IsNot Nothing Then o.Comment = CStr(Comment)
            Return o
        End Function
    End Class

    ''' <summary>A saved view: the window and print settings of the active sheet when it was added.</summary>
    Public Class CustomView
        Inherits DataObject

        Public Sub Show()
            Dim oBook = Up(Of _Workbook)()
            Dim oSheet = TryCast(oBook.ActiveSheet, Worksheet)
            ' The view holds the whole hidden rows and columns state: what it does not hide is shown.
            If oSheet IsNot Nothing Then
                For Each k In oSheet.Props.Keys.Where(Function(x) x.StartsWith("RowHidden.") OrElse x.StartsWith("ColumnHidden.")).ToList()
                    oSheet.SetP(k, Nothing)
                Next
            End If
            For Each kv In Props
                If kv.Key.StartsWith("Window.") Then oBook.Windows(1).SetP(kv.Key.Substring(7), kv.Value)
                If kv.Key.StartsWith("Sheet.") AndAlso oSheet IsNot Nothing Then oSheet.SetP(kv.Key.Substring(6), kv.Value)
            Next
        End Sub
    End Class

    Public Class CustomViews
        Inherits StandInCollection(Of CustomView)

        Friend Sub New(ByVal book As StandInObject)
            MyBase.New(book)
        End Sub

        Default Public ReadOnly Property Item(ByVal ViewName As Object) As CustomView
            Get
                Return At(ViewName)
            End Get
        End Property

        ''' <summary>
        ''' PrintSettings and RowColSettings are ignored, so window, page setup and hidden row and
        ''' column state are always captured; in Excel, passing False for either leaves that group
        ''' out of the view.
        ''' </summary>
        Public Function Add(ByVal ViewName As String, Optional ByVal PrintSettings As Object = Nothing, Optional ByVal RowColSettings As Object = Nothing) As CustomView
            Dim oBook = CType(Holder, _Workbook)
            Dim o = AddNew()
            o.Name = ViewName
            For Each kv In oBook.Windows(1).Props
                o.Props("Window." & kv.Key) = kv.Value
            Next
            o.Props("Window.Zoom") = oBook.Windows(1).Zoom
            Dim oSheet = TryCast(oBook.ActiveSheet, Worksheet)
            If oSheet IsNot Nothing Then
                o.Props("Sheet.PageSetup.Orientation") = CInt(oSheet.PageSetup.Orientation)
                o.Props("Sheet.PageSetup.CenterHorizontally") = oSheet.PageSetup.CenterHorizontally
                For Each kv In oSheet.Props
                    If kv.Key.StartsWith("PageSetup.") OrElse kv.Key.StartsWith("RowHidden.") OrElse kv.Key.StartsWith("ColumnHidden.") Then o.Props("Sheet." & kv.Key) = kv.Value
                Next
            End If
            Return o
        End Function
    End Class

    ''' <summary>Manual page breaks of a sheet: cells whose PageBreak is xlPageBreakManual, above (H) or left (V).</summary>
    Public Class VPageBreak
        Public Property Type As XlPageBreak
        Public Property Location As Range
    End Class

    Public Class HPageBreaks
        Private ReadOnly pioSheet As _Worksheet

        Friend Sub New(ByVal sheet As _Worksheet)
            pioSheet = sheet
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pioSheet.Props.Keys.Where(Function(k) k.StartsWith("PageBreak.", StringComparison.OrdinalIgnoreCase) AndAlso RangeAddress.ParseCell(k.Substring(10)).Item2 = 1).Count()
            End Get
        End Property

        Public Function Add(ByVal Before As Object) As Object
            Dim oRange As Range = CType(Before, Range)
            pioSheet.SetP("PageBreak." & RangeAddress.CellName(oRange.Row, 1), CInt(XlPageBreak.xlPageBreakManual))
            Return Nothing
        End Function
    End Class

    Public Class VPageBreaks
        Private ReadOnly pioSheet As _Worksheet

        Friend Sub New(ByVal sheet As _Worksheet)
            pioSheet = sheet
        End Sub

        Private Function List() As List(Of VPageBreak)
            Return pioSheet.Props.Keys.Where(Function(k) k.StartsWith("PageBreak.", StringComparison.OrdinalIgnoreCase) AndAlso RangeAddress.ParseCell(k.Substring(10)).Item1 = 1).Select(Function(k) New VPageBreak With {.Type = CType(pioSheet.Props(k), XlPageBreak), .Location = New Range(CType(pioSheet, Worksheet), k.Substring(10))}).OrderBy(Function(b) b.Location.Column).ToList()
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As VPageBreak
            Get
                Return List()(Index - 1)
            End Get
        End Property

        Public Function Add(ByVal Before As Object) As Object
            Dim oRange As Range = CType(Before, Range)
            pioSheet.SetP("PageBreak." & RangeAddress.CellName(1, oRange.Column), CInt(XlPageBreak.xlPageBreakManual))
            Return Nothing
        End Function
    End Class

    Public Class Watch
        Inherits DataObject

        Friend Cell As Range

        ''' <summary>The watched cell.</summary>
        Public ReadOnly Property Source As Object
            Get
                Return Cell
            End Get
        End Property
    End Class

    Public Class Watches
        Inherits StandInCollection(Of Watch)

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Friend Overrides Function List() As List(Of Watch)
            Return Kids.OfType(Of Watch).ToList()
        End Function

        ''' <summary>The watches are the application's own kids.</summary>
        Private ReadOnly Property Kids As List(Of StandInObject)
            Get
                Return pioKids
            End Get
        End Property

        Private ReadOnly pioKids As New List(Of StandInObject)

        Default Public ReadOnly Property Item(ByVal Index As Object) As Watch
            Get
                Return At(Index)
            End Get
        End Property

        ''' <summary>Watches a cell: Source is its address on its sheet ("Sheet1!$J$9").</summary>
        Public Function Add(ByVal Source As Object) As Watch
            Dim oRange As Range = CType(Source, Range)
            Dim o As New Watch With {.Cell = oRange}
            o.Props("Name") = oRange.Sheet.Name & "!" & oRange.Address()
            pioKids.Add(o)
            Return o
        End Function

        Public Sub Delete()
            pioKids.Clear()
        End Sub
    End Class

    Public Class CustomProperty
        Inherits DataObject

        Public Property Value As Object
            Get
                Return GetP("Value")
            End Get
            Set(ByVal value As Object)
                SetP("Value", value)
            End Set
        End Property
    End Class

    Public Class CustomProperties
        Inherits StandInCollection(Of CustomProperty)

        Friend Sub New(ByVal sheet As StandInObject)
            MyBase.New(sheet)
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As CustomProperty
            Get
                Return At(Index)
            End Get
        End Property

        Public Function Add(ByVal Name As String, ByVal Value As Object) As CustomProperty
            Dim o = AddNew()
            o.Name = Name
            o.Value = Value
            Return o
        End Function
    End Class

End Namespace
