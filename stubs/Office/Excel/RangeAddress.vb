' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): reading and writing A1 and R1C1
' cell addresses, as the object model takes and gives them.
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>A rectangle of cells, rows and columns from 1.</summary>
    Public Structure RangeArea
        Public Row1, Col1, Row2, Col2 As Integer

        Public Sub New(ByVal row1 As Integer, ByVal col1 As Integer, ByVal row2 As Integer, ByVal col2 As Integer)
            Me.Row1 = Math.Min(row1, row2) : Me.Row2 = Math.Max(row1, row2)
            Me.Col1 = Math.Min(col1, col2) : Me.Col2 = Math.Max(col1, col2)
        End Sub

        Public Function Contains(ByVal row As Integer, ByVal col As Integer) As Boolean
            Return row >= Row1 AndAlso row <= Row2 AndAlso col >= Col1 AndAlso col <= Col2
        End Function

        Public ReadOnly Property Count As Long
            Get
                Return CLng(Row2 - Row1 + 1) * (Col2 - Col1 + 1)
            End Get
        End Property
    End Structure

    Public NotInheritable Class RangeAddress

        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384

        Private Shared ReadOnly poArea As New Regex("^\$?([A-Za-z]{1,3})?\$?(\d+)?(?::\$?([A-Za-z]{1,3})?\$?(\d+)?)?$")

        Private Sub New()
        End Sub

        Public Shared Function ColumnName(ByVal col As Integer) As String
            Dim s As String = ""
            While col > 0
                Dim r As Integer = (col - 1) Mod 26
                s = Chr(65 + r) & s
                col = (col - 1) \ 26
            End While
            Return s
        End Function

        Public Shared Function ColumnNumber(ByVal name As String) As Integer
            Dim n As Integer = 0
            For Each c As Char In name.ToUpperInvariant()
                n = n * 26 + (AscW(c) - 64)
            Next
            Return n
        End Function

        Public Shared Function CellName(ByVal row As Integer, ByVal col As Integer) As String
            Return ColumnName(col) & row
        End Function

        Public Shared Function ParseCell(ByVal address As String) As Tuple(Of Integer, Integer)
            Dim a = ParseArea(address)
            Return Tuple.Create(a.Value.Row1, a.Value.Col1)
        End Function

        ''' <summary>One area in A1 form ("A1", "$B$2:C4", "A:C", "3:5"); Nothing when the text is no address.</summary>
        Public Shared Function ParseArea(ByVal text As String) As RangeArea?
            Dim m As Match = poArea.Match(text.Trim())
            If Not m.Success OrElse text.Trim() = "" Then Return Nothing
            Dim c1 As String = m.Groups(1).Value, r1 As String = m.Groups(2).Value
            Dim c2 As String = m.Groups(3).Value, r2 As String = m.Groups(4).Value
            Dim bRange As Boolean = text.Contains(":")
            If Not bRange Then
                If c1 = "" OrElse r1 = "" Then Return Nothing
                c2 = c1 : r2 = r1
            End If
            If (c1 = "") <> (c2 = "") OrElse (r1 = "") <> (r2 = "") OrElse (c1 = "" AndAlso r1 = "") Then Return Nothing
            Dim iC1 As Integer = If(c1 = "", 1, ColumnNumber(c1)), iC2 As Integer = If(c2 = "", MaxColumns, ColumnNumber(c2))
            ' Rows are not checked against MaxRows, and row 0 gets through ("A0" gives Row1 0), so
            ' such text parses here; Excel refuses an address whose row is 0 or above 1048576.
            ' Only the columns are checked, on the next line.
            Dim iR1 As Integer = If(r1 = "", 1, CInt(r1)), iR2 As Integer = If(r2 = "", MaxRows, CInt(r2))
            If iC1 > MaxColumns OrElse iC2 > MaxColumns Then Return Nothing
            Return New RangeArea(iR1, iC1, iR2, iC2)
        End Function

        Public Shared Function Format(ByVal a As RangeArea, Optional ByVal rowAbsolute As Boolean = True, Optional ByVal colAbsolute As Boolean = True) As String
            Dim sr As String = If(rowAbsolute, "$", ""), sc As String = If(colAbsolute, "$", "")
            If a.Col1 = 1 AndAlso a.Col2 = MaxColumns Then Return sr & a.Row1 & ":" & sr & a.Row2
            If a.Row1 = 1 AndAlso a.Row2 = MaxRows Then Return sc & ColumnName(a.Col1) & ":" & sc & ColumnName(a.Col2)
            Dim s As String = sc & ColumnName(a.Col1) & sr & a.Row1
            If a.Count > 1 Then s &= ":" & sc & ColumnName(a.Col2) & sr & a.Row2
            Return s
        End Function

        ''' <summary>
        ''' The look-behind skips a reference that follows "!", so in Sheet2!B3 the B3 stays in A1
        ''' form after ToR1C1. Excel also turns sheet-qualified references into R1C1 form.
        ''' </summary>
        Private Shared ReadOnly poCellRef As New Regex("(?<![A-Za-z_\d!.""])(\$?)([A-Za-z]{1,3})(\$?)(\d+)(?![\d(A-Za-z_])")
        Private Shared ReadOnly poR1C1Ref As New Regex("R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![A-Za-z(])")

        ''' <summary>A1 formula to R1C1, relative to the given cell.</summary>
        Public Shared Function ToR1C1(ByVal formula As String, ByVal row As Integer, ByVal col As Integer) As String
            Return MapOutsideStrings(formula, Function(part) poCellRef.Replace(part, Function(m)
                                                                                       Dim r As Integer = CInt(m.Groups(4).Value), c As Integer = ColumnNumber(m.Groups(2).Value)
                                                                                       If c > MaxColumns Then Return m.Value
                                                                                       Dim sr As String = If(m.Groups(3).Value = "$", "R" & r, If(r = row, "R", "R[" & (r - row) & "]"))
                                                                                       Dim sc As String = If(m.Groups(1).Value = "$", "C" & c, If(c = col, "C", "C[" & (c - col) & "]"))
                                                                                       Return sr & sc
                                                                                   End Function))
        End Function

        ''' <summary>R1C1 formula to A1, relative to the given cell.</summary>
        Public Shared Function FromR1C1(ByVal formula As String, ByVal row As Integer, ByVal col As Integer) As String
            Return MapOutsideStrings(formula, Function(part) poR1C1Ref.Replace(part, Function(m)
                                                                                        Dim sr As String = m.Groups(1).Value, sc As String = m.Groups(2).Value
                                                                                        Dim r As String = If(sr = "", CStr(row), If(sr.StartsWith("["), CStr(row + CInt(sr.Trim("["c, "]"c))), "$" & sr))
                                                                                        Dim c As String = If(sc = "", ColumnName(col), If(sc.StartsWith("["), ColumnName(col + CInt(sc.Trim("["c, "]"c))), "$" & ColumnName(CInt(sc))))
                                                                                        Return c & r
                                                                                    End Function))
        End Function

        Private Shared Function MapOutsideStrings(ByVal formula As String, ByVal map As Func(Of String, String)) As String
            Dim tParts As String() = formula.Split(""""c)
            For i As Integer = 0 To tParts.Length - 1 Step 2
                tParts(i) = map(tParts(i))
            Next
            Return String.Join("""", tParts)
        End Function

    End Class

End Namespace
