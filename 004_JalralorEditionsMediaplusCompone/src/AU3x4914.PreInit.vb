' First phase of the lifecycle. It checks that the application is installed and returns early with
' that state if not. It then empties the template folder, runs the common pre-initialisation tasks
' and captures the application settings into pioUserParameters. Init, and later TestComplete,
' depend on that field.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " public override Function PreInit() As ReadyState "

    ''' <summary>
    ''' Vérifie si l'application est installée sur le poste.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' The installation check decides whether the rest of the phase runs: any state other
            ' than Ok is returned as is, and nothing is emptied or saved.
            Dim result As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return result
            End If

            ' The folder is emptied here so that the copy Init makes into FullTemplatePath starts
            ' from an empty folder.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' After the common tasks, the application settings are saved into pioUserParameters,
            ' which TestComplete later passes to RestoreParamApplication.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'begin specific part
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            'end specific part
        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw
        Catch ex As Exception
            ' Unexpected errors get error number 2022057 (PreInit); a WindowsApplicationException
            ' is rethrown untouched.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x4914_PreInit_Error

            Trace.TraceError("Error : " + waex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw waex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit result is returned only when every step succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

End Class
