Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4819: the count of citations.
''' </summary>
Partial Friend Class AU3x4819

    ''' <summary>Test: how many citation fields the document has; oField is the last one.</summary>
    Private Function CountCitation(ByVal oDocument As MsWord.Document, ByRef oField As MsWord.Field) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "CountCitation")
        ' iValue starts at 0. With no citation field the method returns 0, and oField keeps
        ' whatever the caller passed in.
        Dim iValue As Integer = 0
        Try
            ' Each field in the collection is visited and none is skipped. After the loop oField
            ' holds the last citation met, not the first. For example, three citations return 3
            ' and the third field.
            For Each oEachField As MsWord.Field In oDocument.Fields
                If oEachField.Type = MsWord.WdFieldType.wdFieldCitation Then
                    iValue += 1
                    oField = oEachField
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountCitation")
            Throw
        Catch ex As Exception
            ' Any other exception, such as a COM error while reading a field's type, is wrapped
            ' with the original as the inner exception and numbered for CountCitation.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode CountCitation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4819_CountCitation_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CountCitation")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CountCitation", iValue.ToString)
        Return iValue
    End Function

End Class
