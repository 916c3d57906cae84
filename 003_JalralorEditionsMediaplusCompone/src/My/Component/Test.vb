' Declares a sealed class with no members that outside code cannot instantiate.
Namespace My.Component

    Friend NotInheritable Class Test

        ''' <summary>
        ''' Private constructor blocks creating instances from outside the class.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
