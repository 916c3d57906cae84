Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4814: the paragraph checks.
''' </summary>
Partial Friend Class AU3x4814

    ''' <summary>PreTest: the document still has the paragraphs it had at Init.</summary>
    Private Function CountParagraphOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As MsWord.Document) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "CountParagraphOk")
        Dim bOk As Boolean = False
        Try
            ' The count must equal pioUserParameters.NumberParagraph exactly, so adding or
            ' removing a single paragraph, even an empty one, fails. For example, 12 stored and 13
            ' now gives False.
            bOk = oDocument.Paragraphs.Count = pioUserParameters.NumberParagraph
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk")
            Throw
        Catch ex As Exception
            ' Other failures, such as a COM error while counting, are wrapped with the original as
            ' the inner exception and numbered for this check.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode CountParagraphOk de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4814_CountParagraphOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CountParagraphOk", bOk.ToString)
        ' A changed paragraph count leads to the warning dialog and a request to start again, not
        ' to an exception.
        If bOk Then Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        With oMessageBoxContent
            .Message = resources.GetStringValue("General_Message_D")
            .Title = resources.GetStringValue("MessageBox_Title_Warning")
            .Buttons = MessageBoxButtons.OK
            .Icon = MessageBoxIcon.Exclamation
        End With
        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
    End Function

    ''' <summary>PreTest: the first paragraph is still the level-1 heading of the document.</summary>
    Private Function StyleParagraphOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As MsWord.Document) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "StyleParagraphOk")
        Dim bOk As Boolean = False
        Try
            ' Word collections start at 1, so Paragraphs(1) is the first paragraph. Only its
            ' outline level is compared, so any style or direct paragraph formatting that gives
            ' level 1 passes.
            bOk = oDocument.Paragraphs(1).OutlineLevel = MsWord.WdOutlineLevel.wdOutlineLevel1
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk")
            Throw
        Catch ex As Exception
            ' Other errors are wrapped with the original as the inner exception and tagged with
            ' the style check's number.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode StyleParagraphOk de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4814_StyleParagraphOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "StyleParagraphOk", bOk.ToString)
        ' If the first paragraph is not at outline level 1, the host shows the warning box and
        ' starts the check again.
        If bOk Then Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        With oMessageBoxContent
            .Message = resources.GetStringValue("General_Message_D")
            .Title = resources.GetStringValue("MessageBox_Title_Warning")
            .Buttons = MessageBoxButtons.OK
            .Icon = MessageBoxIcon.Exclamation
        End With
        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
    End Function

End Class
