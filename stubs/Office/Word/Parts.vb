' Stand-in for Microsoft.Office.Interop.Word (Word 2007): what a document holds besides its text (bookmarks,
' tables, fields, comments, revisions, sections with headers and footers, shapes, controls, notes, indexes,
' mail merge, envelope, sources, templates and their building blocks, styles). Each is kept in the document's
' state and saved with it.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

''' <summary>Base of the 1-based collections of the object model.</summary>
Public MustInherit Class ItemList(Of T)
    Implements IEnumerable

    Friend MustOverride Function Items() As IList(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return Items().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As T
        Get
            ' An index outside 1 to Count makes the list throw ArgumentOutOfRangeException here,
            ' where Word raises a COMException saying the requested member of the collection does
            ' not exist.
            Return Items()(CInt(Index) - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items().ToArray().GetEnumerator()
    End Function
End Class

<Serializable>
Public Class Bookmark
    <NonSerialized> Friend Doc As _Document
    Public Property Name As String
    Friend Start As Integer
    Friend [End] As Integer

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Doc, Doc.Data.Body, Start, [End])
        End Get
    End Property

    Public Sub Delete()
        Doc.Data.Marks.Remove(Me)
    End Sub
End Class

Public Class Bookmarks
    Inherits ItemList(Of Bookmark)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Bookmark)
        For Each oMark In pioDocument.Data.Marks : oMark.Doc = pioDocument : Next
        Return pioDocument.Data.Marks.OrderBy(Function(b) b.Start).ToList()
    End Function

    Default Public Overloads ReadOnly Property Item(ByVal Index As Object) As Bookmark
        Get
            ' An unknown name makes First throw InvalidOperationException, where Word raises a
            ' COMException.
            If TypeOf Index Is String Then Return Items().First(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return MyBase.Item(Index)
        End Get
    End Property

    Public Function Exists(ByVal Name As String) As Boolean
        Return pioDocument.Data.Marks.Any(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function Add(ByVal Name As String, Optional ByRef Range As Object = Nothing) As Bookmark
        ' The name is not checked, so names with spaces or a leading digit are accepted; Word
        ' refuses them with a COMException.
        pioDocument.Data.Marks.RemoveAll(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
        Dim oRange As Range = If(CType(Range, Range), pioDocument.App.Selection.Range)
        Dim oMark As New Bookmark With {.Doc = pioDocument, .Name = Name, .Start = oRange.Start, .End = oRange.End}
        pioDocument.Data.Marks.Add(oMark)
        pioDocument.Touch()
        Return oMark
    End Function
End Class

' ---- tables ----

<Serializable>
Public Class Table
    Friend ReadOnly RowList As New List(Of Row)
    ''' <summary>The paragraph of the main text the table stands before.</summary>
    Friend Anchor As Integer
    Private pioStyle As String = "Table Grid"

    Friend Sub New(ByVal rows As Integer, ByVal columns As Integer)
        For r As Integer = 1 To rows
            Dim oRow As New Row(Me)
            For c As Integer = 1 To columns
                oRow.CellList.Add(New Cell(Me) With {.ColumnIndex = c})
            Next
            RowList.Add(oRow)
        Next
    End Sub

    Public ReadOnly Property Rows As Rows
        Get
            Return New Rows(Me)
        End Get
    End Property

    Public ReadOnly Property Columns As Columns
        Get
            Return New Columns(Me)
        End Get
    End Property

    Public ReadOnly Property Range As Range
        Get
            ' The range has no document, has an empty story of its own and carries the cells only
            ' as a group, where Word's table range is part of the document's text.
            Return New Range(Nothing, New Story(""), 0, 0) With {.Table = Me, .CellGroup = RowList.SelectMany(Function(r) r.CellList).ToList()}
        End Get
    End Property

    Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
        Return RowList(Row - 1).CellList.First(Function(c) c.ColumnIndex = Column)
    End Function

    ''' <summary>The table style; set with a style name or a Style.</summary>
    Public Property Style As Object
        Get
            Return New Style With {.NameLocal = pioStyle}
        End Get
        Set(ByVal value As Object)
            pioStyle = If(TypeOf value Is Style, CType(value, Style).NameLocal, CStr(value))
        End Set
    End Property
End Class

Public Class Tables
    Inherits ItemList(Of Table)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Table)
        Return pioDocument.Data.TableList
    End Function

    Public Function Add(ByVal Range As Range, ByVal NumRows As Integer, ByVal NumColumns As Integer, Optional ByRef DefaultTableBehavior As Object = Nothing, Optional ByRef AutoFitBehavior As Object = Nothing) As Table
        ' The table is only added to the list, with an anchor paragraph when Range is in the main
        ' text, and the text is left as it is; DefaultTableBehavior and AutoFitBehavior are
        ' ignored, while Word puts the table in place of Range.
        Dim oTable As New Table(NumRows, NumColumns)
        If Range.Story Is pioDocument.Data.Body Then oTable.Anchor = Range.Story.ParagraphIndex(Range.Start)
        pioDocument.Data.TableList.Add(oTable)
        pioDocument.Touch()
        Return oTable
    End Function
End Class

<Serializable>
Public Class Row
    Friend ReadOnly Owner As Table
    Friend ReadOnly CellList As New List(Of Cell)
    Public Property Height As Single = 12

    Friend Sub New(ByVal table As Table)
        Owner = table
    End Sub

    Public ReadOnly Property Cells As Cells
        Get
            Return New Cells(CellList)
        End Get
    End Property

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Nothing, New Story(""), 0, 0) With {.Table = Owner, .CellGroup = CellList}
        End Get
    End Property

    Public Sub Delete()
        Owner.RowList.Remove(Me)
    End Sub
End Class

Public Class Rows
    Inherits ItemList(Of Row)
    Private ReadOnly pioTable As Table

    Friend Sub New(ByVal table As Table)
        pioTable = table
    End Sub

    Friend Overrides Function Items() As IList(Of Row)
        Return pioTable.RowList
    End Function

    ''' <summary>Adds a row like the last one at the end of the table.</summary>
    Public Function Add(Optional ByRef BeforeRow As Object = Nothing) As Row
        Dim oRow As New Row(pioTable)
        For Each oCell In pioTable.RowList.Last().CellList
            oRow.CellList.Add(New Cell(pioTable) With {.ColumnIndex = oCell.ColumnIndex, .Width = oCell.Width})
        Next
        pioTable.RowList.Insert(If(BeforeRow Is Nothing, pioTable.RowList.Count, pioTable.RowList.IndexOf(CType(BeforeRow, Row))), oRow)
        Return oRow
    End Function

    Public Property Height As Single
        Get
            ' Rows of different heights give the first row's height here; Word gives wdUndefined
            ' for a mixed value.
            Return pioTable.RowList(0).Height
        End Get
        Set(ByVal value As Single)
            For Each oRow In pioTable.RowList : oRow.Height = value : Next
        End Set
    End Property
