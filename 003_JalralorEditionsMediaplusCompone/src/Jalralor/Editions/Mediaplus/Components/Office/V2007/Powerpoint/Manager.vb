Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint

    ''' <summary>
    ''' PowerPoint 2007 component manager: the client loads the part through it. Application-level
    ''' actions are passed on to AssignedUnits.My.Component.ApplicationManager, and paths are typed as Component.Paths.
    ''' </summary>
    Public Class Manager
        Inherits Mediaplus.Client.Plugin.Base.V1.Component.Manager

        Friend Enum enuExceptionNumber
            Manager_BeforeQuit_Error = 2032120
        End Enum

        Protected Shadows Property Paths() As Component.Paths
            Get
                Return DirectCast(pioPaths, Component.Paths)
            End Get
            Set(ByVal value As Component.Paths)
                pioPaths = value
            End Set
        End Property

        Protected Overrides Sub SetPaths()
            ' Assigned before the base call, which fills in the folders of this Component.Paths.
            Paths = New Component.Paths
            MyBase.SetPaths()
        End Sub

        Protected Overrides Sub SetFocusApplication()
            AssignedUnits.My.Component.ApplicationManager.Activate()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            AssignedUnits.My.Component.ApplicationManager.Dispose()
        End Sub

        Protected Overrides Sub HideApplication()
            AssignedUnits.My.Component.ApplicationManager.HideApplication()
        End Sub

        Protected Overrides Sub ShowApplication()
            AssignedUnits.My.Component.ApplicationManager.ShowApplication()
        End Sub

        ''' <summary>
        ''' Returns False and fills msgboxContent when PowerPoint is busy (a dialog box is open), which
        ''' keeps the client open until the user acts. Returns True otherwise.
        ''' </summary>
        Protected Overrides Function BeforeQuit(ByRef msgboxContent As MessageBoxContent) As Boolean
            AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "BeforeQuit")
            Try
                If AssignedUnits.My.Component.ApplicationManager.IsApplicationAlive() = AssignedUnits.My.Component.ApplicationManager.EnuApplicationSate.IsBusy Then
                    msgboxContent = New MessageBoxContent
                    With msgboxContent
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                        .Message = Resources.GetStringValue("General_Message_AL")
                        .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    End With
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit", "False")
                    Return False
                End If
            Catch WindowsException As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit")
                Throw
            Catch Exception As Exception
                Dim NewWindowsException As New WindowsApplicationException("Une erreur est survenue avant la fermeture du composant : " & Me.GetType().ToString, Exception)
                NewWindowsException.ErrorNumber = enuExceptionNumber.Manager_BeforeQuit_Error
                Trace.TraceError("Error : " & NewWindowsException.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit")
                Throw NewWindowsException
            End Try
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BeforeQuit", "True")
            Return True
        End Function

        ''' <summary>PowerPoint has no screen-updating switch: layout is neither suspended nor resumed.</summary>
        Protected Overrides Sub ResumeApplicationLayout()
        End Sub

        Protected Overrides Sub SuspendApplicationLayout()
        End Sub

    End Class
End Namespace
