Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4504: the check that the empty column was the one deleted.
''' </summary>
Partial Friend Class AU3x4504

    ''' <summary>Test: no column left has an empty heading cell.</summary>
    Private Function ColumnDeletedOK(ByVal oDocument As MsWord.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "ColumnDeletedOK")
        Dim bOk As Boolean = False
        Try
            ' The flag starts True, and one empty heading cell is enough to clear it. No later
            ' cell can set it back.
            bOk = True
            ' Tables.Item(1) and Rows.Item(1) raise when the document has no table, and that error
            ' lands in the general Catch below.
            For Each oCell As MsWord.Cell In oDocument.Tables.Item(1).Rows.Item(1).Cells
                ' Word ends each cell's text with a two-character end-of-cell mark, so an empty
                ' cell reads as length 2. A heading such as "Prix" gives 6 and keeps bOk, while an
                ' empty heading gives 2 and clears it.
                If oCell.Range.Text.Length <= 2 Then bOk = False
            Next
        Catch ex As WindowsApplicationException
            ' A component exception keeps its error number and leaves unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString, "ColumnDeletedOK")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode ColumnDeletedOK de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4504_ColumnDeletedOK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ColumnDeletedOK")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ColumnDeletedOK", bOk.ToString)
        ' A plain Boolean is returned rather than a ReadyState, so the caller decides what a
        ' failure means.
        Return bOk
    End Function

End Class
