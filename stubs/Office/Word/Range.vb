' Stand-in for Microsoft.Office.Interop.Word (Word 2007): text. A story (the main text, a header, a cell) is a
' string whose paragraphs end with Chr(13), with one format per paragraph; a Range is a span of a story.
Imports System.Runtime.InteropServices

''' <summary>
''' Word text is modelled as Story strings, each with one ParagraphFormat per paragraph ending in
''' Chr(13). Range, Paragraphs, Words, Characters, Font and Selection all work on character offsets
''' into a story. Range.Replace is the single edit path: it keeps paragraph formats and the main
''' text's bookmarks, comments, revisions and section breaks in step with each change.
''' </summary>
<Serializable>
Friend Class Story
    Public Text As String
    Public Paras As New List(Of ParagraphFormat)

    Public Sub New(ByVal initial As String)
        Text = initial
        Sync()
    End Sub

    ''' <summary>Keeps one format per paragraph: new paragraphs copy the format of the one they split.</summary>
    Friend Sub Sync()
        Dim iCount As Integer = Math.Max(1, Text.Count(Function(c) c = vbCr(0)) + If(Text.EndsWith(vbCr), 0, 1))
        While Paras.Count < iCount
            Paras.Add(If(Paras.Count = 0, New ParagraphFormat, Paras(Paras.Count - 1).Clone()))
        End While
        While Paras.Count > iCount
            Paras.RemoveAt(Paras.Count - 1)
        End While
    End Sub

    Friend Function ParagraphIndex(ByVal position As Integer) As Integer
        Return Text.Substring(0, Math.Min(Math.Max(position, 0), Text.Length)).Count(Function(c) c = vbCr(0))
    End Function

    Friend Function ParagraphStart(ByVal index As Integer) As Integer
        Dim iPosition As Integer = 0
        For i As Integer = 1 To index
            iPosition = Text.IndexOf(vbCr, iPosition) + 1
        Next
        Return iPosition
    End Function

    Friend Function ParagraphEnd(ByVal index As Integer) As Integer
        Dim iEnd As Integer = Text.IndexOf(vbCr, ParagraphStart(index))
        Return If(iEnd < 0, Text.Length, iEnd + 1)
    End Function
End Class

Public Class Range
    Friend ReadOnly Doc As _Document
    Friend ReadOnly Story As Story
    Private pioStart As Integer
    Private pioEnd As Integer
    ''' <summary>Set when the range is a table's or a cell's.</summary>
    Friend Table As Table
    Friend Cell As Cell
    ''' <summary>Set when the range is a row's or a table's: the cells it spans.</summary>
    Friend CellGroup As List(Of Cell)

    Friend Sub New(ByVal document As _Document, ByVal textStory As Story, ByVal start As Integer, ByVal [end] As Integer)
        Doc = document
        Story = textStory
        pioStart = Math.Max(0, Math.Min(start, textStory.Text.Length))
        pioEnd = Math.Max(pioStart, Math.Min([end], textStory.Text.Length))
    End Sub

    Public Property Start As Integer
        Get
            Return pioStart
        End Get
        Set(ByVal value As Integer)
            pioStart = Math.Max(0, Math.Min(value, Story.Text.Length))
            If pioEnd < pioStart Then pioEnd = pioStart
        End Set
    End Property

    Public Property [End] As Integer
        Get
            Return pioEnd
        End Get
        Set(ByVal value As Integer)
            ' Setting End below Start clamps End up to Start here, whereas Word moves Start down
            ' to the new End.
            pioEnd = Math.Max(pioStart, Math.Min(value, Story.Text.Length))
        End Set
    End Property

    Public ReadOnly Property Document As Document
        Get
            Return CType(Doc, Document)
        End Get
    End Property

    ''' <summary>The text; a cell's text ends with the end-of-cell mark Chr(13) &amp; Chr(7).</summary>
    Public Property Text As String
        Get
            Dim sText As String = Rendered(Story.Text.Substring(pioStart, pioEnd - pioStart))
            If Cell IsNot Nothing Then sText = sText & ChrW(13) & ChrW(7)
            Return sText
        End Get
        Set(ByVal value As String)
            ' A story's last paragraph mark stays, as in Word.
            If pioEnd > pioStart AndAlso pioEnd = Story.Text.Length AndAlso Story.Text.EndsWith(vbCr) AndAlso Not If(value, "").EndsWith(vbCr) Then pioEnd -= 1
            Replace(If(value, ""))
        End Set
    End Property

    ''' <summary>Fields show their codes when the active window shows field codes, else their results.</summary>
    Private Function Rendered(ByVal text As String) As String
        If Not text.Contains(ChrW(19)) Then Return text
        Dim oApplication As _Application = _Application.Current
        If oApplication IsNot Nothing AndAlso oApplication.ActiveDoc IsNot Nothing AndAlso oApplication.ActiveDoc.ActiveWindow.View.ShowFieldCodes Then Return text
        Return System.Text.RegularExpressions.Regex.Replace(text, ChrW(19) & "([^" & ChrW(21) & "]*)" & ChrW(21), Function(m) FieldResult(m.Groups(1).Value, pioStart + m.Index))
    End Function

    ''' <summary>A field's result: the number of the page it stands on, the sum of the numbers above a formula's cell,
    ''' a merge field's name.</summary>
    Private Function FieldResult(ByVal code As String, ByVal position As Integer) As String
        Dim sCode As String = code.Trim()
        If sCode.StartsWith("=") AndAlso Cell IsNot Nothing AndAlso sCode.Replace(" ", "").ToUpperInvariant() = "=SUM(ABOVE)" Then
            Dim dSum As Double = 0
            For Each oRow As Row In Cell.Owner.RowList
                If oRow.CellList.Contains(Cell) Then Exit For
                For Each oCell As Cell In oRow.CellList.Where(Function(c) c.ColumnIndex = Cell.ColumnIndex)
                    Dim dValue As Double
                    If Double.TryParse(oCell.Text.Text.Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, dValue) Then dSum += dValue
                Next
            Next
            Return dSum.ToString(Globalization.CultureInfo.CurrentCulture)
        End If
        ' PAGE gives 1 in every story but the main text, so a header's page field always shows 1,
        ' while Word shows the page the header is printed on.
        If sCode.StartsWith("PAGE ", StringComparison.OrdinalIgnoreCase) OrElse sCode.Equals("PAGE", StringComparison.OrdinalIgnoreCase) Then Return If(Doc IsNot Nothing AndAlso Story Is Doc.Data.Body, Doc.PageOf(position), 1).ToString()
        ' A merge field shows its field's name between chevrons (the stand-in previews no record).
        If sCode.StartsWith("MERGEFIELD ", StringComparison.OrdinalIgnoreCase) Then Return ChrW(171) & sCode.Substring(11).Trim().Trim(""""c) & ChrW(187)
        ' Any other field shows an empty string here, where Word shows the field's last computed
        ' result.
        Return ""
    End Function

    ''' <summary>Replaces the range's text, moving what follows (bookmarks, fields, comments...) with it.</summary>
    Friend Sub Replace(ByVal value As String)
        Dim iDelta As Integer = value.Length - (pioEnd - pioStart)
        Dim iParagraph As Integer = Math.Min(Story.ParagraphIndex(pioStart), Story.Paras.Count - 1)
        Dim iRemoved As Integer = Story.Text.Substring(pioStart, pioEnd - pioStart).Count(Function(c) c = vbCr(0))
        Dim iAdded As Integer = value.Count(Function(c) c = vbCr(0))
        Story.Text = Story.Text.Substring(0, pioStart) & value & Story.Text.Substring(pioEnd)
        For i As Integer = 1 To iRemoved
            If Story.Paras.Count > iParagraph + 1 Then Story.Paras.RemoveAt(iParagraph + 1)
        Next
        For i As Integer = 1 To iAdded
            Story.Paras.Insert(iParagraph, Story.Paras(iParagraph).Clone())
        Next
        Story.Sync()
        If Doc IsNot Nothing AndAlso Story Is Doc.Data.Body Then
            Dim iOldEnd As Integer = pioEnd
            Dim iStart As Integer = pioStart
            Dim Shift As Func(Of Integer, Integer) = Function(p) If(p >= iOldEnd, p + iDelta, If(p > iStart + value.Length, iStart + value.Length, p))
            For Each oMark As Bookmark In Doc.Data.Marks.Concat(Doc.Data.EditableRanges)
                oMark.Start = Shift(oMark.Start) : oMark.End = Shift(oMark.End)
            Next
            For Each oComment As Comment In Doc.Data.CommentList
                oComment.Start = Shift(oComment.Start) : oComment.End = Shift(oComment.End)
            Next
            For Each oRevision As Revision In Doc.Data.RevisionList
                oRevision.Start = Shift(oRevision.Start) : oRevision.End = Shift(oRevision.End)
            Next
            For Each oSection As Section In Doc.Data.Sections
                oSection.BreakAt = Shift(oSection.BreakAt)
            Next
            ' Only insertions are recorded while revisions are tracked. Deleted text is removed
            ' outright with no deletion revision, whereas Word keeps it, marked as deleted.
            If Doc.Data.TrackRevisions AndAlso value <> "" Then Doc.Data.RevisionList.Add(New Revision With {.Start = pioStart, .End = pioStart + value.Length, .Author = Doc.App.UserName, .Type = WdRevisionType.wdRevisionInsert})
        End If
        pioEnd = pioStart + value.Length
        If Doc IsNot Nothing Then Doc.Touch()
    End Sub

    ''' <summary>Inserts after the range; at the end of a story, before its last paragraph mark, as Word does.</summary>
    Public Sub InsertAfter(ByVal Text As String)
        Dim iAt As Integer = If(pioEnd = Story.Text.Length AndAlso Story.Text.EndsWith(vbCr), pioEnd - 1, pioEnd)
        Dim oEnd As New Range(Doc, Story, iAt, iAt)
        oEnd.Replace(Text)
        pioEnd = oEnd.End
    End Sub

    Public Sub InsertBefore(ByVal Text As String)
        Dim iEnd As Integer = pioEnd
        Dim oStart As New Range(Doc, Story, pioStart, pioStart)
        oStart.Replace(Text)
        pioEnd = iEnd + Text.Length
    End Sub

    ''' <summary>
    ''' Unit and Count are ignored and only the range's own text is removed. A collapsed range
    ''' therefore deletes nothing and returns 0, where Word deletes Count units from that point.
    ''' </summary>
    Public Function Delete(Optional ByRef Unit As Object = Nothing, Optional ByRef Count As Object = Nothing) As Integer
        Dim iLength As Integer = pioEnd - pioStart
        Replace("")
        Return iLength
    End Function

    Public Sub [Select]()
        ' Only the two offsets are kept, not the story, and Selection.Range reads them back
        ' through the active document. Selecting a header or cell range therefore does not select
        ' inside that story as Word does.
        If Doc IsNot Nothing Then Doc.App.Selection.SetRange(pioStart, pioEnd)
    End Sub

    Public Function Information(ByVal Type As WdInformation) As Object
        Return Doc.Information(pioEnd, Type)
    End Function

    Public ReadOnly Property Paragraphs As Paragraphs
        Get
            Return New Paragraphs(Me)
        End Get
    End Property

    Public ReadOnly Property Words As Words
        Get
            Return New Words(Me)
        End Get
    End Property

    Public ReadOnly Property Characters As Characters
        Get
            Return New Characters(Me)
        End Get
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Me)
        End Get
    End Property

    Public Property ParagraphFormat As ParagraphFormat
        Get
            Return New ParagraphFormat(Me)
        End Get
        Set(ByVal value As ParagraphFormat)
            For Each oFormat As ParagraphFormat In Formats()
                oFormat.CopyFrom(value)
            Next
        End Set
    End Property

    ''' <summary>The formats of the paragraphs the range touches.</summary>
    Friend Function Formats() As List(Of ParagraphFormat)
        If CellGroup IsNot Nothing Then Return CellGroup.SelectMany(Function(c) c.Text.Paras).ToList()
        Dim iFirst As Integer = Story.ParagraphIndex(pioStart)
        Dim iLast As Integer = Math.Max(iFirst, Story.ParagraphIndex(Math.Max(pioStart, pioEnd - 1)))
        Return Story.Paras.Skip(iFirst).Take(Math.Min(iLast, Story.Paras.Count - 1) - iFirst + 1).ToList()
    End Function

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Doc, Me)
        End Get
    End Property

    Public ReadOnly Property Cells As Cells
        Get
            If Cell IsNot Nothing Then Return New Cells(New List(Of Cell) From {Cell})
            If CellGroup IsNot Nothing Then Return New Cells(CellGroup)
            If Table Is Nothing Then Throw New COMException("The requested member of the collection does not exist.")
            Return New Cells(Table.RowList.SelectMany(Function(r) r.CellList).ToList())
        End Get
    End Property

    Public ReadOnly Property Rows As Rows
        Get
            ' With neither Table nor Cell set, this throws a NullReferenceException, where Word
            ' raises a COM error.
            Return If(Table, Cell.Owner).Rows
        End Get
    End Property

    Public ReadOnly Property Columns As Columns
        Get
            Return If(Table, Cell.Owner).Columns
        End Get
    End Property

    ''' <summary>The pictures in the line of the main text; a header, cell or comment holds none.</summary>
    Public ReadOnly Property InlineShapes As InlineShapes
        Get
            ' For main text this returns all of the document's inline shapes, not only those
            ' inside the range as Word does. ContentControls and Sections below behave the same
            ' way.
            If Doc Is Nothing OrElse Story IsNot Doc.Data.Body Then Return New InlineShapes(Nothing)
            Return Doc.InlineShapes
        End Get
    End Property

    Public ReadOnly Property ContentControls As ContentControls
        Get
            If Doc Is Nothing OrElse Story IsNot Doc.Data.Body Then Return New ContentControls(Nothing)
            Return Doc.ContentControls
        End Get
    End Property

    Public ReadOnly Property Sections As Sections
        Get
            Return Doc.Sections
        End Get
    End Property

    Public ReadOnly Property PageSetup As PageSetup
        Get
            Return Doc.PageSetup
        End Get
    End Property

    Public ReadOnly Property Subdocuments As New Subdocuments(Me)
End Class

Partial Public Class _Document
    ''' <summary>Layout facts of a position in the main text: pages end at Chr(12); lines are paragraphs.</summary>
    Friend Function Information(ByVal position As Integer, ByVal type As WdInformation) As Object
        ' Layout is estimated, not measured. For example, a position 10 characters into its
        ' paragraph with a LeftMargin of 72 gives 72 + 6 × 10 = 132 points. Every type not listed
        ' gets this horizontal estimate, unlike Word, which answers each type on its own terms.
        Select Case type
            Case WdInformation.wdActiveEndPageNumber, WdInformation.wdActiveEndAdjustedPageNumber
                Return PageOf(position)
            Case WdInformation.wdNumberOfPagesInDocument
                Return PageOf(Data.Body.Text.Length)
            Case WdInformation.wdActiveEndSectionNumber
                Return 1 + Data.Sections.Where(Function(s) s.BreakAt >= 0 AndAlso s.BreakAt < position).Count()
            Case WdInformation.wdVerticalPositionRelativeToPage
                Dim iPageStart As Integer = PageStart(PageOf(position))
                Return PageSetup.TopMargin + 14.0F * Data.Body.Text.Substring(iPageStart, Math.Max(0, position - iPageStart)).Count(Function(c) c = vbCr(0))
            Case Else
                Dim iLineStart As Integer = Data.Body.Text.LastIndexOf(vbCr, Math.Max(0, position - 1)) + 1
                Return PageSetup.LeftMargin + 6.0F * Math.Max(0, position - iLineStart)
        End Select
    End Function
