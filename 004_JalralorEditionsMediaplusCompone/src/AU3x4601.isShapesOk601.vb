Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4601: the check that the document holds its drawings.
''' </summary>
Partial Friend Class AU3x4601

    ''' <summary>PreTest: the document holds a drawing.</summary>
    Private Function isShapesOk601(ByVal oDocument As MsWord.Document) As ReadyState
        ' The trace is closed on every way out, and only the normal return reports the result.
        TraceHelp.DebutTrace(Me.GetType.ToString, "isShapesOk601")
        Dim bOk As Boolean = False
        Try
            ' Floating shapes and inline shapes are counted together, so one of either kind is
            ' enough. Zero floating shapes plus one inline shape gives 1 and passes, and a
            ' document with neither gives 0 and fails.
            bOk = oDocument.Shapes.Count + oDocument.InlineShapes.Count > 0
        Catch ex As WindowsApplicationException
            ' Exceptions of the component's type pass through with their own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "isShapesOk601")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with this method's number and logged before it is thrown.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isShapesOk601 de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4601_isShapesOk601_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isShapesOk601")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isShapesOk601", bOk.ToString)
        ' The warning below is built only when the count is 0.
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
