' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): the text of a
' shape (TextFrame, TextRange, Font, ParagraphFormat, Ruler) and its Office 2007 view (TextFrame2,
' TextRange2, Font2), both over one store of characters with their formats and paragraphs with theirs.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core

Namespace Global.Microsoft.Office.Interop.PowerPoint

    ''' <summary>The character format a run of text carries.</summary>
    Public Class CharFormat
        Public Name As String = "Calibri"
        Public Size As Single = 18
        Public Bold As Boolean
        Public Italic As Boolean
        Public Underline As Boolean
        Public Shadow As Boolean
        Public ShadowStyle As Integer = 2
        Public ShadowOffsetX As Single = 1
        Public ShadowOffsetY As Single = 1
        Public Emboss As Boolean
        Public Color As Integer
        Public Kerning As Single
        ''' <summary>Typed in this session (through a range's Text): the flat XML save marks its runs proofed (dirty="0").</summary>
        Public Typed As Boolean

        Public Function Clone() As CharFormat
            Return CType(MemberwiseClone(), CharFormat)
        End Function
    End Class

    ''' <summary>The format of one paragraph.</summary>
    Public Class ParaFormat
        Public IndentLevel As Integer = 1
        Public Alignment As PpParagraphAlignment = PpParagraphAlignment.ppAlignLeft
        Public SpaceBefore As Single
        Public SpaceAfter As Single
        Public SpaceWithin As Single = 1
        Public LeftIndent As Single
        Public FirstLineIndent As Single
        Public BulletVisible As Boolean = True
        Public BulletCharacter As Integer = 8226
        Public BulletFont As String = "Arial"
        Public BulletType As PpBulletType = PpBulletType.ppBulletUnnumbered
        Public TabStops As New List(Of TabStop)

        Public Function Clone() As ParaFormat
            Dim oCopy As ParaFormat = CType(MemberwiseClone(), ParaFormat)
            oCopy.TabStops = New List(Of TabStop)(TabStops.Select(Function(t) New TabStop With {.Position = t.Position, .Type = t.Type}))
            Return oCopy
        End Function
    End Class

    ''' <summary>The text of one frame: characters, each with its format, and paragraphs split at vbCr.</summary>
    Public Class TextStore
        ''' <summary>The shape the text belongs to, when it is a shape's.</summary>
        Friend Owner As Shape
        Friend Chars As New List(Of Char)
        Friend Formats As New List(Of CharFormat)
        Friend Paras As New List(Of ParaFormat) From {New ParaFormat}
        Friend DefaultFormat As New CharFormat

        Public ReadOnly Property Text As String
            Get
                Return New String(Chars.ToArray())
            End Get
        End Property

        ''' <summary>Replaces length characters at start (0-based) with text; new characters take the format of
        ''' the first one replaced (or the one before).</summary>
        Public Sub Replace(ByVal start As Integer, ByVal length As Integer, ByVal text As String)
            text = If(text, "").Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
            Dim oFormat As CharFormat = If(start < Formats.Count, Formats(start), If(start > 0 AndAlso Formats.Count > 0, Formats(start - 1), DefaultFormat)).Clone()
            Dim iParaBefore As Integer = ParagraphAt(start)
            Dim iRemovedBreaks As Integer = 0
            For i As Integer = start To start + length - 1
                If Chars(i) = vbCr Then iRemovedBreaks += 1
            Next
            Chars.RemoveRange(start, length)
            Formats.RemoveRange(start, length)
            Chars.InsertRange(start, text.ToCharArray())
            Formats.InsertRange(start, text.Select(Function(c) oFormat.Clone()))
            For i As Integer = 1 To iRemovedBreaks
                If Paras.Count > 1 Then Paras.RemoveAt(iParaBefore + 1)
            Next
            For i As Integer = 1 To text.Count(Function(c) c = vbCr)
                Paras.Insert(iParaBefore + 1, Paras(iParaBefore).Clone())
            Next
        End Sub

        ''' <summary>The paragraph (0-based) the character at index belongs to.</summary>
        Public Function ParagraphAt(ByVal index As Integer) As Integer
            Dim iPara As Integer = 0
            For i As Integer = 0 To Math.Min(index, Chars.Count) - 1
                If Chars(i) = vbCr Then iPara += 1
            Next
            Return Math.Min(iPara, Paras.Count - 1)
        End Function

        ''' <summary>Start and length of the units of the given kind inside [start, start+length): paragraphs
        ''' (with their vbCr), lines (also broken at Chr(11)), words (with their trailing spaces) or characters.</summary>
        Public Function Units(ByVal kind As String, ByVal start As Integer, ByVal length As Integer) As List(Of Integer())
            Dim oUnits As New List(Of Integer())
            Dim iEnd As Integer = start + length
            Dim i As Integer = start
            While i < iEnd
                Dim j As Integer = i
                Select Case kind
                    Case "c"
                        j = i + 1
                    Case "p", "l"
                        While j < iEnd AndAlso Chars(j) <> vbCr AndAlso Not (kind = "l" AndAlso Chars(j) = ChrW(11))
                            j += 1
                        End While
                        If j < iEnd Then j += 1
                    Case "w"
                        If Char.IsWhiteSpace(Chars(i)) Then
                            j = i + 1
                        Else
                            While j < iEnd AndAlso Not Char.IsWhiteSpace(Chars(j)) AndAlso Not Char.IsPunctuation(Chars(j))
                                j += 1
                            End While
                            If j = i Then j = i + 1
                            While j < iEnd AndAlso Chars(j) = " "c
                                j += 1
                            End While
                        End If
                End Select
                If kind <> "w" OrElse Not Char.IsWhiteSpace(Chars(i)) OrElse Chars(i) = vbCr Then
                    If Not (kind = "w" AndAlso Chars(i) = vbCr) Then oUnits.Add(New Integer() {i, j - i})
                End If
                i = j
            End While
            If oUnits.Count = 0 AndAlso (kind = "p" OrElse kind = "l") AndAlso length = 0 AndAlso Chars.Count = 0 Then oUnits.Add(New Integer() {0, 0})
            Return oUnits
        End Function
    End Class

    ''' <summary>Common part of TextRange and TextRange2: a span of a store, and how many units it was cut into.</summary>
    Public MustInherit Class TextSpan
        Friend Store As TextStore
        Friend SpanStart As Integer
        Friend SpanLength As Integer
        Friend UnitCount As Integer = 1

        Friend Sub SetSpan(ByVal store As TextStore, ByVal start As Integer, ByVal length As Integer, ByVal count As Integer)
            Me.Store = store
            SpanStart = start
            SpanLength = length
            UnitCount = count
        End Sub

        Protected Function Cut(Of T As {TextSpan, New})(ByVal kind As String, ByVal start As Integer, ByVal length As Integer) As T
            Dim oUnits As List(Of Integer()) = Store.Units(kind, SpanStart, SpanLength)
            Dim oRange As New T
            If start = -1 Then
                If oUnits.Count = 0 Then
                    oRange.SetSpan(Store, SpanStart, 0, 0)
                Else
                    oRange.SetSpan(Store, oUnits(0)(0), oUnits.Last()(0) + oUnits.Last()(1) - oUnits(0)(0), oUnits.Count)
                End If
                Return oRange
            End If
            If length = -1 Then length = 1
            If start < 1 OrElse start > oUnits.Count Then
                oRange.SetSpan(Store, SpanStart + SpanLength, 0, 0)
                Return oRange
            End If
            Dim iLast As Integer = Math.Min(oUnits.Count, start + length - 1)
            oRange.SetSpan(Store, oUnits(start - 1)(0), oUnits(iLast - 1)(0) + oUnits(iLast - 1)(1) - oUnits(start - 1)(0), iLast - start + 1)
            Return oRange
        End Function

        Public Property Text As String
            Get
                Return Store.Text.Substring(SpanStart, SpanLength)
            End Get
            Set(ByVal value As String)
                Store.Replace(SpanStart, SpanLength, value)
                SpanLength = If(value, "").Replace(vbCrLf, vbCr).Length
                For i As Integer = SpanStart To SpanStart + SpanLength - 1
                    Store.Formats(i).Typed = True
                Next
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return UnitCount
            End Get
        End Property

        Public ReadOnly Property Length As Integer
            Get
                Return SpanLength
            End Get
        End Property

        Public ReadOnly Property Start As Integer
            Get
                Return SpanStart + 1
            End Get
        End Property

        Friend ReadOnly Property CharFormats As List(Of CharFormat)
            Get
                Dim iLength As Integer = SpanLength
                If iLength = 0 Then Return New List(Of CharFormat) From {If(SpanStart < Store.Formats.Count, Store.Formats(SpanStart), Store.DefaultFormat)}
                Return Store.Formats.GetRange(SpanStart, iLength)
            End Get
        End Property

        Friend ReadOnly Property ParaFormats As List(Of ParaFormat)
            Get
                Dim iFirst As Integer = Store.ParagraphAt(SpanStart)
                Dim iLast As Integer = Store.ParagraphAt(Math.Max(SpanStart, SpanStart + SpanLength - 1))
                Return Store.Paras.GetRange(iFirst, iLast - iFirst + 1)
            End Get
        End Property

        Public Property IndentLevel As Integer
            Get
                Return ParaFormats(0).IndentLevel
            End Get
            Set(ByVal value As Integer)
                ParaFormats.ForEach(Sub(p) p.IndentLevel = value)
            End Set
        End Property

        ''' <summary>Counts the places findWhat stands in the span.</summary>
        Friend Function Occurrences(ByVal findWhat As String) As List(Of Integer)
            Dim oFound As New List(Of Integer)
            Dim sText As String = Text
            Dim i As Integer = sText.IndexOf(findWhat, StringComparison.CurrentCultureIgnoreCase)
            While findWhat <> "" AndAlso i >= 0
                oFound.Add(i)
                i = sText.IndexOf(findWhat, i + findWhat.Length, StringComparison.CurrentCultureIgnoreCase)
            End While
            Return oFound
        End Function
    End Class

    ''' <summary>A view of a span's characters that reads the first one's format and writes them all.</summary>
    Public Class Font
        Friend Span As TextSpan
        ''' <summary>The colour read from characters of several colours.</summary>
        Public Const MixedColor As Integer = -2

        Private Function Read(Of T)(ByVal getter As Func(Of CharFormat, T)) As T
            Return getter(Span.CharFormats(0))
        End Function

        Private Function ReadTri(ByVal getter As Func(Of CharFormat, Boolean)) As MsoTriState
            Dim oValues = Span.CharFormats.Select(getter).Distinct().ToList()
            If oValues.Count > 1 Then Return MsoTriState.msoTriStateMixed
            Return If(oValues(0), MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Function

        Private Sub Write(ByVal setter As Action(Of CharFormat))
            Span.CharFormats.ForEach(setter)
        End Sub

        Public Property Name As String
            Get
                Return Read(Function(f) f.Name)
            End Get
            Set(ByVal value As String)
                Write(Sub(f) f.Name = value)
            End Set
        End Property

        ''' <summary>Mixed sizes read as -2, as the object model gives mixed values.</summary>
        Public Property Size As Single
            Get
                If Span.CharFormats.Select(Function(f) f.Size).Distinct().Count() > 1 Then Return -2
                Return Read(Function(f) f.Size)
            End Get
            Set(ByVal value As Single)
                Write(Sub(f) f.Size = value)
            End Set
        End Property

        Public Property Bold As MsoTriState
            Get
                Return ReadTri(Function(f) f.Bold)
            End Get
            Set(ByVal value As MsoTriState)
                Write(Sub(f) f.Bold = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Italic As MsoTriState
            Get
                Return ReadTri(Function(f) f.Italic)
            End Get
            Set(ByVal value As MsoTriState)
                Write(Sub(f) f.Italic = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Underline As MsoTriState
            Get
                Return ReadTri(Function(f) f.Underline)
            End Get
            Set(ByVal value As MsoTriState)
                Write(Sub(f) f.Underline = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Shadow As MsoTriState
            Get
                Return ReadTri(Function(f) f.Shadow)
            End Get
            Set(ByVal value As MsoTriState)
                Write(Sub(f) f.Shadow = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Emboss As MsoTriState
            Get
                Return ReadTri(Function(f) f.Emboss)
            End Get
            Set(ByVal value As MsoTriState)
                Write(Sub(f) f.Emboss = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public ReadOnly Property Color As ColorFormat
            Get
                Return New ColorFormat(Function() If(Span.CharFormats.Select(Function(f) f.Color).Distinct().Count() > 1, MixedColor, Read(Function(f) f.Color)), Sub(v) Write(Sub(f) f.Color = v))
            End Get
        End Property
    End Class

    ''' <summary>A colour read and written through the object that holds it.</summary>
    Public Class ColorFormat
        Private ReadOnly pioGet As Func(Of Integer)
        Private ReadOnly pioSet As Action(Of Integer)
        Public Property TintAndShade As Single

        Public Sub New()
            Dim iValue As Integer
            pioGet = Function() iValue
            pioSet = Sub(v) iValue = v
        End Sub

        Friend Sub New(ByVal getter As Func(Of Integer), ByVal setter As Action(Of Integer))
            pioGet = getter
            pioSet = setter
        End Sub

        Public Property RGB As Integer
            Get
                Return pioGet()
            End Get
            Set(ByVal value As Integer)
                pioSet(value)
            End Set
        End Property
    End Class

    Public Class TabStop
        Public Property Position As Single
        Public Property Type As MsoTabStopType = MsoTabStopType.msoTabStopLeft
    End Class

    Public Class TabStops
        Inherits PpCollection(Of TabStop)

        Friend Sub New(ByVal list As List(Of TabStop))
            MyBase.New(list)
        End Sub

        Public Function Add(ByVal Type As MsoTabStopType, ByVal Position As Single) As TabStop
            Dim oTab As New TabStop With {.Type = Type, .Position = Position}
            Items.Add(oTab)
            Return oTab
        End Function
    End Class

    Public Class BulletFormat
        Friend Span As TextSpan

        Public Property Visible As MsoTriState
            Get
                Return If(Span.ParaFormats(0).BulletVisible, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                Span.ParaFormats.ForEach(Sub(p) p.BulletVisible = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Character As Integer
            Get
                Return Span.ParaFormats(0).BulletCharacter
            End Get
            Set(ByVal value As Integer)
                Span.ParaFormats.ForEach(Sub(p) p.BulletCharacter = value)
            End Set
        End Property

        Public Property Type As PpBulletType
            Get
                Return Span.ParaFormats(0).BulletType
            End Get
            Set(ByVal value As PpBulletType)
                Span.ParaFormats.ForEach(Sub(p) p.BulletType = value)
            End Set
        End Property

        Public ReadOnly Property Font As BulletFont
            Get
                Return New BulletFont With {.Span = Span}
            End Get
        End Property
    End Class

    Public Class BulletFont
        Friend Span As TextSpan

        Public Property Name As String
            Get
                Return Span.ParaFormats(0).BulletFont
            End Get
            Set(ByVal value As String)
                Span.ParaFormats.ForEach(Sub(p) p.BulletFont = value)
            End Set
        End Property
    End Class

    ''' <summary>A view of the paragraphs a span touches that reads the first one and writes them all.</summary>
    Public Class ParagraphFormat
        Friend Span As TextSpan

        Public Property Alignment As PpParagraphAlignment
            Get
                Return Span.ParaFormats(0).Alignment
            End Get
            Set(ByVal value As PpParagraphAlignment)
                Span.ParaFormats.ForEach(Sub(p) p.Alignment = value)
            End Set
        End Property

        Public Property SpaceBefore As Single
            Get
                Return Span.ParaFormats(0).SpaceBefore
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.SpaceBefore = value)
            End Set
        End Property

        Public Property SpaceAfter As Single
            Get
                Return Span.ParaFormats(0).SpaceAfter
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.SpaceAfter = value)
            End Set
        End Property

        Public Property SpaceWithin As Single
            Get
                Return Span.ParaFormats(0).SpaceWithin
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.SpaceWithin = value)
            End Set
        End Property

        Public ReadOnly Property Bullet As BulletFormat
            Get
                Return New BulletFormat With {.Span = Span}
            End Get
        End Property
    End Class

    Public Class TextRange
        Inherits TextSpan

        Public Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            Return Cut(Of TextRange)("p", Start, Length)
        End Function

        Public Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            Return Cut(Of TextRange)("l", Start, Length)
        End Function

        Public Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            Return Cut(Of TextRange)("w", Start, Length)
        End Function

        Public Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange
            Return Cut(Of TextRange)("c", Start, Length)
        End Function

        Public ReadOnly Property TrimText As TextRange
            Get
                Dim sText As String = Text
                Dim iLead As Integer = sText.Length - sText.TrimStart().Length
                Dim oRange As New TextRange
                oRange.SetSpan(Store, SpanStart + iLead, sText.Trim().Length, 1)
                Return oRange
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.Span = Me}
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New ParagraphFormat With {.Span = Me}
            End Get
        End Property

        Public Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
            ' A whole word has no letter, digit or underscore just before or after it.
            Dim oFind As New Regex(If(WholeWords = MsoTriState.msoFalse, "", "(?<!\w)") & Regex.Escape(FindWhat) & If(WholeWords = MsoTriState.msoFalse, "", "(?!\w)"), If(MatchCase = MsoTriState.msoFalse, RegexOptions.IgnoreCase, RegexOptions.None))
            Dim oMatch As Match = oFind.Match(Text, After)
            If Not oMatch.Success Then Return Nothing
            Dim oRange As New TextRange
            oRange.SetSpan(Store, SpanStart + oMatch.Index, FindWhat.Length, 1)
            Return oRange
        End Function

        Public Function Replace(ByVal FindWhat As String, ByVal ReplaceWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange
            Dim oFound As TextRange = Find(FindWhat, After, MatchCase, WholeWords)
            If oFound IsNot Nothing Then oFound.Text = ReplaceWhat
            Return oFound
        End Function

        ''' <summary>Actions on the range: a hyperlink set here shows in the slide's Hyperlinks.</summary>
        Public ReadOnly Property ActionSettings As ActionSettings
            Get
                Dim sText As String = Text
                Dim oSlide As Slide = If(Store.Owner Is Nothing OrElse Store.Owner.Parent Is Nothing, Nothing, Store.Owner.Parent.Owner)
                Return New ActionSettings(Function() New Hyperlink With {.Slide = oSlide, .TextToDisplay = sText, .Type = MsoHyperlinkType.msoHyperlinkRange})
            End Get
        End Property

        Public Function InsertAfter(Optional ByVal NewText As String = "") As TextRange
            Dim oRange As New TextRange
            oRange.SetSpan(Store, SpanStart + SpanLength, 0, 1)
            oRange.Text = NewText
            Return oRange
        End Function
    End Class

    ''' <summary>Levels of a ruler: the indents of the paragraphs of each outline level.</summary>
    Public Class RulerLevel
        Friend Frame As TextFrame
        Friend Level As Integer

        Private Function Paras() As List(Of ParaFormat)
            Return Frame.Store.Paras.Where(Function(p) p.IndentLevel = Level).ToList()
        End Function

        Public Property FirstMargin As Single
            Get
                Dim oParas As List(Of ParaFormat) = Paras()
                Return If(oParas.Count = 0, 0, oParas(0).LeftIndent + oParas(0).FirstLineIndent)
            End Get
            Set(ByVal value As Single)
                Paras().ForEach(Sub(p) p.FirstLineIndent = value - p.LeftIndent)
            End Set
        End Property

        Public Property LeftMargin As Single
            Get
                Dim oParas As List(Of ParaFormat) = Paras()
                Return If(oParas.Count = 0, 0, oParas(0).LeftIndent)
            End Get
            Set(ByVal value As Single)
                Paras().ForEach(Sub(p)
                                    Dim sFirst As Single = p.LeftIndent + p.FirstLineIndent
                                    p.LeftIndent = value
                                    p.FirstLineIndent = sFirst - value
                                End Sub)
            End Set
        End Property
    End Class

    Public Class RulerLevels
        Friend Frame As TextFrame

        Default Public ReadOnly Property Item(ByVal index As Integer) As RulerLevel
            Get
                Return New RulerLevel With {.Frame = Frame, .Level = index}
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return 5
            End Get
        End Property
    End Class

    Public Class Ruler
        Friend Frame As TextFrame

        Public ReadOnly Property Levels As RulerLevels
            Get
                Return New RulerLevels With {.Frame = Frame}
            End Get
        End Property

        Public ReadOnly Property TabStops As TabStops
            Get
                ' Tab stops added here go only to the first paragraph's list in this stub.
                ' PowerPoint's ruler holds them for all the text of the frame.
                Return New TabStops(Frame.Store.Paras(0).TabStops)
            End Get
        End Property
    End Class

    Public Class TextFrame
        Friend Store As New TextStore
        Public Property VerticalAnchor As MsoVerticalAnchor = MsoVerticalAnchor.msoAnchorTop
        Public Property WordWrap As MsoTriState = MsoTriState.msoTrue

        Public ReadOnly Property TextRange As TextRange
            Get
                Dim oRange As New TextRange
                oRange.SetSpan(Store, 0, Store.Chars.Count, 1)
                Return oRange
            End Get
        End Property

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return If(Store.Chars.Count > 0, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property Ruler As Ruler
            Get
                Return New Ruler With {.Frame = Me}
            End Get
        End Property
    End Class

    ''' <summary>The Office 2007 view of a shape's text (same store as its TextFrame).</summary>
    Public Class TextFrame2
        Friend Frame As TextFrame

        Public ReadOnly Property TextRange As TextRange2
            Get
                Dim oRange As New TextRange2
                oRange.SetSpan(Frame.Store, 0, Frame.Store.Chars.Count, 1)
                Return oRange
            End Get
        End Property

        Public ReadOnly Property Ruler As Ruler
            Get
                Return Frame.Ruler
            End Get
        End Property

        Public ReadOnly Property HasText As MsoTriState
            Get
                Return Frame.HasText
            End Get
        End Property
    End Class

End Namespace

Namespace Global.Microsoft.Office.Core

    Public Class TextRange2
        Inherits Microsoft.Office.Interop.PowerPoint.TextSpan

        Public Function Paragraphs(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return Cut(Of TextRange2)("p", Start, Length)
        End Function

        Public Function Lines(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return Cut(Of TextRange2)("l", Start, Length)
        End Function

        Public Function Words(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return Cut(Of TextRange2)("w", Start, Length)
        End Function

        Public Function Characters(Optional ByVal Start As Integer = -1, Optional ByVal Length As Integer = -1) As TextRange2
            Return Cut(Of TextRange2)("c", Start, Length)
        End Function

        Public ReadOnly Property TrimText As TextRange2
            Get
                Dim sText As String = Text
                Dim iLead As Integer = sText.Length - sText.TrimStart().Length
                Dim oRange As New TextRange2
                oRange.SetSpan(Store, SpanStart + iLead, sText.Trim().Length, 1)
                Return oRange
            End Get
        End Property

        Public ReadOnly Property Font As Font2
            Get
                Return New Font2 With {.Span = Me}
            End Get
        End Property

        Public ReadOnly Property ParagraphFormat As ParagraphFormat2
            Get
                Return New ParagraphFormat2 With {.Span = Me}
            End Get
        End Property

        Public Function Find(ByVal FindWhat As String, Optional ByVal After As Integer = 0, Optional ByVal MatchCase As MsoTriState = MsoTriState.msoFalse, Optional ByVal WholeWords As MsoTriState = MsoTriState.msoFalse) As TextRange2
            ' MatchCase and WholeWords are ignored here, so the search is always a
            ' case-insensitive substring match. PowerPoint's TextRange2.Find honours both options.
            Dim i As Integer = Text.IndexOf(FindWhat, After, StringComparison.CurrentCultureIgnoreCase)
            If i < 0 Then Return Nothing
            Dim oRange As New TextRange2
            oRange.SetSpan(Store, SpanStart + i, FindWhat.Length, 1)
            Return oRange
        End Function
    End Class

    Public Class ShadowFormat2
        Friend Span As Microsoft.Office.Interop.PowerPoint.TextSpan

        Private Function First() As Microsoft.Office.Interop.PowerPoint.CharFormat
            Return Span.CharFormats(0)
        End Function

        Public Property Visible As MsoTriState
            Get
                Return If(First().Shadow, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
            Set(ByVal value As MsoTriState)
                Span.CharFormats.ForEach(Sub(f) f.Shadow = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Style As MsoShadowStyle
            Get
                Return CType(First().ShadowStyle, MsoShadowStyle)
            End Get
            Set(ByVal value As MsoShadowStyle)
                Span.CharFormats.ForEach(Sub(f) f.ShadowStyle = value)
            End Set
        End Property

        Public Property OffsetX As Single
            Get
                Return First().ShadowOffsetX
            End Get
            Set(ByVal value As Single)
                Span.CharFormats.ForEach(Sub(f) f.ShadowOffsetX = value)
            End Set
        End Property

        Public Property OffsetY As Single
            Get
                Return First().ShadowOffsetY
            End Get
            Set(ByVal value As Single)
                Span.CharFormats.ForEach(Sub(f) f.ShadowOffsetY = value)
            End Set
        End Property
    End Class

    Public Class FillFormat2
        Friend Span As Microsoft.Office.Interop.PowerPoint.TextSpan

        Public ReadOnly Property ForeColor As Microsoft.Office.Interop.PowerPoint.ColorFormat
            Get
                Return New Microsoft.Office.Interop.PowerPoint.ColorFormat(Function() Span.CharFormats(0).Color, Sub(v) Span.CharFormats.ForEach(Sub(f) f.Color = v))
            End Get
        End Property
    End Class

    Public Class Font2
        Friend Span As Microsoft.Office.Interop.PowerPoint.TextSpan

        Private Function Tri(ByVal getter As Func(Of Microsoft.Office.Interop.PowerPoint.CharFormat, Boolean)) As MsoTriState
            Dim oValues = Span.CharFormats.Select(getter).Distinct().ToList()
            If oValues.Count > 1 Then Return MsoTriState.msoTriStateMixed
            Return If(oValues(0), MsoTriState.msoTrue, MsoTriState.msoFalse)
        End Function

        Public Property Name As String
            Get
                Return Span.CharFormats(0).Name
            End Get
            Set(ByVal value As String)
                Span.CharFormats.ForEach(Sub(f) f.Name = value)
            End Set
        End Property

        Public Property Size As Single
            Get
                Return Span.CharFormats(0).Size
            End Get
            Set(ByVal value As Single)
                Span.CharFormats.ForEach(Sub(f) f.Size = value)
            End Set
        End Property

        Public Property Kerning As Single
            Get
                Return Span.CharFormats(0).Kerning
            End Get
            Set(ByVal value As Single)
                Span.CharFormats.ForEach(Sub(f) f.Kerning = value)
            End Set
        End Property

        Public Property Bold As MsoTriState
            Get
                Return Tri(Function(f) f.Bold)
            End Get
            Set(ByVal value As MsoTriState)
                Span.CharFormats.ForEach(Sub(f) f.Bold = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property Italic As MsoTriState
            Get
                Return Tri(Function(f) f.Italic)
            End Get
            Set(ByVal value As MsoTriState)
                Span.CharFormats.ForEach(Sub(f) f.Italic = (value <> MsoTriState.msoFalse))
            End Set
        End Property

        Public Property UnderlineStyle As MsoTextUnderlineType
            Get
                ' Only a flag is stored, so any underline style other than none reads back as a
                ' single line here. PowerPoint keeps the style that was set, such as a double
                ' line.
                Return If(Span.CharFormats(0).Underline, MsoTextUnderlineType.msoUnderlineSingleLine, MsoTextUnderlineType.msoNoUnderline)
            End Get
            Set(ByVal value As MsoTextUnderlineType)
                Span.CharFormats.ForEach(Sub(f) f.Underline = (value <> MsoTextUnderlineType.msoNoUnderline))
            End Set
        End Property

        Public ReadOnly Property Shadow As ShadowFormat2
            Get
                Return New ShadowFormat2 With {.Span = Span}
            End Get
        End Property

        Public ReadOnly Property Fill As FillFormat2
            Get
                Return New FillFormat2 With {.Span = Span}
            End Get
        End Property
    End Class

    Public Class ParagraphFormat2
        Friend Span As Microsoft.Office.Interop.PowerPoint.TextSpan

        Public Property LeftIndent As Single
            Get
                Return Span.ParaFormats(0).LeftIndent
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.LeftIndent = value)
            End Set
        End Property

        Public Property FirstLineIndent As Single
            Get
                Return Span.ParaFormats(0).FirstLineIndent
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.FirstLineIndent = value)
            End Set
        End Property

        Public Property SpaceBefore As Single
            Get
                Return Span.ParaFormats(0).SpaceBefore
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.SpaceBefore = value)
            End Set
        End Property

        Public Property SpaceAfter As Single
            Get
                Return Span.ParaFormats(0).SpaceAfter
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.SpaceAfter = value)
            End Set
        End Property

        Public Property SpaceWithin As Single
            Get
                Return Span.ParaFormats(0).SpaceWithin
            End Get
            Set(ByVal value As Single)
                Span.ParaFormats.ForEach(Sub(p) p.SpaceWithin = value)
            End Set
        End Property

        ''' <summary>
        ''' Typed as Integer here where Office uses MsoParagraphAlignment. The value is cast to
        ''' PpParagraphAlignment, which numbers left, centre, right, justify and distribute the same
        ''' way (1 to 5).
        ''' </summary>
        Public Property Alignment As Integer
            Get
                Return Span.ParaFormats(0).Alignment
            End Get
            Set(ByVal value As Integer)
                Span.ParaFormats.ForEach(Sub(p) p.Alignment = CType(value, Microsoft.Office.Interop.PowerPoint.PpParagraphAlignment))
            End Set
        End Property

        Public Property IndentLevel As Integer
            Get
                Return Span.ParaFormats(0).IndentLevel
            End Get
            Set(ByVal value As Integer)
                Span.ParaFormats.ForEach(Sub(p) p.IndentLevel = value)
            End Set
        End Property

        Public ReadOnly Property Bullet As Microsoft.Office.Interop.PowerPoint.BulletFormat
            Get
                Return New Microsoft.Office.Interop.PowerPoint.BulletFormat With {.Span = Span}
            End Get
        End Property

        Public ReadOnly Property TabStops As Microsoft.Office.Interop.PowerPoint.TabStops
            Get
                Return New Microsoft.Office.Interop.PowerPoint.TabStops(Span.ParaFormats(0).TabStops)
            End Get
        End Property
    End Class

End Namespace