End Class

Public Class Paragraphs
    Implements IEnumerable
    Private ReadOnly pioRange As Range

    Friend Sub New(ByVal range As Range)
        pioRange = range
    End Sub

    Private Function Indexes() As List(Of Integer)
        Dim iFirst As Integer = pioRange.Story.ParagraphIndex(pioRange.Start)
        Dim iLast As Integer = pioRange.Story.ParagraphIndex(Math.Max(pioRange.Start, pioRange.End - 1))
        Return Enumerable.Range(iFirst, Math.Min(iLast, pioRange.Story.Paras.Count - 1) - iFirst + 1).ToList()
    End Function

    ''' <summary>The range's paragraphs; a document's whole main text also holds its tables' cell paragraphs, row
    ''' after row, each table before the paragraph it stands at.</summary>
    Private Function List() As List(Of Paragraph)
        Dim oList As List(Of Paragraph) = Indexes().Select(Function(i) New Paragraph(pioRange.Doc, pioRange.Story, i)).ToList()
        ' Cell paragraphs are added only when the range covers the whole main text, while in Word
        ' any range that spans a table includes them.
        If pioRange.Doc Is Nothing OrElse pioRange.Story IsNot pioRange.Doc.Data.Body OrElse pioRange.Start > 0 OrElse pioRange.End < pioRange.Story.Text.Length Then Return oList
        For Each oTable As Table In pioRange.Doc.Data.TableList.AsEnumerable().Reverse().OrderByDescending(Function(t) t.Anchor)
            Dim oCells = oTable.RowList.SelectMany(Function(r) r.CellList).SelectMany(Function(c) Enumerable.Range(0, c.Text.Paras.Count).Select(Function(i) New Paragraph(pioRange.Doc, c.Text, i)))
            oList.InsertRange(Math.Min(oTable.Anchor, oList.Count), oCells)
        Next
        Return oList
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return List().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Paragraph
        Get
            Return List()(Index - 1)
        End Get
    End Property

    Public ReadOnly Property First As Paragraph
        Get
            Return Item(1)
        End Get
    End Property

    Public ReadOnly Property Last As Paragraph
        Get
            Return Item(Count)
        End Get
    End Property

    Public Property Format As ParagraphFormat
        Get
            Return pioRange.ParagraphFormat
        End Get
        Set(ByVal value As ParagraphFormat)
            pioRange.ParagraphFormat = value
        End Set
    End Property

    Public Property Alignment As WdParagraphAlignment
        Get
            Return pioRange.ParagraphFormat.Alignment
        End Get
        Set(ByVal value As WdParagraphAlignment)
            pioRange.ParagraphFormat.Alignment = value
        End Set
    End Property

    Public Property LeftIndent As Single
        Get
            Return pioRange.ParagraphFormat.LeftIndent
        End Get
        Set(ByVal value As Single)
            pioRange.ParagraphFormat.LeftIndent = value
        End Set
    End Property

    Public Property OutlineLevel As WdOutlineLevel
        Get
            Return pioRange.ParagraphFormat.OutlineLevel
        End Get
        Set(ByVal value As WdOutlineLevel)
            pioRange.ParagraphFormat.OutlineLevel = value
        End Set
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List().ToArray().GetEnumerator()
    End Function
