Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4912: the check of the saved copy.
''' </summary>
Partial Friend Class AU3x4912

    ''' <summary>Test: True when the saved copy opens.</summary>
    Private Function OpenDocument(ByVal sFile As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "OpenDocument")
        Dim bOk As Boolean = False
        Try
            Try
                ' Opens the file hidden through the shared Word application; a COM failure here,
                ' such as a file Word cannot read, is caught just below and reported as False
                ' rather than as an error.
                Dim oCopy As MsWord.Document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=sFile, Visible:=False)
                ' Closes without saving, so the check leaves the file on disk unchanged; if Close
                ' itself raises a COM error, bOk stays False.
                oCopy.Close(False)
                bOk = True
            Catch exOpen As Runtime.InteropServices.COMException
                bOk = False
            End Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "OpenDocument")
            Throw
        Catch ex As Exception
            ' Any failure other than a COM error is wrapped with this method's error number,
            ' logged and rethrown, so the caller never receives False for it.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode OpenDocument de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4912_OpenDocument_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "OpenDocument")
            Throw oEx
        End Try
        ' Only the normal path traces the result.
        TraceHelp.FinTrace(Me.GetType.ToString, "OpenDocument", bOk.ToString)
        Return bOk
    End Function

End Class
