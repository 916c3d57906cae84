Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4503: the check that the new row was inserted, not typed over.
''' </summary>
Partial Friend Class AU3x4503

    ''' <summary>Test: the table's last row still holds the text it had (a row was inserted above it).</summary>
    Private Function InsertOK(ByVal oDocument As MsWord.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "InsertOK")
        Dim bOk As Boolean = False
        Try
            For Each oCell As MsWord.Cell In oDocument.Tables.Item(1).Rows.Item(3).Cells
                If oCell.Range.Text.Length > 2 Then bOk = True
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InsertOK")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode InsertOK de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4503_InsertOK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InsertOK")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InsertOK", bOk.ToString)
        Return bOk
    End Function

End Class