End Class

Public Class Paragraph
    Private ReadOnly pioDocument As _Document
    Private ReadOnly pioStory As Story
    Private ReadOnly pioIndex As Integer

    Friend Sub New(ByVal document As _Document, ByVal story As Story, ByVal index As Integer)
        pioDocument = document
        pioStory = story
        pioIndex = index
    End Sub

    Public ReadOnly Property Range As Range
        Get
            Return New Range(pioDocument, pioStory, pioStory.ParagraphStart(pioIndex), pioStory.ParagraphEnd(pioIndex))
        End Get
    End Property

    Public Property Format As ParagraphFormat
        Get
            Return Range.ParagraphFormat
        End Get
        Set(ByVal value As ParagraphFormat)
            Range.ParagraphFormat = value
        End Set
    End Property

    Private ReadOnly Property Own As ParagraphFormat
        Get
            Return pioStory.Paras(pioIndex)
        End Get
    End Property

    Public Property Alignment As WdParagraphAlignment
        Get
            Return Own.Alignment
        End Get
        Set(ByVal value As WdParagraphAlignment)
            Own.Alignment = value
        End Set
    End Property

    Public Property FirstLineIndent As Single
        Get
            Return Own.FirstLineIndent
        End Get
        Set(ByVal value As Single)
            Own.FirstLineIndent = value
        End Set
    End Property

    Public Property LeftIndent As Single
        Get
            Return Own.LeftIndent
        End Get
        Set(ByVal value As Single)
            Own.LeftIndent = value
        End Set
    End Property

    Public Property OutlineLevel As WdOutlineLevel
        Get
            Return Own.OutlineLevel
        End Get
        Set(ByVal value As WdOutlineLevel)
            Own.OutlineLevel = value
        End Set
    End Property

    Public ReadOnly Property TabStops As TabStops
        Get
            Return Own.TabStops
        End Get
    End Property

    Public Property Style As Object
        Get
            Return Own.Style
        End Get
        Set(ByVal value As Object)
            Own.Style = value
        End Set
    End Property