End Class

''' <summary>A column: the cells of the rows at one column index.</summary>
Public Class Column
    Private ReadOnly pioTable As Table
    Private ReadOnly pioIndex As Integer

    Friend Sub New(ByVal table As Table, ByVal index As Integer)
        pioTable = table
        pioIndex = index
    End Sub

    Public ReadOnly Property Cells As Cells
        Get
            Return New Cells(pioTable.RowList.SelectMany(Function(r) r.CellList).Where(Function(c) c.ColumnIndex = pioIndex).ToList())
        End Get
    End Property

    Public Property Width As Single
        Get
            Return Cells(1).Width
        End Get
        Set(ByVal value As Single)
            For Each oCell As Cell In Cells : oCell.Width = value : Next
        End Set
    End Property

    Public Sub Delete()
        For Each oRow In pioTable.RowList
            oRow.CellList.RemoveAll(Function(c) c.ColumnIndex = pioIndex)
            For Each oCell In oRow.CellList.Where(Function(c) c.ColumnIndex > pioIndex) : oCell.ColumnIndex -= 1 : Next
        Next
    End Sub
End Class

Public Class Columns
    Inherits ItemList(Of Column)
    Private ReadOnly pioTable As Table

    Friend Sub New(ByVal table As Table)
        pioTable = table
    End Sub

    Friend Overrides Function Items() As IList(Of Column)
        Dim iCount As Integer = pioTable.RowList.SelectMany(Function(r) r.CellList).Select(Function(c) c.ColumnIndex).DefaultIfEmpty(0).Max()
        Return Enumerable.Range(1, iCount).Select(Function(i) New Column(pioTable, i)).ToList()
    End Function

    Public Function Add(Optional ByRef BeforeColumn As Object = Nothing) As Column
        ' BeforeColumn is ignored and the new column always goes last, where Word inserts it
        ' before BeforeColumn.
        Dim iIndex As Integer = Count + 1
        For Each oRow In pioTable.RowList
            oRow.CellList.Add(New Cell(pioTable) With {.ColumnIndex = iIndex})
        Next
        Return New Column(pioTable, iIndex)
    End Function
End Class

<Serializable>
Public Class Cell
    Friend ReadOnly Owner As Table
    Friend ReadOnly Text As New Story("")
    Friend ColumnIndex As Integer
    Public Property Width As Single = 72
    Public Property VerticalAlignment As WdCellVerticalAlignment = WdCellVerticalAlignment.wdCellAlignVerticalTop
    Public ReadOnly Property Borders As New Borders
    Public ReadOnly Property Shading As New Shading

    Friend Sub New(ByVal table As Table)
        Owner = table
    End Sub

    ''' <summary>The cell's text; its Text ends with the end-of-cell mark.</summary>
    Public ReadOnly Property Range As Range
        Get
            Return New Range(Nothing, Text, 0, Text.Text.Length) With {.Cell = Me}
        End Get
    End Property

    ''' <summary>Puts a formula field (e.g. =SUM(ABOVE)) in the cell.</summary>
    Public Sub Formula(Optional ByRef Formula As Object = Nothing, Optional ByRef NumFormat As Object = Nothing)
        ' With no Formula, =SUM(ABOVE) is always used and NumFormat is ignored; Word chooses
        ' between =SUM(ABOVE) and =SUM(LEFT) from the numbers around the cell.
        Dim oRange As Range = Range
        oRange.Fields.Add(oRange, WdFieldType.wdFieldEmpty, If(Formula Is Nothing, "=SUM(ABOVE)", CStr(Formula)))
    End Sub

    ''' <summary>Merges this cell with another of the same column (below it) or row (after it).</summary>
    Public Sub Merge(ByVal MergeTo As Cell)
        ' Cells are removed without joining their text or widths into this cell, where Word merges
        ' the contents of all merged cells into one.
        For Each oRow In Owner.RowList
            If oRow.CellList.Contains(MergeTo) AndAlso Not oRow.CellList.Contains(Me) Then
                Dim iRowStart As Integer = Owner.RowList.FindIndex(Function(r) r.CellList.Contains(Me))
                Dim iRowEnd As Integer = Owner.RowList.IndexOf(oRow)
                For r As Integer = iRowStart + 1 To iRowEnd
                    Owner.RowList(r).CellList.RemoveAll(Function(c) c.ColumnIndex = ColumnIndex)
                Next
                Return
            End If
        Next
        Dim oCells As List(Of Cell) = Owner.RowList.First(Function(r) r.CellList.Contains(Me)).CellList
        oCells.RemoveAll(Function(c) c.ColumnIndex > ColumnIndex AndAlso c.ColumnIndex <= MergeTo.ColumnIndex)
    End Sub
End Class

