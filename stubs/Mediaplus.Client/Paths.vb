' Stand-in for the e-learning client program that loads these plug-ins: the folders it gives a part.
Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component

    Public Interface Paths
        ReadOnly Property PersonalFolder As String
    End Interface

End Namespace

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component

    Public Class Paths
        Implements Interfaces.V1.Component.Paths

        ''' <summary>The folder the part's exercise files are installed in.</summary>
        Public Property SourceFilePath As String
        ''' <summary>The user's own folder.</summary>
        Public Property PersonalFolder As String Implements Interfaces.V1.Component.Paths.PersonalFolder

        ''' <summary>The folder the learner works in: the exercise folder under the personal folder.</summary>
        Default Public ReadOnly Property Item(ByVal resources As V1.ResourceManager) As String
            Get
                Return IO.Path.Combine(PersonalFolder, resources.JalralorExerciseFolder)
            End Get
        End Property

    End Class

End Namespace