End Class

''' <summary>A paragraph's format. Read from a range, it is the format of the range's first paragraph and
''' setting a member sets it on every paragraph of the range.</summary>
<Serializable>
Public Class ParagraphFormat
    <NonSerialized> Private pioRange As Range
    Private pioAlignment As WdParagraphAlignment
    Private pioFirstLineIndent As Single
    Private pioLeftIndent As Single
    Private pioOutlineLevel As WdOutlineLevel = WdOutlineLevel.wdOutlineLevelBodyText
    Private pioStyle As String = "Normal"
    Friend FontColor As Integer
    Friend FontItalic As Integer
    Friend FontBold As Integer
    Friend ReadOnly TabStops As New TabStops

    Public Sub New()
    End Sub

    Friend Sub New(ByVal range As Range)
        pioRange = range
    End Sub

    Friend Function Clone() As ParagraphFormat
        Return CType(MemberwiseClone(), ParagraphFormat)
    End Function

    Friend Sub CopyFrom(ByVal other As ParagraphFormat)
        ' Only alignment, first-line indent, left indent and outline level are copied. Style and
        ' tab stops are not, whereas Word's assignment carries the whole format.
        Alignment = other.Alignment : FirstLineIndent = other.FirstLineIndent : LeftIndent = other.LeftIndent : OutlineLevel = other.OutlineLevel
    End Sub

    Private Function Targets() As List(Of ParagraphFormat)
        If pioRange Is Nothing Then Return New List(Of ParagraphFormat) From {Me}
        Return pioRange.Formats()
    End Function

    Private Function First() As ParagraphFormat
        Return Targets()(0)
    End Function

    Public Property Alignment As WdParagraphAlignment
        Get
            Return If(pioRange Is Nothing, pioAlignment, First().Alignment)
        End Get
        Set(ByVal value As WdParagraphAlignment)
            For Each oFormat In Targets() : oFormat.pioAlignment = value : Next
        End Set
    End Property

    Public Property FirstLineIndent As Single
        Get
            Return If(pioRange Is Nothing, pioFirstLineIndent, First().FirstLineIndent)
        End Get
        Set(ByVal value As Single)
            For Each oFormat In Targets() : oFormat.pioFirstLineIndent = value : Next
        End Set
    End Property

    Public Property LeftIndent As Single
        Get
            Return If(pioRange Is Nothing, pioLeftIndent, First().LeftIndent)
        End Get
        Set(ByVal value As Single)
            For Each oFormat In Targets() : oFormat.pioLeftIndent = value : Next
        End Set
    End Property

    Public Property OutlineLevel As WdOutlineLevel
        Get
            Return If(pioRange Is Nothing, pioOutlineLevel, First().OutlineLevel)
        End Get
        Set(ByVal value As WdOutlineLevel)
            For Each oFormat In Targets() : oFormat.pioOutlineLevel = value : Next
        End Set
    End Property

    Friend Property Style As String
        Get
            Return If(pioRange Is Nothing, pioStyle, First().Style)
        End Get
        Set(ByVal value As String)
            For Each oFormat In Targets() : oFormat.pioStyle = value : Next
        End Set
    End Property