Public Class Cells
    Inherits ItemList(Of Cell)
    Private ReadOnly pioCells As List(Of Cell)

    Friend Sub New(ByVal cells As List(Of Cell))
        pioCells = cells
    End Sub

    Friend Overrides Function Items() As IList(Of Cell)
        Return pioCells
    End Function

    Public Property VerticalAlignment As WdCellVerticalAlignment
        Get
            ' Cells with different alignments give the first cell's value; Word gives wdUndefined
            ' for a mixed value.
            Return pioCells(0).VerticalAlignment
        End Get
        Set(ByVal value As WdCellVerticalAlignment)
            For Each oCell In pioCells : oCell.VerticalAlignment = value : Next
        End Set
    End Property

    ''' <summary>The borders of the cells: setting a border sets it on every cell.</summary>
    Public ReadOnly Property Borders As Borders
        Get
            Return New Borders(pioCells.Select(Function(c) c.Borders).ToList())
        End Get
    End Property

    Public ReadOnly Property Shading As Shading
        Get
            Return New Shading(pioCells.Select(Function(c) c.Shading).ToList())
        End Get
    End Property
End Class

<Serializable>
Public Class Borders
    Private ReadOnly pioBorders As New Dictionary(Of WdBorderType, Border)
    <NonSerialized> Private ReadOnly pioGroup As List(Of Borders)

    Public Sub New()
    End Sub

    Friend Sub New(ByVal group As List(Of Borders))
        pioGroup = group
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As WdBorderType) As Border
        Get
            If pioGroup IsNot Nothing Then Return New Border(pioGroup.Select(Function(b) b(Index)).ToList())
            If Not pioBorders.ContainsKey(Index) Then pioBorders(Index) = New Border
            Return pioBorders(Index)
        End Get
    End Property
End Class

<Serializable>
Public Class Border
    Private pioLineStyle As WdLineStyle = WdLineStyle.wdLineStyleNone
    Private pioLineWidth As WdLineWidth = WdLineWidth.wdLineWidth050pt
    <NonSerialized> Private ReadOnly pioGroup As List(Of Border)

    Public Sub New()
    End Sub

    Friend Sub New(ByVal group As List(Of Border))
        pioGroup = group
    End Sub

    Public Property LineStyle As WdLineStyle
        Get
            ' In a group the first border's value is given even when the borders differ, where
            ' Word gives wdUndefined for a mixed value.
            Return If(pioGroup Is Nothing, pioLineStyle, pioGroup(0).LineStyle)
        End Get
        Set(ByVal value As WdLineStyle)
            If pioGroup Is Nothing Then pioLineStyle = value Else pioGroup.ForEach(Sub(b) b.LineStyle = value)
        End Set
    End Property

    Public Property LineWidth As WdLineWidth
        Get
            Return If(pioGroup Is Nothing, pioLineWidth, pioGroup(0).LineWidth)
        End Get
        Set(ByVal value As WdLineWidth)
            If pioGroup Is Nothing Then pioLineWidth = value Else pioGroup.ForEach(Sub(b) b.LineWidth = value)
        End Set
    End Property
End Class

<Serializable>
Public Class Shading
    Private pioBackground As Integer = -16777216
    Private pioForeground As Integer = -16777216
    <NonSerialized> Private ReadOnly pioGroup As List(Of Shading)

    Public Sub New()
    End Sub

    Friend Sub New(ByVal group As List(Of Shading))
        pioGroup = group
    End Sub

    Public Property BackgroundPatternColor As Integer
        Get
            Return If(pioGroup Is Nothing, pioBackground, pioGroup(0).BackgroundPatternColor)
        End Get
        Set(ByVal value As Integer)
            If pioGroup Is Nothing Then pioBackground = value Else pioGroup.ForEach(Sub(s) s.BackgroundPatternColor = value)
        End Set
    End Property

    Public Property ForegroundPatternColor As Integer
        Get
            Return If(pioGroup Is Nothing, pioForeground, pioGroup(0).ForegroundPatternColor)
        End Get
        Set(ByVal value As Integer)
            If pioGroup Is Nothing Then pioForeground = value Else pioGroup.ForEach(Sub(s) s.ForegroundPatternColor = value)
        End Set
    End Property
End Class

<Serializable>
Public Class Style
    Public Property NameLocal As String
    Public ReadOnly Property ParagraphFormat As New ParagraphFormat
End Class

' ---- fields, comments, revisions ----

''' <summary>A field lives in its story's text as Chr(19) code Chr(21), as Word shows it with field codes.</summary>
Public Class Field
    ''' <summary>
    ''' The text holds no Chr(20) separator and no field result, so a field shows only its code;
    ''' Word keeps the result between the separator and Chr(21).
    ''' </summary>
    Private ReadOnly pioDocument As _Document
    Private ReadOnly pioStory As Story
    Friend ReadOnly Start As Integer
    Friend ReadOnly [End] As Integer

    Friend Sub New(ByVal document As _Document, ByVal story As Story, ByVal start As Integer, ByVal [end] As Integer)
        pioDocument = document
        pioStory = story
        Me.Start = start
        Me.End = [end]
    End Sub

    ''' <summary>The field's code (its instructions), e.g. " PAGEREF name \h ".</summary>
    Public ReadOnly Property Code As Range
        Get
            Return New Range(pioDocument, pioStory, Start + 1, [End] - 1)
        End Get
    End Property

    Public ReadOnly Property Type As WdFieldType
        Get
            Return Fields.FieldTypeOf(Code.Text)
        End Get
    End Property

    Public Function Update() As Boolean
        Return True
    End Function
End Class

Public Class Fields
    Inherits ItemList(Of Field)
    Private ReadOnly pioDocument As _Document
    Private ReadOnly pioRange As Range

    Friend Sub New(ByVal document As _Document, ByVal range As Range)
        pioDocument = document
        pioRange = range
    End Sub

    ''' <summary>The fields whose start lies in the range (the whole main text for a document's fields).</summary>
    Friend Overrides Function Items() As IList(Of Field)
        Dim oRange As Range = If(pioRange, pioDocument.Content)
        Dim sText As String = oRange.Story.Text
        Dim oFields As New List(Of Field)
        Dim iStart As Integer = sText.IndexOf(ChrW(19), oRange.Start)
        While iStart >= 0 AndAlso iStart < Math.Max(oRange.End, oRange.Start + 1)
            ' The first Chr(21) after a start ends the field, so a field nested in another cuts
            ' the outer one short; Word matches nested fields pair by pair.
            Dim iEnd As Integer = sText.IndexOf(ChrW(21), iStart)
            If iEnd < 0 Then Exit While
            oFields.Add(New Field(oRange.Doc, oRange.Story, iStart, iEnd + 1))
            iStart = sText.IndexOf(ChrW(19), iEnd)
        End While
        Return oFields
    End Function

    ''' <summary>Puts a field in place of the range; the type is read from the code's first word when not given.</summary>
    Public Function Add(ByVal Range As Range, Optional ByRef Type As Object = Nothing, Optional ByRef Text As Object = Nothing, Optional ByRef PreserveFormatting As Object = Nothing) As Field
        Dim sCode As String = If(Text Is Nothing, "", CStr(Text))
        ' Types outside the nine in Keywords make KeywordOf throw InvalidOperationException, and
        ' PreserveFormatting is ignored; Word takes every field type and adds a MERGEFORMAT switch
        ' for PreserveFormatting.
        If Type IsNot Nothing AndAlso CType(Type, WdFieldType) <> WdFieldType.wdFieldEmpty Then sCode = KeywordOf(CType(Type, WdFieldType)) & " " & sCode
        Dim oPlace As New Range(Range.Doc, Range.Story, Range.Start, Range.End)
        oPlace.Replace(ChrW(19) & " " & sCode.Trim() & " " & ChrW(21))
        Return New Field(Range.Doc, Range.Story, oPlace.Start, oPlace.End)
    End Function

    Private Shared ReadOnly Keywords As New Dictionary(Of String, WdFieldType)(StringComparer.OrdinalIgnoreCase) From {
        {"XE", WdFieldType.wdFieldIndexEntry}, {"TOC", WdFieldType.wdFieldTOC}, {"=", WdFieldType.wdFieldExpression},
        {"QUOTE", WdFieldType.wdFieldQuote}, {"PAGEREF", WdFieldType.wdFieldPageRef}, {"FILLIN", WdFieldType.wdFieldFillIn},
        {"CITATION", WdFieldType.wdFieldCitation}, {"PAGE", WdFieldType.wdFieldPage}, {"MERGEFIELD", WdFieldType.wdFieldMergeField}}

    Friend Shared Function FieldTypeOf(ByVal code As String) As WdFieldType
        Dim sWord As String = code.Trim().Split(" "c)(0)
        If sWord.StartsWith("=") Then sWord = "="
        Return If(Keywords.ContainsKey(sWord), Keywords(sWord), WdFieldType.wdFieldEmpty)
    End Function

    Private Shared Function KeywordOf(ByVal type As WdFieldType) As String
        Return Keywords.First(Function(k) k.Value = type).Key
    End Function

    Public Function Update() As Integer
        ' No field is recalculated, and 0, Word's result for no errors, is always returned.
        Return 0
    End Function
End Class

<Serializable>
Public Class Comment
    <NonSerialized> Friend Doc As _Document
    Friend Start As Integer
    Friend [End] As Integer
    Friend Text As New Story("")

    ''' <summary>The comment's own text.</summary>
    Public ReadOnly Property Range As Range
        Get
            Return New Range(Nothing, Text, 0, Text.Text.Length)
        End Get
    End Property

    ''' <summary>The document text the comment is on.</summary>
    Public ReadOnly Property Scope As Range
        Get
            Return New Range(Doc, Doc.Data.Body, Start, [End])
        End Get
    End Property

    Public Sub Delete()
        Doc.Data.CommentList.Remove(Me)
    End Sub
End Class

Public Class Comments
    Inherits ItemList(Of Comment)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Comment)
        For Each oComment In pioDocument.Data.CommentList : oComment.Doc = pioDocument : Next
        Return pioDocument.Data.CommentList.OrderBy(Function(c) c.Start).ToList()
    End Function

    Public Function Add(ByVal Range As Range, Optional ByRef Text As Object = Nothing) As Comment
        Dim oComment As New Comment With {.Doc = pioDocument, .Start = Range.Start, .End = Range.End}
        oComment.Text.Text = If(Text Is Nothing, "", CStr(Text))
        pioDocument.Data.CommentList.Add(oComment)
        pioDocument.Touch()
        Return oComment
    End Function
End Class

Public Enum WdRevisionType
    wdNoRevision = 0
    wdRevisionInsert = 1
    wdRevisionDelete = 2
    wdRevisionProperty = 3
    wdRevisionParagraphProperty = 10
End Enum

''' <summary>A tracked change: inserted text stays in the text; deleted text is kept aside until accepted or rejected;
''' a format change marks the text it formatted.</summary>
<Serializable>
Public Class Revision
    <NonSerialized> Friend Doc As _Document
    Friend Start As Integer
    Friend [End] As Integer
    Friend DeletedText As String = ""
    Public Property Author As String
    Public Property Type As WdRevisionType

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Doc, Doc.Data.Body, Start, [End])
        End Get
    End Property

    Public Sub Accept()
        Doc.Data.RevisionList.Remove(Me)
        Doc.Touch()
    End Sub

    Public Sub Reject()
        Doc.Data.RevisionList.Remove(Me)
        Dim bTrack As Boolean = Doc.Data.TrackRevisions
        Doc.Data.TrackRevisions = False
        ' A format revision is only taken off the list and its earlier formatting is not restored,
        ' where Word restores it on Reject.
        If Type = WdRevisionType.wdRevisionInsert Then Range.Replace("") Else If Type = WdRevisionType.wdRevisionDelete Then Range.Replace(DeletedText)
        Doc.Data.TrackRevisions = bTrack
    End Sub
End Class

Public Class Revisions
    Inherits ItemList(Of Revision)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Revision)
        For Each oRevision In pioDocument.Data.RevisionList : oRevision.Doc = pioDocument : Next
        Return pioDocument.Data.RevisionList.OrderBy(Function(r) r.Start).ToList()
    End Function

    Public Sub AcceptAll()
        For Each oRevision As Revision In Me : oRevision.Accept() : Next
    End Sub

    Public Sub RejectAll()
        For Each oRevision As Revision In Me : oRevision.Reject() : Next
    End Sub
End Class

' ---- sections, headers and footers, page setup ----

<Serializable>
Public Class Section
    ''' <summary>Where the section break that ends it stands in the main text (-1 for the last section).</summary>
    Friend BreakAt As Integer = -1
    Friend ReadOnly HeaderList As New Dictionary(Of WdHeaderFooterIndex, HeaderFooter)
    Friend ReadOnly FooterList As New Dictionary(Of WdHeaderFooterIndex, HeaderFooter)
    Public ReadOnly Property PageSetup As New PageSetup

    Public ReadOnly Property Headers As HeadersFooters
        Get
            Return New HeadersFooters(HeaderList)
        End Get
    End Property

    Public ReadOnly Property Footers As HeadersFooters
        Get
            Return New HeadersFooters(FooterList)
        End Get
    End Property
End Class

Public Class Sections
    Inherits ItemList(Of Section)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Section)
        For Each oSection In pioDocument.Data.Sections : oSection.PageSetup.Doc = pioDocument.Data : Next
        Return pioDocument.Data.Sections
    End Function

    ''' <summary>Ends the last section with a section break (a page break in the text) and starts a new one.</summary>
    Public Function Add(Optional ByRef Range As Object = Nothing, Optional ByRef Start As Object = Nothing) As Section
        ' Range and Start are ignored: the break always goes at the end of the main text, where
        ' Word puts it at Range with Start as its type.
        Dim oBreak As Range = pioDocument.Content
        oBreak.InsertAfter(ChrW(12))
        pioDocument.Data.Sections.Last().BreakAt = oBreak.End - 1
        pioDocument.Data.Sections.Add(New Section)
        Return Last
    End Function

    Public ReadOnly Property First As Section
        Get
            Return Item(1)
        End Get
    End Property

    Public ReadOnly Property Last As Section
        Get
            Return Item(Count)
        End Get
    End Property
End Class

Public Class HeadersFooters
    Implements IEnumerable
    Private ReadOnly pioList As Dictionary(Of WdHeaderFooterIndex, HeaderFooter)

    Friend Sub New(ByVal list As Dictionary(Of WdHeaderFooterIndex, HeaderFooter))
        pioList = list
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As WdHeaderFooterIndex) As HeaderFooter
        Get
            If Not pioList.ContainsKey(Index) Then pioList(Index) = New HeaderFooter
            Return pioList(Index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return 3
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return {Item(WdHeaderFooterIndex.wdHeaderFooterPrimary), Item(WdHeaderFooterIndex.wdHeaderFooterFirstPage), Item(WdHeaderFooterIndex.wdHeaderFooterEvenPages)}.GetEnumerator()
    End Function
End Class

<Serializable>
Public Class HeaderFooter
    Friend ReadOnly Text As New Story(vbCr)
    Friend ReadOnly ShapeList As New List(Of Shape)
    Public Property LinkToPrevious As Boolean = True

    Public ReadOnly Property Range As Range
        Get
            Return New Range(Nothing, Text, 0, Text.Text.Length)
        End Get
    End Property

    Public ReadOnly Property PageNumbers As PageNumbers
        Get
            Return New PageNumbers(Me)
        End Get
    End Property

    Public ReadOnly Property Shapes As Shapes
        Get
            Return New Shapes(ShapeList)
        End Get
    End Property
End Class

''' <summary>A page number of a header or footer: a PAGE field in its text.</summary>
Public Class PageNumber
    Friend Sub New(ByVal alignment As Integer)
        Me.Alignment = alignment
    End Sub
    Public Property Alignment As Integer
