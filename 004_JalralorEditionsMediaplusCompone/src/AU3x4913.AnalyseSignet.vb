Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4913: the checks of bookmarks s01 to s03.
''' </summary>
Partial Friend Class AU3x4913

    ''' <summary>Test: bookmark s01 is there and holds text; otherwise the result is 0 with Html_Response_A.</summary>
    Private Function AnalyseSignetS1(ByVal oDocument As MsWord.Document, ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseSignetS1")
        Dim bOk As Boolean = False
        Try
            ' AndAlso evaluates Exists first, so a missing bookmark never reaches the indexer
            ' lookup. Trim makes a bookmark that holds only white space count as empty: "  " trims
            ' to "", so bOk is False.
            bOk = oDocument.Bookmarks.Exists("s01") AndAlso oDocument.Bookmarks("s01").Range.Text.Trim <> ""
            If Not bOk Then
                ' Only the failing case writes to result, and because result is ByRef the caller
                ' sees the change. On success, result is left exactly as it was passed in, so an
                ' earlier score survives.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS1")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode AnalyseSignetS1 de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4913_AnalyseSignetS1_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS1")
            Throw oEx
        End Try
        ' The boolean is traced only on the normal path; the exception paths end the trace without
        ' it.
        TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS1", bOk.ToString)
        Return bOk
    End Function

    ''' <summary>Test: bookmark s02 is there and holds text; otherwise the result is 0 with Html_Response_B.</summary>
    Private Function AnalyseSignetS2(ByVal oDocument As MsWord.Document, ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseSignetS2")
        Dim bOk As Boolean = False
        Try
            ' This is the same test as AnalyseSignetS1, applied to bookmark s02. The three methods
            ' differ only in the bookmark name, the message key and the error number, so a change
            ' to one usually belongs in all three.
            bOk = oDocument.Bookmarks.Exists("s02") AndAlso oDocument.Bookmarks("s02").Range.Text.Trim <> ""
            If Not bOk Then
                result.Score = 0
                ' Message is assigned, not appended, so a later failing check that receives the
                ' same result replaces this text.
                result.Message = Resources.GetStringValue("Html_Response_B")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS2")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode AnalyseSignetS2 de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4913_AnalyseSignetS2_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS2")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS2", bOk.ToString)
        Return bOk
    End Function

    ''' <summary>Test: bookmark s03 is there and holds text; otherwise the result is 0 with Html_Response_C.</summary>
    Private Function AnalyseSignetS3(ByVal oDocument As MsWord.Document, ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseSignetS3")
        Dim bOk As Boolean = False
        Try
            ' String.Trim also removes carriage returns, so a bookmark range that holds only a
            ' paragraph mark counts as empty.
            bOk = oDocument.Bookmarks.Exists("s03") AndAlso oDocument.Bookmarks("s03").Range.Text.Trim <> ""
            If Not bOk Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS3")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode AnalyseSignetS3 de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4913_AnalyseSignetS3_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS3")
            Throw oEx
        End Try
        ' True means s03 exists and holds visible text; result was not touched.
        TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSignetS3", bOk.ToString)
        Return bOk
    End Function

End Class
