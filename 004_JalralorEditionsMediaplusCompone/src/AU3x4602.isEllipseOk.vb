Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4602: the check of the ellipse.
''' </summary>
Partial Friend Class AU3x4602

    ''' <summary>PreTest: the document holds an ellipse (autoshape type 9, oval).</summary>
    Private Function isEllipseOk(ByVal oDocument As MsWord.Document) As ReadyState
        ' The trace opened here is closed on each exit, with the result only on a normal return.
        TraceHelp.DebutTrace(Me.GetType.ToString, "isEllipseOk")
        Dim bOk As Boolean = False
        Try
            ' Only the floating Shapes collection is walked. Inline shapes are not looked at, so a
            ' document whose only shapes are inline leaves bOk False.
            For Each oShape As MsWord.Shape In oDocument.Shapes
                ' The loop does not stop at a match. Once bOk is True it stays True, so a matching
                ' shape anywhere in the collection is enough.
                If oShape.AutoShapeType = 9 Then bOk = True
            Next
        Catch ex As WindowsApplicationException
            ' A component exception is rethrown unchanged, keeping its error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "isEllipseOk")
            Throw
        Catch ex As Exception
            ' Other errors are wrapped with this method's own number and traced as errors before
            ' they leave.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isEllipseOk de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4602_isEllipseOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isEllipseOk")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isEllipseOk", bOk.ToString)
        ' With no matching shape, the state goes back with the warning content built below.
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
