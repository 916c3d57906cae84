' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): the calculation of cell formulas
' (references, names, operators and the common worksheet functions), so that a cell's Value is its result.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Excel

    Friend NotInheritable Class FormulaEngine

        ''' <summary>An error value (#DIV/0!…): its code is the one the object model gives as a cell's Value.</summary>
        Friend Class CellError
            Inherits Exception
            Friend ReadOnly Code As Integer
            Friend Sub New(ByVal code As Integer)
                MyBase.New(ErrorText(code))
                Me.Code = code
            End Sub
        End Class

        Friend Const ErrNull As Integer = -2146826288, ErrDiv0 As Integer = -2146826281, ErrValue As Integer = -2146826273
        Friend Const ErrRef As Integer = -2146826265, ErrName As Integer = -2146826259, ErrNum As Integer = -2146826252, ErrNA As Integer = -2146826246

        Friend Shared Function ErrorText(ByVal code As Integer) As String
            Select Case code
                Case ErrNull : Return "#NULL!"
                Case ErrDiv0 : Return "#DIV/0!"
                Case ErrValue : Return "#VALUE!"
                Case ErrRef : Return "#REF!"
                Case ErrName : Return "#NAME?"
                Case ErrNum : Return "#NUM!"
                Case ErrNA : Return "#N/A"
            End Select
            Return Nothing
        End Function

        Private Shared ReadOnly poToken As New Regex("\G\s*(?:(?<s>""(?:[^""]|"""")*"")|(?<r>(?:'[^']+'!|[A-Za-z_][\w.]*!)?\$?[A-Za-z]{1,3}\$?\d+(?::\$?[A-Za-z]{1,3}\$?\d+)?(?![\w(]))|(?<c>(?:'[^']+'!|[A-Za-z_][\w.]*!)?\$?[A-Za-z]{1,3}:\$?[A-Za-z]{1,3}(?![\w(]))|(?<n>\d+(?:\.\d+)?(?:[eE][+-]?\d+)?)|(?<f>[A-Za-z_][\w.]*)\s*\(|(?<i>[A-Za-z_][\w.]*)|(?<o><>|<=|>=|[-+*/^&=<>%(),;:{}]))")

        Private ReadOnly pioSheet As Worksheet
        Private ReadOnly piRow, piCol As Integer
        ''' <summary>For an array formula, the top-left cell of its array: a range then gives the value at the
        ''' cell's place in the array (0 when the formula is not an array formula).</summary>
        Private piOriginRow, piOriginCol As Integer
        Private ReadOnly ptTokens As New List(Of KeyValuePair(Of String, String))
        Private piPos As Integer
        <ThreadStatic> Private Shared piDepth As Integer

        Private Sub New(ByVal sheet As Worksheet, ByVal text As String, ByVal row As Integer, ByVal col As Integer)
            pioSheet = sheet : piRow = row : piCol = col
            Dim iAt As Integer = 0
            While iAt < text.Length
                If text.Substring(iAt).Trim() = "" Then Exit While
                Dim m As Match = poToken.Match(text, iAt)
                If Not m.Success OrElse m.Length = 0 Then Throw New CellError(ErrName)
                For Each sKind As String In New String() {"s", "r", "c", "n", "f", "i", "o"}
                    If m.Groups(sKind).Success Then
                        ptTokens.Add(New KeyValuePair(Of String, String)(sKind, m.Groups(sKind).Value))
                        Exit For
                    End If
                Next
                iAt = m.Index + m.Length
            End While
        End Sub

        ''' <summary>The result of a formula (without "=") for the object model: a value, or an error code.</summary>
        Friend Shared Function Evaluate(ByVal sheet As Worksheet, ByVal text As String, ByVal row As Integer, ByVal col As Integer, Optional ByVal originRow As Integer = 0, Optional ByVal originCol As Integer = 0) As Object
            Try
                Dim o As New FormulaEngine(sheet, text, row, col) With {.piOriginRow = originRow, .piOriginCol = originCol}
                Dim v As Object = o.Scalar(o.Expression())
                If o.piPos < o.ptTokens.Count Then Throw New CellError(ErrName)
                Return If(v Is Nothing, CObj(0.0), v)
            Catch ex As CellError
                Return ex.Code
            End Try
        End Function

        Friend Shared Function CellResult(ByVal sheet As Worksheet, ByVal formula As String, ByVal row As Integer, ByVal col As Integer, Optional ByVal arrayOrigin As String = Nothing) As Object
            If piDepth > 200 Then Return 0.0
            piDepth += 1
            Try
                If arrayOrigin IsNot Nothing Then
                    Dim oOrigin = RangeAddress.ParseCell(arrayOrigin)
                    Return Evaluate(sheet, formula.TrimStart("="c), row, col, oOrigin.Item1, oOrigin.Item2)
                End If
                Return Evaluate(sheet, formula.TrimStart("="c), row, col)
            Finally
                piDepth -= 1
            End Try
        End Function

        ' ---- parser ----

        Private Function Peek() As String
            Return If(piPos < ptTokens.Count, ptTokens(piPos).Value, Nothing)
        End Function

        Private Function Accept(ByVal op As String) As Boolean
            If piPos < ptTokens.Count AndAlso ptTokens(piPos).Key = "o" AndAlso ptTokens(piPos).Value = op Then
                piPos += 1
                Return True
            End If
            Return False
        End Function

        Private Function Expression() As Object
            Dim a As Object = Concat()
            Do
                Dim sOp As String = Nothing
                For Each s As String In New String() {"=", "<>", "<=", ">=", "<", ">"}
                    If Accept(s) Then sOp = s : Exit For
                Next
                If sOp Is Nothing Then Return a
                a = Compare(Scalar(a), Scalar(Concat()), sOp)
            Loop
        End Function

        Friend Shared Function Compare(ByVal a As Object, ByVal b As Object, ByVal op As String) As Boolean
            Dim c As Integer
            If IsNum(a) AndAlso IsNum(b) Then
                c = Num(a).CompareTo(Num(b))
            ElseIf TypeOf a Is Boolean AndAlso TypeOf b Is Boolean Then
                c = CBool(a).CompareTo(CBool(b))
            Else
                ' Mixed types are compared here as text, ignoring case, so 1="1" gives TRUE in
                ' this stub and 2<"10" compares the strings; Excel keeps the types apart, ranking
                ' every number below every text and every text below TRUE and FALSE, so 1="1" is
                ' FALSE there.
                c = String.Compare(Str(a), Str(b), StringComparison.OrdinalIgnoreCase)
                If a Is Nothing AndAlso IsNum(b) Then c = 0.0.CompareTo(Num(b))
                If b Is Nothing AndAlso IsNum(a) Then c = Num(a).CompareTo(0.0)
            End If
            Select Case op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function

        Private Function Concat() As Object
            Dim a As Object = Additive()
            While Accept("&")
                a = Str(Scalar(a)) & Str(Scalar(Additive()))
            End While
            Return a
        End Function

        Private Function Additive() As Object
            Dim a As Object = Term()
            Do
                If Accept("+") Then
                    a = ToNum(Scalar(a)) + ToNum(Scalar(Term()))
                ElseIf Accept("-") Then
                    a = ToNum(Scalar(a)) - ToNum(Scalar(Term()))
                Else
                    Return a
                End If
            Loop
        End Function

        Private Function Term() As Object
            Dim a As Object = Power()
            Do
                If Accept("*") Then
                    a = ToNum(Scalar(a)) * ToNum(Scalar(Power()))
                ElseIf Accept("/") Then
                    Dim d As Double = ToNum(Scalar(Power()))
                    If d = 0 Then Throw New CellError(ErrDiv0)
                    a = ToNum(Scalar(a)) / d
                Else
                    Return a
                End If
            Loop
        End Function

        Private Function Power() As Object
            Dim a As Object = Unary()
            While Accept("^")
                a = Math.Pow(ToNum(Scalar(a)), ToNum(Scalar(Unary())))
            End While
            Return a
        End Function

        Private Function Unary() As Object
            If Accept("-") Then Return -ToNum(Scalar(Unary()))
            If Accept("+") Then Return Unary()
            Dim a As Object = Primary()
            While Accept("%")
                a = ToNum(Scalar(a)) / 100
            End While
            Return a
        End Function

        Private Function Primary() As Object
            If piPos >= ptTokens.Count Then Throw New CellError(ErrValue)
            Dim t = ptTokens(piPos)
            piPos += 1
            Select Case t.Key
                Case "s" : Return t.Value.Substring(1, t.Value.Length - 2).Replace("""""", """")
                Case "n" : Return Double.Parse(t.Value, CultureInfo.InvariantCulture)
                Case "r", "c" : Return New Range(pioSheet, t.Value)
                Case "f"
                    Dim tArgs As New List(Of Func(Of Object))
                    Dim sName As String = t.Value.ToUpperInvariant()
                    If Not Accept(")") Then
                        Do
                            ' Arguments are read now and evaluated when the function asks (IF evaluates one branch).
                            Dim v As Object = Nothing
                            Try
                                If Not (Peek() = "," OrElse Peek() = ";" OrElse Peek() = ")") Then v = Expression()
                            Catch ex As CellError
                                ' The error is the argument's value (ISERROR reads it); the rest of the argument is skipped.
                                v = ex
                                SkipArgument()
                            End Try
                            tArgs.Add(Function() v)
                        Loop While Accept(",") OrElse Accept(";")
                        If Not Accept(")") Then Throw New CellError(ErrName)
                    End If
                    Return CallFunction(sName, tArgs.Select(Function(f) f()).ToList())
                Case "i"
                    Dim s As String = t.Value.ToUpperInvariant()
                    If s = "TRUE" Then Return True
                    If s = "FALSE" Then Return False
                    If pioSheet.Book.Names.Find(t.Value) Is Nothing Then Throw New CellError(ErrName)
                    Return New Range(pioSheet, t.Value)
                Case Else
                    If t.Value = "(" Then
                        Dim v As Object = Expression()
                        If Not Accept(")") Then Throw New CellError(ErrValue)
                        Return v
                    End If
                    If t.Value = "{" Then
                        Dim tItems As New List(Of Object)
                        Do
                            tItems.Add(Scalar(Unary()))
                        Loop While Accept(",") OrElse Accept(";")
                        Accept("}")
                        Return tItems.ToArray()
                    End If
            End Select
            Throw New CellError(ErrName)
        End Function

        ' ---- values ----

        Private Sub SkipArgument()
            Dim iDepth As Integer = 0
            While piPos < ptTokens.Count
                Dim s As String = If(ptTokens(piPos).Key = "f", "(", If(ptTokens(piPos).Key = "o", ptTokens(piPos).Value, ""))
                If iDepth = 0 AndAlso (s = "," OrElse s = ";" OrElse s = ")") Then Return
                If s = "(" Then iDepth += 1
                If s = ")" Then iDepth -= 1
                piPos += 1
            End While
        End Sub

        Private Function Scalar(ByVal v As Object) As Object
            If TypeOf v Is CellError Then Throw CType(v, CellError)
            Dim r As Range = TryCast(v, Range)
            If r Is Nothing Then Return v
            ' A range used as one value: its only cell, or the cell on the formula's row or column.
            Dim a = r.AreaList(0)
            If a.Count = 1 Then Return CellOf(r.Sheet, a.Row1, a.Col1)
            If a.Col1 = a.Col2 AndAlso piRow >= a.Row1 AndAlso piRow <= a.Row2 Then Return CellOf(r.Sheet, piRow, a.Col1)
            If a.Row1 = a.Row2 AndAlso piCol >= a.Col1 AndAlso piCol <= a.Col2 Then Return CellOf(r.Sheet, a.Row1, piCol)
            If piOriginRow > 0 Then
                Dim iRow As Integer = a.Row1 + piRow - piOriginRow, iCol As Integer = a.Col1 + piCol - piOriginCol
                If Not a.Contains(iRow, iCol) Then Throw New CellError(ErrNA)
                Return CellOf(r.Sheet, iRow, iCol)
            End If
            Throw New CellError(ErrValue)
        End Function

        Private Shared Function CellOf(ByVal sheet As Worksheet, ByVal row As Integer, ByVal col As Integer) As Object
            Dim v As Object = New Range(sheet, New RangeArea(row, col, row, col)).CellValue(row, col, False)
            If TypeOf v Is Integer AndAlso ErrorText(CInt(v)) IsNot Nothing Then Throw New CellError(CInt(v))
            Return v
        End Function

        ''' <summary>The values of the arguments, ranges spread out (empty cells left out).</summary>
        Private Shared Function Flatten(ByVal args As IEnumerable(Of Object)) As List(Of Object)
            Dim t As New List(Of Object)
            For Each a In args
                If TypeOf a Is Range Then
                    For Each p In CType(a, Range).CellPositions()
                        Dim oCell = CType(a, Range).Sheet.GetCell(p.Item1, p.Item2, False)
                        If oCell IsNot Nothing Then
                            Dim v = CellOf(CType(a, Range).Sheet, p.Item1, p.Item2)
                            If v IsNot Nothing Then t.Add(v)
                        End If
                    Next
                ElseIf TypeOf a Is Object() Then
                    t.AddRange(CType(a, Object()))
                ElseIf TypeOf a Is CellError Then
                    Throw CType(a, CellError)
                ElseIf a IsNot Nothing Then
                    t.Add(a)
                End If
            Next
            Return t
        End Function

        Private Shared Function Cells(ByVal r As Range) As List(Of Tuple(Of Integer, Integer))
            Return r.CellPositions().ToList()
        End Function

        Friend Shared Function IsNum(ByVal v As Object) As Boolean
            Return StandInObject.IsNumericValue(v)
        End Function

        Private Shared Function Num(ByVal v As Object) As Double
            Return Convert.ToDouble(v)
        End Function

        Private Shared Function ToNum(ByVal v As Object) As Double
            If v Is Nothing Then Return 0
            If IsNum(v) Then Return Num(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            Dim d As Double
            If Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
            Throw New CellError(ErrValue)
        End Function

        Friend Shared Function Str(ByVal v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If IsNum(v) Then Return Num(v).ToString("G15", CultureInfo.CurrentCulture)
            Return CStr(v)
        End Function

        Private Shared Function Bool(ByVal v As Object) As Boolean
            If TypeOf v Is Boolean Then Return CBool(v)
            If v Is Nothing Then Return False
            If IsNum(v) Then Return Num(v) <> 0
            Throw New CellError(ErrValue)
        End Function

        ''' <summary>Does a value meet a criterion such as "&gt;120", "=abc" or 5 (COUNTIF, SUMIF, databases)?</summary>
        Friend Shared Function Matches(ByVal v As Object, ByVal criterion As Object) As Boolean
            If Not TypeOf criterion Is String Then Return Compare(v, criterion, "=")
            Dim s As String = CStr(criterion)
            Dim m = Regex.Match(s, "^(<>|<=|>=|<|>|=)?(.*)$")
            Dim sOp As String = If(m.Groups(1).Value = "", "=", m.Groups(1).Value)
            Dim sVal As String = m.Groups(2).Value
            Dim d As Double
            If Double.TryParse(sVal, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then
                If Not IsNum(v) Then Return sOp = "<>"
                Return Compare(v, d, sOp)
            End If
            If sOp = "=" AndAlso (sVal.Contains("*") OrElse sVal.Contains("?")) Then
                Return Regex.IsMatch(Str(v), "^" & Regex.Escape(sVal).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
            End If
            Return Compare(Str(v), sVal, sOp)
        End Function

        Private Function Arg(ByVal args As List(Of Object), ByVal i As Integer) As Object
            If i >= args.Count Then Return Nothing
            Return Scalar(args(i))
        End Function

        Private Function CallFunction(ByVal name As String, ByVal args As List(Of Object)) As Object
            Select Case name
                ' Only numbers are added here, and anything else is dropped, even when given
                ' directly as an argument. Excel leaves out text and logical values only when they
                ' come from a range, so SUM("3",TRUE,1) gives 5 in Excel but 1 in this stub.
                Case "SUM" : Return Flatten(args).Where(AddressOf IsNum).Sum(Function(v) Num(v))
                Case "AVERAGE"
                    Dim t = Flatten(args).Where(AddressOf IsNum).ToList()
                    If t.Count = 0 Then Throw New CellError(ErrDiv0)
                    Return t.Average(Function(v) Num(v))
                Case "MIN" : Return Flatten(args).Where(AddressOf IsNum).Select(Function(v) Num(v)).DefaultIfEmpty(0).Min()
                Case "MAX" : Return Flatten(args).Where(AddressOf IsNum).Select(Function(v) Num(v)).DefaultIfEmpty(0).Max()
                Case "COUNT" : Return CDbl(Flatten(args).Where(AddressOf IsNum).Count())
                Case "COUNTA" : Return CDbl(Flatten(args).Where(Function(v) Str(v) <> "").Count())
                Case "COUNTIF"
                    Dim r As Range = CType(args(0), Range), c As Object = Arg(args, 1)
                    Return CDbl(Cells(r).Where(Function(p) Matches(CellOf(r.Sheet, p.Item1, p.Item2), c)).Count())
                Case "SUMIF"
                    Dim r As Range = CType(args(0), Range), c As Object = Arg(args, 1)
                    Dim s As Range = If(args.Count > 2, CType(args(2), Range), r)
                    Dim dSum As Double = 0
                    For Each p In Cells(r)
                        If Matches(CellOf(r.Sheet, p.Item1, p.Item2), c) Then
                            Dim v = CellOf(s.Sheet, p.Item1 - r.Row + s.Row, p.Item2 - r.Column + s.Column)
                            If IsNum(v) Then dSum += Num(v)
                        End If
                    Next
                    Return dSum
                Case "IF"
                    If Bool(Arg(args, 0)) Then Return If(args.Count > 1, Arg(args, 1), True)
                    Return If(args.Count > 2, Arg(args, 2), False)
                ' Every value, including the cells of a range, goes through Bool, so text in a
                ' referenced range gives #VALUE! here, and all-blank arguments give TRUE for AND
                ' and FALSE for OR. Excel skips text and empty cells in ranges, and gives #VALUE!
                ' when no logical value is left.
                Case "AND" : Return Flatten(args).All(Function(v) Bool(v))
                Case "OR" : Return Flatten(args).Any(Function(v) Bool(v))
                Case "NOT" : Return Not Bool(Arg(args, 0))
                Case "ROUND", "ROUNDUP", "ROUNDDOWN"
                    Dim d As Double = ToNum(Arg(args, 0)), f As Double = Math.Pow(10, ToNum(Arg(args, 1)))
                    If name = "ROUNDUP" Then Return Math.Sign(d) * Math.Ceiling(Math.Abs(d) * f - 0.0000000001) / f
                    If name = "ROUNDDOWN" Then Return Math.Sign(d) * Math.Floor(Math.Abs(d) * f + 0.0000000001) / f
                    Return Math.Round(d * f, MidpointRounding.AwayFromZero) / f
                Case "INT" : Return Math.Floor(ToNum(Arg(args, 0)))
                Case "ABS" : Return Math.Abs(ToNum(Arg(args, 0)))
                ' The year is used exactly as given. Excel adds 1900 to years 0 through 1899, so
                ' DATE(108,1,2) is a date in 2008 there. Here it is a date in the year 108, and a
                ' year below 1 throws a .NET exception rather than giving a cell error.
                Case "DATE" : Return New Date(CInt(ToNum(Arg(args, 0))), 1, 1).AddMonths(CInt(ToNum(Arg(args, 1))) - 1).AddDays(ToNum(Arg(args, 2)) - 1).ToOADate()
                Case "TIME" : Return (ToNum(Arg(args, 0)) * 3600 + ToNum(Arg(args, 1)) * 60 + ToNum(Arg(args, 2))) / 86400
                Case "TODAY" : Return Date.Today.ToOADate()
                Case "NOW" : Return Date.Now.ToOADate()
                Case "YEAR" : Return CDbl(Date.FromOADate(ToNum(Arg(args, 0))).Year)
                Case "MONTH" : Return CDbl(Date.FromOADate(ToNum(Arg(args, 0))).Month)
                Case "DAY" : Return CDbl(Date.FromOADate(ToNum(Arg(args, 0))).Day)
                Case "HOUR" : Return CDbl(Date.FromOADate(ToNum(Arg(args, 0))).Hour)
                Case "MINUTE" : Return CDbl(Date.FromOADate(ToNum(Arg(args, 0))).Minute)
                Case "CONCATENATE" : Return String.Concat(args.Select(Function(a, i) Str(Arg(args, i))))
                Case "LEFT" : Return Strings.Left(Str(Arg(args, 0)), CInt(If(args.Count > 1, ToNum(Arg(args, 1)), 1)))
                Case "RIGHT" : Return Strings.Right(Str(Arg(args, 0)), CInt(If(args.Count > 1, ToNum(Arg(args, 1)), 1)))
                Case "MID" : Return Strings.Mid(Str(Arg(args, 0)), CInt(ToNum(Arg(args, 1))), CInt(ToNum(Arg(args, 2))))
                Case "LEN" : Return CDbl(Str(Arg(args, 0)).Length)
                Case "UPPER" : Return Str(Arg(args, 0)).ToUpperInvariant()
                Case "LOWER" : Return Str(Arg(args, 0)).ToLowerInvariant()
                Case "PROPER" : Return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Str(Arg(args, 0)).ToLowerInvariant())
                Case "TRIM" : Return Regex.Replace(Str(Arg(args, 0)).Trim(), " +", " ")
                Case "TEXT" : Return Range.FormatValue(ToNum(Arg(args, 0)), Str(Arg(args, 1)))
                Case "VALUE" : Return ToNum(Arg(args, 0))
                Case "ISERROR", "ISERR", "ISNA"
                    Try
                        Dim v = Arg(args, 0)
                        Return False
                    Catch ex As CellError
                        ' For ISERR this is TRUE on every error, #N/A included. Excel's ISERR is
                        ' FALSE for #N/A and TRUE only for the other errors.
                        Return name <> "ISNA" OrElse ex.Code = ErrNA
                    End Try
                Case "ISBLANK" : Return Arg(args, 0) Is Nothing
                Case "ISNUMBER" : Return IsNum(Arg(args, 0))
                Case "ISTEXT" : Return TypeOf Arg(args, 0) Is String
                Case "VLOOKUP", "HLOOKUP"
                    Return Lookup(name = "VLOOKUP", Arg(args, 0), CType(args(1), Range), CInt(ToNum(Arg(args, 2))), args.Count < 4 OrElse Bool(Arg(args, 3)))
                Case "DSUM", "DAVERAGE", "DCOUNT", "DMAX", "DMIN"
                    Return Database(name, CType(args(0), Range), Arg(args, 1), CType(args(2), Range))
            End Select
            Throw New CellError(ErrName)
        End Function

        Private Shared Function Lookup(ByVal vertical As Boolean, ByVal key As Object, ByVal table As Range, ByVal index As Integer, ByVal approximate As Boolean) As Object
            Dim a = table.AreaList(0)
            Dim iCount As Integer = If(vertical, a.Row2 - a.Row1 + 1, a.Col2 - a.Col1 + 1)
            Dim iFound As Integer = -1
            For i As Integer = 0 To iCount - 1
                Dim v = If(vertical, CellOf(table.Sheet, a.Row1 + i, a.Col1), CellOf(table.Sheet, a.Row1, a.Col1 + i))
                If v Is Nothing Then Continue For
                If Compare(v, key, "=") Then iFound = i : Exit For
                If approximate AndAlso Compare(v, key, "<") Then iFound = i
                If approximate AndAlso Compare(v, key, ">") Then Exit For
            Next
            If iFound < 0 Then Throw New CellError(ErrNA)
            ' The column or row index is not checked against the table's width or height, so an
            ' index past the table reads a cell outside it. A zero or negative index reads a cell
            ' before it. Excel gives #REF! for an index larger than the table and #VALUE! for one
            ' below 1.
            Return If(vertical, CellOf(table.Sheet, a.Row1 + iFound, a.Col1 + index - 1), CellOf(table.Sheet, a.Row1 + index - 1, a.Col1 + iFound))
        End Function

        ''' <summary>DSUM and its kin: the field's values in the database rows that meet one row of the criteria.</summary>
        Private Shared Function Database(ByVal name As String, ByVal db As Range, ByVal field As Object, ByVal criteria As Range) As Object
            Dim a = db.AreaList(0), c = criteria.AreaList(0)
            Dim iField As Integer = -1
            For j As Integer = a.Col1 To a.Col2
                If (IsNum(field) AndAlso j - a.Col1 + 1 = Num(field)) OrElse Str(CellOf(db.Sheet, a.Row1, j)).Equals(Str(field), StringComparison.OrdinalIgnoreCase) Then iField = j
            Next
            If iField < 0 Then Throw New CellError(ErrValue)
            Dim t As New List(Of Double)
            For r As Integer = a.Row1 + 1 To a.Row2
                Dim bAny As Boolean = False
                For cr As Integer = c.Row1 + 1 To c.Row2
                    Dim bAll As Boolean = True
                    For cc As Integer = c.Col1 To c.Col2
                        Dim crit = CellOf(criteria.Sheet, cr, cc)
                        If crit Is Nothing Then Continue For
                        Dim sHead As String = Str(CellOf(criteria.Sheet, c.Row1, cc))
                        Dim iCol As Integer = Enumerable.Range(a.Col1, a.Col2 - a.Col1 + 1).FirstOrDefault(Function(j) Str(CellOf(db.Sheet, a.Row1, j)).Equals(sHead, StringComparison.OrdinalIgnoreCase))
                        If iCol = 0 OrElse Not Matches(CellOf(db.Sheet, r, iCol), crit) Then bAll = False
                    Next
                    If bAll Then bAny = True
                Next
                Dim v = CellOf(db.Sheet, r, iField)
                If bAny AndAlso IsNum(v) Then t.Add(Num(v))
            Next
            Select Case name
                Case "DSUM" : Return t.Sum()
                Case "DCOUNT" : Return CDbl(t.Count)
                Case "DMAX" : Return t.DefaultIfEmpty(0).Max()
                Case "DMIN" : Return t.DefaultIfEmpty(0).Min()
            End Select
            If t.Count = 0 Then Throw New CellError(ErrDiv0)
            Return t.Average()
        End Function

    End Class

End Namespace