End Class

Public Class PageNumbers
    Inherits ItemList(Of PageNumber)
    Private ReadOnly pioOwner As HeaderFooter

    Friend Sub New(ByVal owner As HeaderFooter)
        pioOwner = owner
    End Sub

    Friend Overrides Function Items() As IList(Of PageNumber)
        Return New Fields(Nothing, pioOwner.Range).Cast(Of Field)().Where(Function(f) f.Type = WdFieldType.wdFieldPage).Select(Function(f) New PageNumber(pioOwner.Range.ParagraphFormat.Alignment)).ToList()
    End Function

    ''' <summary>Adds a PAGE field at the end of the header or footer, aligned as asked.</summary>
    Public Function Add(Optional ByRef PageNumberAlignment As Object = Nothing, Optional ByRef FirstPage As Object = Nothing) As PageNumber
        Dim oRange As Range = pioOwner.Range
        ' FirstPage is ignored, so the number also shows on the first page, and with no
        ' PageNumberAlignment the paragraph keeps its alignment, where Word aligns right by
        ' default.
        oRange.InsertAfter(ChrW(19) & " PAGE " & ChrW(21))
        If PageNumberAlignment IsNot Nothing Then oRange.ParagraphFormat.Alignment = CType(PageNumberAlignment, WdParagraphAlignment)
        Return New PageNumber(oRange.ParagraphFormat.Alignment)
    End Function
End Class

<Serializable>
Public Class PageSetup
    <NonSerialized> Friend Doc As DocData
    Public Property DifferentFirstPageHeaderFooter As Integer

    ''' <summary>Different odd and even pages: one setting for the whole document, through any section's page setup.</summary>
    Public Property OddAndEvenPagesHeaderFooter As Integer
        Get
            Return Doc.OddAndEvenPages
        End Get
        Set(ByVal value As Integer)
            Doc.OddAndEvenPages = value
        End Set
    End Property

    Public Property Orientation As WdOrientation = WdOrientation.wdOrientPortrait
    Public Property TopMargin As Single = 70.85F
    Public Property BottomMargin As Single = 70.85F
    Public Property LeftMargin As Single = 70.85F
    Public Property RightMargin As Single = 70.85F
    Public ReadOnly Property TextColumns As New TextColumns
