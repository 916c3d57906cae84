Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4902: the check of a saved copy.
''' </summary>
Partial Friend Class AU3x4902

    ''' <summary>Test: opens the saved copy and tells whether it holds the text.</summary>
    Private Function OpenDocument(ByVal sFile As String, ByVal sText As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "OpenDocument")
        Dim bOk As Boolean = False
        Try
            ' The copy is opened hidden through the shared application object, so no window
            ' appears for it while the other documents stay open.
            Dim oCopy As MsWord.Document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=sFile, Visible:=False)
            ' IndexOf does a case-sensitive search over the whole main text. A match at any
            ' position counts, and -1 means the text is absent.
            bOk = oCopy.Content.Text.IndexOf(sText) <> -1
            ' Closing with False discards any changes, so the saved file on disk is left as it
            ' was.
            oCopy.Close(False)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "OpenDocument")
            Throw
        Catch ex As Exception
            ' Other failures, such as the file failing to open, are wrapped with the original as
            ' the inner exception and numbered for OpenDocument.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode OpenDocument de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4902_OpenDocument_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "OpenDocument")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "OpenDocument", bOk.ToString)
        Return bOk
    End Function

End Class
