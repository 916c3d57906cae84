' Grades the active Word document on its protection type. Full marks are given only when
' protection allows editing of form fields alone; every other case scores zero and gets the
' Html_Response_A message. Both outcomes return an Ok ready state, so the grade travels in the
' ByRef result and not in the returned state.
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Partial Friend Class AU3x4914
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " public override Function Test() As ValidationResult "

    ''' <summary>
    ''' Réalisation du test de la section.
    ''' </summary>
    ''' <param name="result">Résultat de la validation</param>
    ''' <returns>Statut de l'action (Erreur ou Warning)</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The caller's result is always replaced by a new object, so any values it had before are
        ' discarded.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The document is read before the Try, so a failure here is not wrapped with the Test
        ' error number.
        Dim document As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            ' For example, an unprotected document or one protected for comments only scores 0.
            If (CType(document, Microsoft.Office.Interop.Word._Document).ProtectionType <> WdProtectionType.wdAllowOnlyFormFields) Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

                ' Ok means the test ran, even though the score is 0.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Full marks, with the resource manager's HtmlWellDone message.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw
        Catch ex As Exception
            ' Unexpected errors get error number 2022061 (Test).
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU3x4914_Test_Error

            Trace.TraceError("Error : " + waex.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw waex
        Finally
            ' Only the local reference is cleared; the document remains open for TestComplete.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

End Class