End Class

<Serializable>
Public Class TextColumns
    Private pioCount As Integer = 1

    Public ReadOnly Property Count As Integer
        Get
            Return pioCount
        End Get
    End Property

    Public Sub SetCount(ByVal NumColumns As Integer)
        pioCount = NumColumns
    End Sub
End Class

' ---- shapes and pictures ----

<Serializable>
Public Class ColorFormat
    Public Property RGB As Integer
    Public Property ObjectThemeColor As WdThemeColorIndex = WdThemeColorIndex.wdNotThemeColor
    Public Property TintAndShade As Single
End Class

<Serializable>
Public Class FillFormat
    Public Property Visible As MsoTriState = MsoTriState.msoTrue
    Public ReadOnly Property ForeColor As New ColorFormat
    Public ReadOnly Property BackColor As New ColorFormat
End Class

<Serializable>
Public Class LineFormat
    Public Property Visible As MsoTriState = MsoTriState.msoTrue
    Public Property DashStyle As MsoLineDashStyle = MsoLineDashStyle.msoLineSolid
    Public Property Style As MsoLineStyle = MsoLineStyle.msoLineSingle
    Public Property Transparency As Single
    Public Property Weight As Single = 0.75F
    Public ReadOnly Property ForeColor As New ColorFormat
End Class

<Serializable>
Public Class ShadowFormat
    Public Property Visible As MsoTriState = MsoTriState.msoFalse
    Public Property Blur As Single
    Public Property OffsetX As Single
    Public Property OffsetY As Single
    Public Property RotateWithShape As MsoTriState = MsoTriState.msoFalse
    Public Property Style As MsoShadowStyle = MsoShadowStyle.msoShadowStyleOuterShadow
    Public Property Transparency As Single
    Public Property Type As MsoShadowType = MsoShadowType.msoShadowMixed
    Public ReadOnly Property ForeColor As New ColorFormat
End Class

<Serializable>
Public Class PictureFormat
    Public Property Brightness As Single = 0.5F
    Public Property Contrast As Single = 0.5F
    Public Property ColorType As MsoPictureColorType = MsoPictureColorType.msoPictureAutomatic
    Public Property CropBottom As Single
    Public Property CropLeft As Single
    Public Property CropRight As Single
    Public Property CropTop As Single
End Class

<Serializable>
Public Class WrapFormat
    Public Property DistanceRight As Single
    Public Property DistanceLeft As Single
    Public Property DistanceTop As Single
    Public Property DistanceBottom As Single
End Class

''' <summary>A floating drawing (autoshape or picture).</summary>
<Serializable>
Public Class Shape
    Public Property Name As String = ""
    Public Property AutoShapeType As Integer = 1
    Public Property Width As Single
    Public Property Height As Single
    Public Property Left As Single
    Public Property Top As Single
    Public ReadOnly Property Fill As New FillFormat
    Public ReadOnly Property Line As New LineFormat
    Public ReadOnly Property Shadow As New ShadowFormat
    Public ReadOnly Property PictureFormat As New PictureFormat
    Public ReadOnly Property WrapFormat As New WrapFormat
    <NonSerialized> Friend Owner As List(Of Shape)

    Public Sub Delete()
        Owner.Remove(Me)
    End Sub
End Class

Public Class Shapes
    Inherits ItemList(Of Shape)
    Private ReadOnly pioDocument As _Document
    Private ReadOnly pioOwnList As List(Of Shape)

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Sub New(ByVal list As List(Of Shape))
        pioOwnList = list
    End Sub

    Private ReadOnly Property pioList As List(Of Shape)
        Get
            Return If(pioOwnList, pioDocument.Data.ShapeList)
        End Get
    End Property

    Friend Overrides Function Items() As IList(Of Shape)
        For Each oShape In pioList : oShape.Owner = pioList : Next
        Return pioList
    End Function

    Public Function AddShape(ByVal Type As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single, Optional ByRef Anchor As Object = Nothing) As Shape
        Dim oShape As New Shape With {.AutoShapeType = Type, .Left = Left, .Top = Top, .Width = Width, .Height = Height, .Name = "Shape " & (pioList.Count + 1)}
        pioList.Add(oShape)
        Return oShape
    End Function
End Class

''' <summary>A picture in the line of text.</summary>
<Serializable>
Public Class InlineShape
    Public Property Width As Single = 100
    Public Property Height As Single = 100
    Public ReadOnly Property Line As New LineFormat With {.Visible = MsoTriState.msoFalse}
    Public ReadOnly Property Shadow As New ShadowFormat
    Public ReadOnly Property PictureFormat As New PictureFormat
