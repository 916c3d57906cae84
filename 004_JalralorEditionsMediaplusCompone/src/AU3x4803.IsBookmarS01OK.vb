Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4803: the check of bookmark s01.
''' </summary>
Partial Friend Class AU3x4803

    ''' <summary>PreTest: bookmark s01 is there.</summary>
    Private Function IsBookmarS01OK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As MsWord.Document) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsBookmarS01OK")
        Dim bOk As Boolean = False
        Try
            ' Only the existence of the bookmark named "s01" is tested. Its text and position are
            ' not looked at.
            bOk = oDocument.Bookmarks.Exists("s01")
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as the inner exception and tagged
            ' with the s01 bookmark error number.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode IsBookmarS01OK de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4803_isBookmarkS01_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarS01OK", bOk.ToString)
        ' The warning texts below are read from the resources argument passed to this method. On
        ' failure, ShowDialogAndStartAgain carries them back to the host.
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
