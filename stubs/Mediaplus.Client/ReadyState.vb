' Stand-in for the e-learning client program that loads these plug-ins: the state a phase hands back.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

    Public Class ReadyState

        Public Enum EnuReadyState
            None = 0
            Ok = 1
            ShowDialogAndStartAgain = 2
            ShowDialogAndWaitForManualAction = 3
            ShowDialogAndImmediateExit = 4
            ShowDialogAndGoToNextAU = 5
            ShowDialogAndExit = 6
            Bypassed = 7
        End Enum

        Public Property ReadyState As EnuReadyState
        ''' <summary>The box the client shows for a state other than Ok.</summary>
        Public Property MessageBoxContent As MessageBoxContent

        Public Sub New()
        End Sub

        Public Sub New(ByVal state As EnuReadyState)
            ReadyState = state
        End Sub

        Public Sub New(ByVal state As EnuReadyState, ByVal content As MessageBoxContent)
            ReadyState = state
            MessageBoxContent = content
        End Sub

    End Class

End Namespace

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

    Public Class MessageBoxContent
        Public Property Message As String
        Public Property Title As String
        Public Property Buttons As MessageBoxButtons
        Public Property Icon As MessageBoxIcon
    End Class

End Namespace

Namespace Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

    ''' <summary>What a unit's Test gives the client: a score in percent and an HTML message.</summary>
    Public Class Result
        Public Property Score As Integer
        Public Property Message As String
    End Class

End Namespace