End Class

Public Class InlineShapes
    Inherits ItemList(Of InlineShape)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of InlineShape)
        If pioDocument Is Nothing Then Return New List(Of InlineShape)
        Return pioDocument.Data.InlineShapeList
    End Function

    Public Function AddPicture(ByVal FileName As String, Optional ByRef LinkToFile As Object = Nothing, Optional ByRef SaveWithDocument As Object = Nothing, Optional ByRef Range As Object = Nothing) As InlineShape
        If Not IO.File.Exists(FileName) Then Throw New COMException("The file could not be found: " & FileName)
        ' The picture is not read, so it keeps a fixed 100 by 100 size and goes into no text; Word
        ' sizes it from the file and puts it at Range.
        Dim oShape As New InlineShape
        pioDocument.Data.InlineShapeList.Add(oShape)
        pioDocument.Touch()
        Return oShape
    End Function
End Class

' ---- controls, notes, indexes, tables of contents, sub-documents ----

<Serializable>
Public Class ContentControl
    Public Property Type As WdContentControlType
    Public Property Title As String = ""
End Class

Public Class ContentControls
    Inherits ItemList(Of ContentControl)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of ContentControl)
        If pioDocument Is Nothing Then Return New List(Of ContentControl)
        Return pioDocument.Data.ContentControlList
    End Function

    Public Function Add(Optional ByRef Type As Object = Nothing, Optional ByRef Range As Object = Nothing) As ContentControl
        ' Range is ignored, so no text is enclosed, where Word puts the control around Range or
        ' the selection.
        Dim oControl As New ContentControl With {.Type = If(Type Is Nothing, WdContentControlType.wdContentControlRichText, CType(Type, WdContentControlType))}
        pioDocument.Data.ContentControlList.Add(oControl)
        Return oControl
    End Function
End Class

<Serializable>
Public Class FormField
    Public Property Name As String = ""
    Public Property Type As Integer = 71
End Class

Public Class FormFields
    Inherits ItemList(Of FormField)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of FormField)
        Return pioDocument.Data.FormFieldList
    End Function

    Public Function Add(ByVal Range As Range, ByVal Type As Integer) As FormField
        ' Each form field is named Check plus its position whatever its Type, and Range is
        ' ignored; Word names a field by its kind and puts it in the text at Range.
        Dim oField As New FormField With {.Type = Type, .Name = "Check" & (Count + 1)}
        pioDocument.Data.FormFieldList.Add(oField)
        pioDocument.Touch()
        Return oField
    End Function
End Class

Public Class Footnotes
    Inherits ItemList(Of String)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of String)
        Return pioDocument.Data.FootnoteList
    End Function

    Public Property NumberStyle As WdNoteNumberStyle
        Get
            Return pioDocument.Data.FootnoteStyle
        End Get
        Set(ByVal value As WdNoteNumberStyle)
            pioDocument.Data.FootnoteStyle = value
        End Set
    End Property

    Public Sub Add(ByVal Range As Range, Optional ByRef Reference As Object = Nothing, Optional ByRef Text As Object = Nothing)
        ' Range and Reference are ignored: only the note text is listed and no reference mark goes
        ' into the document text, where Word puts one at Range.
        pioDocument.Data.FootnoteList.Add(If(Text Is Nothing, "", CStr(Text)))
        pioDocument.Touch()
    End Sub
End Class

<Serializable>
Public Class Index
    Public Property NumberOfColumns As Integer = 2
    Public Property HeadingSeparator As WdHeadingSeparator
End Class

Public Class Indexes
    Inherits ItemList(Of Index)
    Private ReadOnly pioDocument As _Document
    Private pioFormat As WdIndexFormat = WdIndexFormat.wdIndexTemplate

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Index)
        Return pioDocument.Data.IndexList
    End Function

    Public Property Format As WdIndexFormat
        Get
            Return pioFormat
        End Get
        Set(ByVal value As WdIndexFormat)
            pioFormat = value
        End Set
    End Property

    Public Function Add(ByVal Range As Range, Optional ByRef HeadingSeparator As Object = Nothing, Optional ByRef RightAlignPageNumbers As Object = Nothing, Optional ByRef Type As Object = Nothing, Optional ByRef NumberOfColumns As Object = Nothing, Optional ByRef AccentedLetters As Object = Nothing) As Index
        ' Only the index's settings are listed: no INDEX field goes into the text at Range, and
        ' RightAlignPageNumbers, Type and AccentedLetters are ignored, unlike Word.
        Dim oIndex As New Index With {.NumberOfColumns = If(NumberOfColumns Is Nothing, 2, CInt(NumberOfColumns)), .HeadingSeparator = If(HeadingSeparator Is Nothing, WdHeadingSeparator.wdHeadingSeparatorBlankLine, CType(HeadingSeparator, WdHeadingSeparator))}
        pioDocument.Data.IndexList.Add(oIndex)
        pioDocument.Touch()
        Return oIndex
    End Function
End Class

<Serializable>
Public Class TableOfContents
    Public Function Update() As Boolean
        Return True
    End Function
End Class

Public Class TablesOfContents
    Inherits ItemList(Of TableOfContents)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of TableOfContents)
        Return pioDocument.Data.TocList
    End Function

    Public Function Add(ByVal Range As Range, Optional ByRef UseHeadingStyles As Object = Nothing) As TableOfContents
        ' No TOC field is put at Range and UseHeadingStyles is ignored; Word builds the table of
        ' contents in the text at Range.
        Dim oToc As New TableOfContents
        pioDocument.Data.TocList.Add(oToc)
        pioDocument.Touch()
        Return oToc
    End Function
End Class

