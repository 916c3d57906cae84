Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4605: the unit's own PreTest check.
''' </summary>
Partial Friend Class AU3x4605

    ''' <summary>PreTest: the document still holds the drawing to format.</summary>
    Private Function isPreTest605Ok(ByVal oDocument As MsWord.Document) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "isPreTest605Ok")
        Dim bOk As Boolean = False
        Try
            ' Floating and inline shapes are added together, so one of either kind is enough. For
            ' example, 0 floating plus 1 inline gives 1 > 0, which passes. The kind of drawing is
            ' not examined, unlike the AutoShapeType test in the ellipse check.
            bOk = oDocument.Shapes.Count + oDocument.InlineShapes.Count > 0
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok")
            Throw
        Catch ex As Exception
            ' Other errors, such as a COM failure while reading a count, are wrapped with the
            ' original as the inner exception and given this unit's PreTest error number.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isPreTest605Ok de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4605_isPreTest605Ok_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok")
            Throw oEx
        End Try
        ' The result is traced before the branch, so both outcomes are logged.
        TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest605Ok", bOk.ToString)
        If bOk Then Return New ReadyState(ReadyState.EnuReadyState.Ok)
        ' On failure the host gets a warning dialog to show, plus a request to run the check
        ' again.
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
