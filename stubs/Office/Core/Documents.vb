' Stand-in for the Office 2007 shared library (Microsoft.Office.Core): document properties and digital signatures.
Namespace Global.Microsoft.Office.Core

    Public Class DocumentProperty
        Public Property Name As String
        Public Property Value As Object
        ''' <summary>The kind of value (the object model's MsoDocProperties: 1 number, 2 yes/no, 3 date, 4 text, 5 decimal).</summary>
        Public Property Type As Integer
    End Class

    ''' <summary>Read by name or place (from 1); callers reach it by reflection too, so Item is a public method.</summary>
    Public Class DocumentProperties
        Inherits List(Of DocumentProperty)

        Default Public Shadows ReadOnly Property Item(ByVal index As Object) As DocumentProperty
            Get
                If TypeOf index Is String Then Return Find(Function(p) p.Name = CStr(index))
                Return MyBase.Item(CInt(index) - 1)
            End Get
        End Property
    End Class

    Public Class SignatureInfo
        Public Property SignatureText As String
    End Class

    Public Class Signature
        Public ReadOnly Property Details As New SignatureInfo
        Friend Owner As SignatureSet

        ''' <summary>Removes the signature from its document.</summary>
        Public Sub Delete()
            If Owner IsNot Nothing Then Owner.Remove(Me)
        End Sub
    End Class

    Public Class SignatureSet
        Inherits List(Of Signature)

        Public Property ShowSignaturesPane As Boolean

        Public Shadows Sub Add(ByVal item As Signature)
            item.Owner = Me
            MyBase.Add(item)
        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Signature
            Get
                Return MyBase.Item(index - 1)
            End Get
        End Property
    End Class

End Namespace
