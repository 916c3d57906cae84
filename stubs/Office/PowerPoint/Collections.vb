' Stand-in for the PowerPoint 2007 interop assembly (Microsoft.Office.Interop.PowerPoint): the collections
' (read from 1, as COM collections are) and the Tags of presentations, slides and shapes.
Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class PpCollection(Of T)
        Implements IEnumerable

        Friend ReadOnly Items As List(Of T)

        Public Sub New()
            Items = New List(Of T)
        End Sub

        Friend Sub New(ByVal list As List(Of T))
            Items = list
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>An item by its place (from 1); a place out of range fails as COM does.</summary>
        Default Public Overridable ReadOnly Property Item(ByVal Index As Object) As T
            Get
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > Items.Count Then Throw New System.Runtime.InteropServices.COMException("Index out of range: " & i)
                Return Items(i - 1)
            End Get
        End Property

        ''' <summary>Walks a copy, so items may be closed or deleted on the way.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>Named string values; a missing name reads as "" (as PowerPoint gives it).</summary>
    Public Class Tags
        Friend ReadOnly Values As New List(Of KeyValuePair(Of String, String))

        Default Public ReadOnly Property Item(ByVal Name As String) As String
            Get
                Dim i As Integer = Values.FindIndex(Function(p) String.Equals(p.Key, Name, StringComparison.OrdinalIgnoreCase))
                Return If(i < 0, "", Values(i).Value)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Values.Count
            End Get
        End Property

        ''' <summary>Names are kept upper case, as PowerPoint does.</summary>
        Public Sub Add(ByVal Name As String, ByVal Value As String)
            Delete(Name)
            Values.Add(New KeyValuePair(Of String, String)(Name.ToUpperInvariant(), Value))
        End Sub

        Public Sub Delete(ByVal Name As String)
            Values.RemoveAll(Function(p) String.Equals(p.Key, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Function Name(ByVal Index As Integer) As String
            Return Values(Index - 1).Key
        End Function

        Public Function Value(ByVal Index As Integer) As String
            Return Values(Index - 1).Value
        End Function

        Friend Sub CopyTo(ByVal other As Tags)
            other.Values.Clear()
            other.Values.AddRange(Values)
        End Sub
    End Class

End Namespace
