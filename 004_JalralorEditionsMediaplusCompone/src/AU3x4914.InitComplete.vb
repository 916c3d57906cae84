' Saves the active Word document at the end of initialisation, so the copied file on disk holds
' whatever Init did to it. Errors are handled the same way as in the other phases, using the
' InitComplete error number.
Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " public override Function InitComplete() As ReadyState "

    ''' <summary>
    ''' Finalisation de l'initialisation de la section.
    ''' </summary>
    ''' <returns>Etat des lieux (Prêt ou pas)</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' When no documents are open, nothing is saved and the method still returns the base
            ' result.
            If (CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Word._Application).Documents.Count > 0) Then
                CType(CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.Word._Application).ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()
            End If
        Catch We As WindowsApplicationException
            ' A WindowsApplicationException passes through unchanged after its trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw
        Catch ex As Exception
            ' Any other failure, including a failed Save, is wrapped with error number 2022059
            ' (InitComplete).
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x4914_InitComplete_Error

            Trace.TraceError("Error : " + waex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw waex
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' The returned state comes from the base InitComplete.
        Return MyBase.InitComplete()
    End Function

#End Region

End Class
