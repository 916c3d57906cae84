' Stand-in for the Office 2007 shared library (Microsoft.Office.Core): the command bars and ribbon commands
' of an Office program. A program's stand-in gives its own commands a real effect by overriding ExecuteMso.
Namespace Global.Microsoft.Office.Core

    Public Class CommandBarControl
        Public Property Id As Integer
        Public Property Caption As String
        Public Property Enabled As Boolean = True
        ''' <summary>What the control does when clicked.</summary>
        Public Property Action As Action

        Public Sub Execute()
            If Action IsNot Nothing Then Action.Invoke()
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits List(Of CommandBarControl)

        Default Public Shadows ReadOnly Property Item(ByVal index As Object) As CommandBarControl
            Get
                Return MyBase.Item(CInt(index) - 1)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public Property Name As String
        Public Property Visible As Boolean
        Public ReadOnly Property Controls As New CommandBarControls

        Public Function FindControl(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal Recursive As Object = Nothing) As CommandBarControl
            Return Controls.Find(Function(c) Id Is Nothing OrElse c.Id = CInt(Id))
        End Function
    End Class

    Public Class CommandBars
        Inherits List(Of CommandBar)

        Private ReadOnly pioPressed As New Dictionary(Of String, Boolean)

        ''' <summary>A bar by its name or by its place (from 1).</summary>
        Default Public Shadows ReadOnly Property Item(ByVal index As Object) As CommandBar
            Get
                If TypeOf index Is String Then Return Find(Function(b) b.Name = CStr(index))
                Return MyBase.Item(CInt(index) - 1)
            End Get
        End Property

        Public Function FindControl(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal Recursive As Object = Nothing) As CommandBarControl
            For Each oBar As CommandBar In Me
                Dim oControl As CommandBarControl = oBar.FindControl(Type, Id)
                If oControl IsNot Nothing Then Return oControl
            Next
            Return Nothing
        End Function

        ''' <summary>Runs a ribbon command; a command with no other effect is a toggle button.</summary>
        Public Overridable Sub ExecuteMso(ByVal idMso As String)
            pioPressed(idMso) = Not GetPressedMso(idMso)
        End Sub

        Public Overridable Function GetPressedMso(ByVal idMso As String) As Boolean
            Return pioPressed.ContainsKey(idMso) AndAlso pioPressed(idMso)
        End Function

        Public Overridable Function GetEnabledMso(ByVal idMso As String) As Boolean
            Return True
        End Function
    End Class

End Namespace