''' <summary>Documents inserted in a master document; names relative to the master's folder.</summary>
Public Class Subdocuments
    Private ReadOnly pioRange As Range

    Friend Sub New(ByVal range As Range)
        pioRange = range
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return pioRange.Doc.Data.Subdocs.Count
        End Get
    End Property

    Public Sub AddFromFile(ByRef Name As Object, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing, Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing)
        Dim sFile As String = IO.Path.Combine(pioRange.Doc.App.OpenDirectory, CStr(Name))
        If Not IO.File.Exists(sFile) Then Throw New COMException("The file could not be found: " & sFile)
        ' Only the full path is recorded; Word inserts the file's contents at the range as a
        ' subdocument.
        pioRange.Doc.Data.Subdocs.Add(IO.Path.GetFullPath(sFile))
        pioRange.Doc.Touch()
    End Sub
End Class

' ---- mail merge, envelope, bibliography ----

Public Class MailMerge
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Public Property MainDocumentType As WdMailMergeMainDocType
        Get
            Return pioDocument.Data.MergeType
        End Get
        Set(ByVal value As WdMailMergeMainDocType)
            pioDocument.Data.MergeType = value
            pioDocument.Touch()
        End Set
    End Property

    Public Property ViewMailMergeFieldCodes As Integer
        Get
            Return If(pioDocument.Data.MergeFieldCodes, -1, 0)
        End Get
        Set(ByVal value As Integer)
            pioDocument.Data.MergeFieldCodes = value <> 0
        End Set
    End Property

    Public ReadOnly Property DataSource As MailMergeDataSource
        Get
            Return New MailMergeDataSource(pioDocument.Data.MergeSource)
        End Get
    End Property

    ''' <summary>What the document is in the merge: plain, a main document, with its data source.</summary>
    Public ReadOnly Property State As WdMailMergeState
        Get
            If pioDocument.Data.MergeType = WdMailMergeMainDocType.wdNotAMergeDocument Then Return WdMailMergeState.wdNormalDocument
            If pioDocument.Data.MergeSource = "" Then Return WdMailMergeState.wdMainDocumentOnly
            Return WdMailMergeState.wdMainAndDataSource
        End Get
    End Property

    ''' <summary>Merges the main document with its data source (the records are the rows after the header row of the
    ''' source's first table): a new document (Letters1, Labels1...) with one section per record.</summary>
    Public Sub Execute(Optional ByRef Pause As Object = Nothing)
        If pioDocument.Data.MergeSource = "" Then Throw New COMException("This document has no data source.")
        Dim oSource As Document = Document.Load(pioDocument.App, pioDocument.Data.MergeSource)
        Dim iRecords As Integer = If(oSource.Data.TableList.Count > 0, oSource.Data.TableList(0).RowList.Count - 1, 0)
        Dim sPrefix As String = {"Letters", "Labels", "Envelopes", "Catalog"}(Math.Max(0, CInt(pioDocument.Data.MergeType)))
        Dim oMerged As New Document(pioDocument.App, New DocData)
        oMerged.NewName = sPrefix & (pioDocument.App.DocumentList.Where(Function(d) d.Name.StartsWith(sPrefix)).Count() + 1)
        ' MERGEFIELD values are not filled in: every record gets the main text unchanged, and
        ' Pause is ignored; Word puts each record's values into the merge fields.
        Dim sMain As String = pioDocument.Data.Body.Text
        oMerged.Data.Body = New Story(String.Join(ChrW(12), Enumerable.Repeat(sMain.TrimEnd(vbCr(0)), Math.Max(1, iRecords))) & vbCr)
        For i As Integer = 2 To iRecords
            ' Records are always parted by section breaks, also for a catalog, where Word puts
            ' catalog records one after another in one section.
            oMerged.Data.Sections.Last().BreakAt = (i - 1) * sMain.TrimEnd(vbCr(0)).Length + i - 2
            oMerged.Data.Sections.Add(New Section)
        Next
        pioDocument.App.DocumentList.Add(oMerged)
        oMerged.Activate()
    End Sub

    Public Sub OpenDataSource(ByVal Name As String, Optional ByRef Format As Object = Nothing, Optional ByRef ConfirmConversions As Object = Nothing, Optional ByRef [ReadOnly] As Object = Nothing, Optional ByRef LinkToSource As Object = Nothing, Optional ByRef AddToRecentFiles As Object = Nothing, Optional ByRef PasswordDocument As Object = Nothing, Optional ByRef PasswordTemplate As Object = Nothing, Optional ByRef Revert As Object = Nothing, Optional ByRef WritePasswordDocument As Object = Nothing, Optional ByRef WritePasswordTemplate As Object = Nothing, Optional ByRef Connection As Object = Nothing, Optional ByRef SQLStatement As Object = Nothing, Optional ByRef SQLStatement1 As Object = Nothing, Optional ByRef OpenExclusive As Object = Nothing, Optional ByRef SubType As Object = Nothing)
        If Not IO.File.Exists(Name) Then Throw New COMException("The file could not be found: " & Name)
        If pioDocument.Data.MergeType = WdMailMergeMainDocType.wdNotAMergeDocument Then pioDocument.Data.MergeType = WdMailMergeMainDocType.wdFormLetters
        ' Only the full path is kept and the file is read at Execute; Format, Connection, the SQL
        ' statements and passwords are ignored, where Word opens the source here.
        pioDocument.Data.MergeSource = IO.Path.GetFullPath(Name)
        pioDocument.Touch()
    End Sub
End Class

Public Class MailMergeDataSource
    Friend Sub New(ByVal file As String)
        Name = file
    End Sub
    Public ReadOnly Property Name As String
End Class

<Serializable>
Public Class Envelope
    Friend ReadOnly AddressText As New Story("")
    Friend ReadOnly ReturnText As New Story("")
    Public Property DefaultSize As String = "C5"

    Friend Inserted As Boolean

    ''' <summary>The addresses exist once the envelope was added to the document (else Word's error 5852).</summary>
    Public ReadOnly Property Address As Range
        Get
            If Not Inserted Then Throw New COMException("This document has no envelope.", -2146822436)
            Return New Range(Nothing, AddressText, 0, AddressText.Text.Length)
        End Get
    End Property

    Public ReadOnly Property ReturnAddress As Range
        Get
            If Not Inserted Then Throw New COMException("This document has no envelope.", -2146822436)
            Return New Range(Nothing, ReturnText, 0, ReturnText.Text.Length)
        End Get
    End Property

    ''' <summary>Adds the envelope to the document with its addresses.</summary>
    Public Sub Insert(Optional ByRef ExtractAddress As Object = Nothing, Optional ByRef Address As Object = Nothing, Optional ByRef AutoText As Object = Nothing, Optional ByRef OmitReturnAddress As Object = Nothing, Optional ByRef ReturnAddress As Object = Nothing, Optional ByRef ReturnAutoText As Object = Nothing, Optional ByRef PrintBarCode As Object = Nothing, Optional ByRef PrintFIMA As Object = Nothing, Optional ByRef Size As Object = Nothing)
        ' Only the texts are kept: no envelope goes into the document, and ExtractAddress,
        ' AutoText, PrintBarCode, PrintFIMA and Size are ignored, where Word adds the envelope at
        ' the document's start.
        AddressText.Text = If(Address Is Nothing, "", CStr(Address))
        ReturnText.Text = If(ReturnAddress Is Nothing OrElse (OmitReturnAddress IsNot Nothing AndAlso CBool(OmitReturnAddress)), "", CStr(ReturnAddress))
        Inserted = True
    End Sub
