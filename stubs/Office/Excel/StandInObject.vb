' Stand-in for Microsoft.Office.Interop.Excel (Excel 2007 through COM interop): the state each object of the
' stand-in keeps (named values and child objects) and its plain XML form, which is what a workbook file of the
' stand-in holds.
Imports System.Globalization

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>Base of the stand-in's objects: named values and child objects, written to and read from XML.</summary>
    Public MustInherit Class StandInObject

        Friend ReadOnly Props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Kids As New List(Of StandInObject)
        Friend Owner As StandInObject

        Friend Overridable Function GetP(ByVal key As String, Optional ByVal def As Object = Nothing) As Object
            Dim oValue As Object = Nothing
            If Props.TryGetValue(key, oValue) Then Return oValue
            Return def
        End Function

        Friend Overridable Sub SetP(ByVal key As String, ByVal value As Object)
            If value Is Nothing Then Props.Remove(key) Else Props(key) = value
        End Sub

        Friend Function KidsOf(Of T As StandInObject)() As List(Of T)
            Return Kids.OfType(Of T)().ToList()
        End Function

        Friend Function AddKid(Of T As {StandInObject, New})() As T
            Dim oKid As New T
            oKid.Owner = Me
            Kids.Add(oKid)
            Return oKid
        End Function

        ''' <summary>The nearest owner of the given kind.</summary>
        Friend Function Up(Of T As StandInObject)() As T
            Dim o As StandInObject = Me
            While o IsNot Nothing AndAlso Not TypeOf o Is T
                o = o.Owner
            End While
            Return CType(o, T)
        End Function

        ''' <summary>Called once the object and its kids are read from a file.</summary>
        Friend Overridable Sub Loaded()
        End Sub

        Friend Function ToXml() As XElement
            Dim e As New XElement(Me.GetType().Name)
            For Each kv In Props
                e.SetAttributeValue(kv.Key, Encode(kv.Value))
            Next
            For Each oKid In Kids
                e.Add(oKid.ToXml())
            Next
            Return e
        End Function

        Friend Shared Function FromXml(ByVal e As XElement, ByVal owner As StandInObject) As StandInObject
            Dim t As Type = GetType(StandInObject).Assembly.GetType("Microsoft.Office.Interop.Excel." & e.Name.LocalName, True, True)
            Dim o As StandInObject = CType(Activator.CreateInstance(t, True), StandInObject)
            o.Owner = owner
            For Each a In e.Attributes()
                o.Props(a.Name.LocalName) = Decode(a.Value)
            Next
            For Each c In e.Elements()
                o.Kids.Add(FromXml(c, o))
            Next
            o.Loaded()
            Return o
        End Function

        ''' <summary>Text form of a value: numbers, True/False and #dates# are read back as such; any other
        ''' text that would read as one of them is kept as text by a leading quote.</summary>
        Friend Shared Function Encode(ByVal value As Object) As String
            If TypeOf value Is Boolean Then Return If(CBool(value), "True", "False")
            If TypeOf value Is Date Then Return "#" & CDate(value).ToString("s", CultureInfo.InvariantCulture) & "#"
            If IsNumericValue(value) Then Return Convert.ToDouble(value).ToString("R", CultureInfo.InvariantCulture)
            ' A list of values (import column types, filter criteria…) is written {a;b;c}.
            If TypeOf value Is Array Then Return "{" & String.Join(";", CType(value, Array).Cast(Of Object).Select(Function(v) Encode(v).Replace(";", "\;"))) & "}"
            Dim s As String = CStr(value)
            If s.StartsWith("'") OrElse Not TypeOf Decode(s) Is String Then Return "'" & s
            Return s
        End Function

        Friend Shared Function Decode(ByVal s As String) As Object
            Dim d As Double
            If s.StartsWith("'") Then Return s.Substring(1)
            If s.Length > 1 AndAlso s.StartsWith("{") AndAlso s.EndsWith("}") Then
                Return System.Text.RegularExpressions.Regex.Split(s.Substring(1, s.Length - 2), "(?<!\\);").Where(Function(x) x <> "").Select(Function(x) Decode(x.Replace("\;", ";"))).ToArray()
            End If
            If s = "True" Then Return True
            If s = "False" Then Return False
            If s.Length > 2 AndAlso s.StartsWith("#") AndAlso s.EndsWith("#") Then
                Dim dt As Date
                If Date.TryParse(s.Substring(1, s.Length - 2), CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
            End If
            If s.Length > 0 AndAlso (Char.IsDigit(s(0)) OrElse s(0) = "-"c OrElse s(0) = "."c) AndAlso Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return s
        End Function

        Friend Shared Function IsNumericValue(ByVal value As Object) As Boolean
            Return TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal OrElse TypeOf value Is Short OrElse TypeOf value Is Byte
        End Function

        ''' <summary>Same value for the object model: numbers by value, text without regard to case.</summary>
        Friend Shared Function SameValue(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            If IsNumericValue(a) AndAlso IsNumericValue(b) Then Return Convert.ToDouble(a) = Convert.ToDouble(b)
            Return a.Equals(b)
        End Function

    End Class

    ''' <summary>A group of settings of one object (a font, a fill, a border…), stored in that object under a prefix.</summary>
    Public MustInherit Class StandInFacet
        Friend Target As StandInObject
        Friend Prefix As String

        Friend Function GetF(ByVal name As String) As Object
            Dim v As Object = Target.GetP(Prefix & name)
            ' A font or fill of a chart part has the same defaults as a cell's.
            If v Is Nothing AndAlso Not TypeOf Target Is Range Then
                Dim tParts As String() = Prefix.TrimEnd("."c).Split("."c)
                Range.Defaults.TryGetValue(tParts(tParts.Length - 1) & "." & name, v)
            End If
            Return v
        End Function

        Friend Sub SetF(ByVal name As String, ByVal value As Object)
            Target.SetP(Prefix & name, value)
        End Sub

        Friend Shared Function Make(Of T As {StandInFacet, New})(ByVal target As StandInObject, ByVal prefix As String) As T
            Return New T With {.Target = target, .Prefix = prefix}
        End Function
    End Class

    ''' <summary>An object of a workbook: each change of its values marks the workbook changed.</summary>
    Public MustInherit Class WorkbookPart
        Inherits StandInObject

        Friend Overrides Sub SetP(ByVal key As String, ByVal value As Object)
            MyBase.SetP(key, value)
            Dim oBook = Up(Of _Workbook)()
            If oBook IsNot Nothing Then oBook.Changed()
        End Sub
    End Class

End Namespace
