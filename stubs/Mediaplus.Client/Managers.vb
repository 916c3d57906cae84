' Stand-in for the e-learning client program that loads these plug-ins: the base classes of a part's
' component Manager and of its assigned units, with the phases the client runs.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

    ''' <summary>An assigned unit: one exercise, run by the client phase after phase.</summary>
    Public MustInherit Class Manager

        Protected Friend pioPaths As V1.Component.Paths

        Public Property Resources As ResourceManager

        Protected Property Paths As V1.Component.Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As V1.Component.Paths)
                pioPaths = value
            End Set
        End Property

        ''' <summary>The unit's id, its class name without "AU" (e.g. "3x4306").</summary>
        Public ReadOnly Property Id As String
            Get
                Return Me.GetType.Name.Substring(2)
            End Get
        End Property

        Public Overridable ReadOnly Property Guid As Guid
            Get
                Return Guid.Empty
            End Get
        End Property

        Public Overridable Function PreInit() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function Init() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function InitComplete() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function PreTest() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        ''' <summary>A unit without a Test of its own grades nothing: the result stays as the client made it.</summary>
        Public Overridable Function Test(ByRef result As Result) As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

        Public Overridable Function TestComplete() As ReadyState
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        End Function

    End Class

End Namespace

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component

    ''' <summary>A part's entry point: the client makes one, hands it the strings and folders, and asks it to
    ''' focus, show, hide or dispose the application the units drive.</summary>
    Public MustInherit Class Manager
        Implements IDisposable

        Protected Friend pioPaths As Paths
        ''' <summary>The folder the part's exercise files are installed in, set by the client before SetPaths.</summary>
        Friend InstallFolder As String

        Public Property Resources As V1.ResourceManager
        Public Property CurrentAU As V1.AssignedUnit.Manager

        Protected Property Paths As Paths
            Get
                Return pioPaths
            End Get
            Set(ByVal value As Paths)
                pioPaths = value
            End Set
        End Property

        Protected Friend Overridable Sub SetPaths()
            If pioPaths Is Nothing Then pioPaths = New Paths
            pioPaths.SourceFilePath = InstallFolder
            pioPaths.PersonalFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Sub

        Protected Friend Overridable Sub SetFocusApplication()
        End Sub

        Protected Friend Overridable Sub HideApplication()
        End Sub

        Protected Friend Overridable Sub ShowApplication()
        End Sub

        Protected Friend Overridable Sub ResumeApplicationLayout()
        End Sub

        Protected Friend Overridable Sub SuspendApplicationLayout()
        End Sub

        ''' <summary>Asked before the client quits; False keeps it open and shows msgboxContent.</summary>
        Protected Friend Overridable Function BeforeQuit(ByRef msgboxContent As Forms.MessageBoxContent) As Boolean
            Return True
        End Function

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
