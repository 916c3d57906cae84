' Tidies up after the test. Document settings are restored before the working file is closed.
' Other files are then closed, application settings are restored, and files still open in the
' Jalralor folders are closed. A non-Ok state from the common tasks, from CloseOtherFiles, or from
' the final folder cleanup is returned straight away, and the later steps are skipped.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " public override Function TestComplete() As ReadyState "

    ''' <summary>
    ''' Finalisation du test de la section.
    ''' </summary>
    ''' <returns>Etat des lieux (Prêt ou pas)</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' When the common tasks do not return Ok, normal cleanup is skipped and only the None
            ' case gets partial cleanup.
            Dim result As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' With a None state, the files in the Jalralor folders are still closed. If that
                ' closing fails, its state is returned; otherwise the original None result is
                ' returned.
                If (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim rdyt As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If (rdyt.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        Return rdyt
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return result
            End If

            ' Runs while the working file is still open, because the next call closes it.
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Only this step and the final folder cleanup can stop the sequence; the restore calls
            ' and CloseWorkingFile return nothing that is checked.
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return result
            End If


            ' Application settings are restored only after the other files have closed
            ' successfully.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' This is the same folder cleanup that the None branch runs, but here it is the last
            ' step.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return result
            End If

        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw
        Catch ex As Exception
            ' Unexpected errors get error number 2022062 (TestComplete).
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x4914_TestComplete_Error

            Trace.TraceError("Error : " + waex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw waex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' When cleanup is complete, the state comes from the base TestComplete.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