End Class

<Serializable>
Public Class TabStops
    Implements IEnumerable
    Friend ReadOnly Positions As New List(Of Single)

    Public ReadOnly Property Count As Integer
        Get
            Return Positions.Count
        End Get
    End Property

    Public Sub Add(ByVal Position As Single)
        Positions.Add(Position)
        ' Adding a tab at a position that already has one keeps both, whereas Word changes the tab
        ' stop already there.
        Positions.Sort()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Positions.ToArray().GetEnumerator()
    End Function
End Class

''' <summary>Character format of a range: kept per paragraph.</summary>
Public Class Font
    Private ReadOnly pioRange As Range

    Friend Sub New(ByVal range As Range)
        pioRange = range
    End Sub

    Public Property Color As Integer
        Get
            ' Where the range's paragraphs differ, this gives the first paragraph's value rather
            ' than Word's wdUndefined. The setters apply to whole paragraphs, not just the range's
            ' characters.
            Return pioRange.Formats()(0).FontColor
        End Get
        Set(ByVal value As Integer)
            For Each oFormat In pioRange.Formats() : oFormat.FontColor = value : Next
        End Set
    End Property

    Public Property Italic As Integer
        Get
            Return pioRange.Formats()(0).FontItalic
        End Get
        Set(ByVal value As Integer)
            For Each oFormat In pioRange.Formats() : oFormat.FontItalic = value : Next
        End Set
    End Property

    Public Property Bold As Integer
        Get
            Return pioRange.Formats()(0).FontBold
        End Get
        Set(ByVal value As Integer)
            For Each oFormat In pioRange.Formats() : oFormat.FontBold = value : Next
        End Set
    End Property
End Class

''' <summary>Words of a range: runs of letters or digits, each with the spaces after it, and each other character alone.</summary>
Public Class Words
    Implements IEnumerable
    Private ReadOnly pioRange As Range

    Friend Sub New(ByVal range As Range)
        pioRange = range
    End Sub

    Private Function Spans() As List(Of Range)
        Dim oSpans As New List(Of Range)
        Dim sText As String = pioRange.Story.Text
        Dim i As Integer = pioRange.Start
        While i < pioRange.End
            Dim iStart As Integer = i
            If Char.IsLetterOrDigit(sText(i)) Then
                While i < pioRange.End AndAlso Char.IsLetterOrDigit(sText(i)) : i += 1 : End While
            Else
                i += 1
            End If
            While i < pioRange.End AndAlso sText(i) = " "c : i += 1 : End While
            oSpans.Add(New Range(pioRange.Doc, pioRange.Story, iStart, i))
        End While
        Return oSpans
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Spans().Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
        Get
            Return Spans()(Index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Spans().GetEnumerator()
    End Function
End Class

Public Class Characters
    Implements IEnumerable
    Private ReadOnly pioRange As Range

    Friend Sub New(ByVal range As Range)
        pioRange = range
    End Sub

    ''' <summary>A cell's end mark counts as a character, as in Word.</summary>
    Public ReadOnly Property Count As Integer
        Get
            Return pioRange.End - pioRange.Start + If(pioRange.Cell IsNot Nothing, 1, 0)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
        Get
            Return New Range(pioRange.Doc, pioRange.Story, pioRange.Start + Index - 1, pioRange.Start + Index)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).ToArray().GetEnumerator()
    End Function
End Class

''' <summary>The insertion point or selected span in the active document.</summary>
Public Class Selection
    Private ReadOnly pioApplication As _Application
    Private pioStart As Integer
    Private pioEnd As Integer

    Friend Sub New(ByVal application As _Application)
        pioApplication = application
        Find = New Find
    End Sub

    Friend Sub SetRange(ByVal start As Integer, ByVal [end] As Integer)
        pioStart = start
        pioEnd = [end]
    End Sub

    Public ReadOnly Property Document As Document
        Get
            Return pioApplication.ActiveDocument
        End Get
    End Property

    Public ReadOnly Property Range As Range
        Get
            Return Document.Range(pioStart, pioEnd)
        End Get
    End Property

    Public ReadOnly Property Start As Integer
        Get
            Return pioStart
        End Get
    End Property

    Public ReadOnly Property [End] As Integer
        Get
            Return pioEnd
        End Get
    End Property

    Public ReadOnly Property Find As Find

    ''' <summary>The users allowed to edit the selection: the editable ranges of a protected document it lies in.</summary>
    Public ReadOnly Property Editors As Editors
        Get
            ' Count here is the number of editable ranges that enclose the selection, not the
            ' number of users or groups as in Word. Document protection is not checked.
            Return New Editors(Document.Data.EditableRanges.Where(Function(b) b.Start <= pioStart AndAlso b.End >= pioEnd).Count())
        End Get
    End Property

    Public Function Information(ByVal Type As WdInformation) As Object
        Return Document.Information(pioEnd, Type)
    End Function

    Public Sub TypeText(ByVal Text As String)
        Dim oRange As Range = Range
        oRange.Text = Text
        SetRange(oRange.End, oRange.End)
    End Sub

    Public Function HomeKey(Optional ByRef Unit As Object = Nothing, Optional ByRef Extend As Object = Nothing) As Integer
        ' Extend is ignored, so the selection always collapses, and 0 is returned where Word
        ' returns the number of characters moved. Without a Unit, the selection moves to the
        ' paragraph start, since lines are paragraphs here.
        If TypeOf Unit Is System.Reflection.Missing Then Unit = Nothing
        Dim iStart As Integer = If(Unit IsNot Nothing AndAlso CInt(Unit) = WdUnits.wdStory, 0, Document.Data.Body.ParagraphStart(Document.Data.Body.ParagraphIndex(pioStart)))
        SetRange(iStart, iStart)
        Return 0
    End Function

    Public Function EndKey(Optional ByRef Unit As Object = Nothing, Optional ByRef Extend As Object = Nothing) As Integer
        If TypeOf Unit Is System.Reflection.Missing Then Unit = Nothing
        Dim oBody As Story = Document.Data.Body
        Dim iEnd As Integer = If(Unit IsNot Nothing AndAlso CInt(Unit) = WdUnits.wdStory, oBody.Text.Length - 1, oBody.ParagraphEnd(oBody.ParagraphIndex(pioEnd)) - 1)
        SetRange(Math.Max(0, iEnd), Math.Max(0, iEnd))
        Return 0
    End Function

    ''' <summary>Moves to a bookmark (by Name), a page or a line (by Count, or by its number as Name).</summary>
    Public Function [GoTo](Optional ByRef What As Object = Nothing, Optional ByRef Which As Object = Nothing, Optional ByRef Count As Object = Nothing, Optional ByRef Name As Object = Nothing) As Range
        If TypeOf What Is System.Reflection.Missing Then What = Nothing
        If TypeOf Count Is System.Reflection.Missing Then Count = Nothing
        If TypeOf Name Is System.Reflection.Missing Then Name = Nothing
        ' For pages and lines Word also takes the number as Name (as its recorded macros give it).
        If Count Is Nothing AndAlso Name IsNot Nothing AndAlso IsNumeric(Name) Then Count = CInt(Name)
        Dim oBody As Story = Document.Data.Body
        ' Which is ignored, so every move is absolute. Count 2 with wdGoToNext goes to page 2, not
        ' two pages on.
        Select Case CType(If(What, WdGoToItem.wdGoToPage), WdGoToItem)
            Case WdGoToItem.wdGoToBookmark
                Dim oMark As Bookmark = Document.Bookmarks(CStr(Name))
                SetRange(oMark.Start, oMark.End)
            Case WdGoToItem.wdGoToPage
                Dim iStart As Integer = Document.PageStart(If(Count Is Nothing, 1, CInt(Count)))
                SetRange(iStart, iStart)
            Case WdGoToItem.wdGoToLine
                Dim iStart As Integer = oBody.ParagraphStart(Math.Min(If(Count Is Nothing, 1, CInt(Count)), oBody.Paras.Count) - 1)
                SetRange(iStart, iStart)
        End Select
        Return Range
    End Function
End Class

Public Class Editors
    Public Sub New(ByVal count As Integer)
        Me.Count = count
    End Sub
    Public ReadOnly Property Count As Integer
End Class

''' <summary>The find options of the selection (the Find and Replace box keeps them).</summary>
Public Class Find
    Public Property Text As String = ""
    Public Property MatchCase As Boolean
    Public Property Replacement As New Replacement

    ''' <summary>
    ''' This does nothing, as the stub keeps no formatting criteria for Find or Replacement.
    ''' </summary>
    Public Sub ClearFormatting()
    End Sub
End Class

Public Class Replacement
    Public Property Text As String = ""

    Public Sub ClearFormatting()
    End Sub
End Class