End Class

<Serializable>
Public Class Source
    Public Property Tag As String = ""
    Public Property XML As String = ""
End Class

Public Class Sources
    Inherits ItemList(Of Source)
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Friend Overrides Function Items() As IList(Of Source)
        Return pioDocument.Data.Sources
    End Function

    Public Sub Add(ByVal Data As String)
        Dim oXml = XElement.Parse(Data)
        Dim oTag = oXml.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Tag")
        pioDocument.Data.Sources.Add(New Source With {.XML = Data, .Tag = If(oTag Is Nothing, "", oTag.Value)})
        pioDocument.Touch()
    End Sub
End Class

Public Class Bibliography
    Private ReadOnly pioDocument As _Document

    Friend Sub New(ByVal document As _Document)
        pioDocument = document
    End Sub

    Public ReadOnly Property Sources As Sources
        Get
            Return New Sources(pioDocument)
        End Get
    End Property
End Class

' ---- templates and building blocks ----

<Serializable>
Public Class BuildingBlock
    Public Property Name As String = ""
    Public Property Value As String = ""
    Public Property InsertOptions As WdBuildingBlockInsertOptions
    Friend CategoryName As String = "General"
    Friend TypeName As String = "AutoText"
    <NonSerialized> Friend Owner As Template

    Public ReadOnly Property Category As Category
        Get
            Return New Category With {.Name = CategoryName}
        End Get
    End Property

    Public ReadOnly Property Type As BuildingBlockType
        Get
            Return New BuildingBlockType With {.Name = TypeName}
        End Get
    End Property

    ''' <summary>Removes the entry from its template (the file changes when the template is saved).</summary>
    Public Sub Delete()
        Owner.Remove(Me)
    End Sub

    Public Function Insert(ByVal Where As Range, Optional ByRef RichText As Object = Nothing) As Range
        ' The value goes in as plain text in place of Where, and RichText and InsertOptions are
        ' ignored; Word inserts the entry's formatted content and, per InsertOptions, as whole
        ' paragraphs or pages.
        Where.Text = Value
        Return Where
    End Function
End Class

Public Class Category
    Public Property Name As String
End Class

Public Class BuildingBlockType
    Public Property Name As String
End Class

''' <summary>A template file: a saved document whose building blocks (AutoText...) other documents use.</summary>
Public Class Template
    Private ReadOnly pioApplication As _Application
    Private ReadOnly pioFile As String

    Friend Sub New(ByVal application As _Application, ByVal file As String)
        pioApplication = application
        pioFile = file
    End Sub

    Public ReadOnly Property FullName As String
        Get
            Return pioFile
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(pioFile)
        End Get
    End Property

    ''' <summary>The open document of the template file, or the template Word holds with changes not saved yet,
    ''' or the file's saved state.</summary>
    Private Function Source() As Document
        Dim oOpen As Document = pioApplication.DocumentList.FirstOrDefault(Function(d) String.Equals(d.FullName, pioFile, StringComparison.OrdinalIgnoreCase))
        If oOpen IsNot Nothing OrElse pioApplication.ChangedTemplates.TryGetValue(pioFile, oOpen) Then Return oOpen
        If IO.File.Exists(pioFile) Then Return Document.Load(pioApplication, pioFile)
        Return New Document(pioApplication, New DocData)
    End Function

    Public ReadOnly Property BuildingBlockEntries As BuildingBlockEntries
        Get
            Dim oBlocks As List(Of BuildingBlock) = Source().Data.BuildingBlocks
            For Each oBlock In oBlocks : oBlock.Owner = Me : Next
            Return New BuildingBlockEntries(Me, oBlocks)
        End Get
    End Property

    ''' <summary>A change to the template Word holds: the file changes when the template is saved.</summary>
    Private Sub Change(ByVal edit As Action(Of List(Of BuildingBlock)))
        Dim oDocument As Document = Source()
        edit(oDocument.Data.BuildingBlocks)
        oDocument.FilePath = pioFile
        oDocument.Touch()
        If Not pioApplication.DocumentList.Contains(oDocument) Then pioApplication.ChangedTemplates(pioFile) = oDocument
    End Sub

    Friend Sub Remove(ByVal block As BuildingBlock)
        Change(Sub(l) l.RemoveAll(Function(b) b.Name = block.Name AndAlso b.CategoryName = block.CategoryName))
    End Sub

    Friend Sub Add(ByVal block As BuildingBlock)
        Change(Sub(l) l.Add(block))
    End Sub

    Public Sub Save()
        Dim oDocument As Document = Source()
        oDocument.FilePath = pioFile
        oDocument.Save()
        pioApplication.ChangedTemplates.Remove(pioFile)
    End Sub
End Class

Public Class BuildingBlockEntries
    Inherits ItemList(Of BuildingBlock)
    Private ReadOnly pioTemplate As Template
    Private ReadOnly pioList As List(Of BuildingBlock)

    Friend Sub New(ByVal template As Template, ByVal list As List(Of BuildingBlock))
        pioTemplate = template
        pioList = list
    End Sub

    Friend Overrides Function Items() As IList(Of BuildingBlock)
        Return pioList
    End Function

    ''' <summary>Adds an AutoText-like entry holding the range's text to the template (saved with it).</summary>
    Public Function Add(ByVal Name As String, ByVal Type As Integer, ByVal Category As String, ByVal Range As Range, Optional ByRef Description As Object = Nothing, Optional ByVal InsertOptions As WdBuildingBlockInsertOptions = WdBuildingBlockInsertOptions.wdInsertContent) As BuildingBlock
        ' Type and Description are ignored, so every entry is of the AutoText type, and only the
        ' range's plain text is kept, where Word stores the entry under Type with its formatting.
        Dim oBlock As New BuildingBlock With {.Name = Name, .CategoryName = Category, .Value = Range.Text, .InsertOptions = InsertOptions, .Owner = pioTemplate}
        pioTemplate.Add(oBlock)
        Return oBlock
    End Function
End Class
