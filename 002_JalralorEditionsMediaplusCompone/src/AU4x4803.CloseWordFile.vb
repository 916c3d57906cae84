Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' The rest of AU4x4803: closing the Word application that the unit may hold.
''' </summary>
Partial Friend Class AU4x4803

    ''' <summary>
    ''' Quits Word without saving when the unit holds it, and forgets it.
    ''' </summary>
    Private Sub CloseWordFile()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "CloseWordFile")

        Try
            If oAppliWord IsNot Nothing Then
                oAppliWord.Quit(False)
                oAppliWord = Nothing
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CloseWordFile")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la fermeture de Word", ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_CloseWordFile_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "CloseWordFile")
            Throw er
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "CloseWordFile")

    End Sub

End Class
