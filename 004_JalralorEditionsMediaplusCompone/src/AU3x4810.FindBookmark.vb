Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4810: the lookup of a bookmark's text.
''' </summary>
Partial Friend Class AU3x4810

    ''' <summary>Test: True with the bookmark's text when the bookmark exists.</summary>
    Private Function FindBookmark(ByVal oDocument As MsWord.Document, ByVal sName As String, ByRef sText As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "FindBookmark")
        Dim bOk As Boolean = False
        Try
            ' sText is written only when the bookmark exists. Otherwise the caller's value is left
            ' untouched and False is returned, so sText should be read only after a True result.
            If oDocument.Bookmarks.Exists(sName) Then
                ' The same sName is used both for the existence test and for the lookup by name
                ' that fetches the range.
                sText = oDocument.Bookmarks(sName).Range.Text
                bOk = True
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "FindBookmark")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as the inner exception and numbered
            ' for FindBookmark.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode FindBookmark de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4810_FindBookmark_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "FindBookmark")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "FindBookmark", bOk.ToString)
        Return bOk
    End Function

End Class
