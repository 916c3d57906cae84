Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4905: the check of Marie's revisions.
''' </summary>
Partial Friend Class AU3x4905

    ''' <summary>Test: none of Marie's revisions is left (each was accepted or rejected).</summary>
    Private Function IsRevisionMarieOk(ByVal oDocument As MsWord.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsRevisionMarieOk")
        Dim bOk As Boolean = False
        Try
            ' The check starts as passed, and only a matching revision fails it, so a document
            ' with no revisions returns True.
            bOk = True
            For Each oRevision As MsWord.Revision In oDocument.Revisions
                ' Author is lowercased before Contains, so the match ignores case and also hits
                ' any longer author string that contains the text. The loop goes on after a hit,
                ' but the result stays False.
                If oRevision.Author.ToLower.Contains("marie") Then bOk = False
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsRevisionMarieOk")
            Throw
        Catch ex As Exception
            ' Any other error while reading revisions is wrapped with the original as the inner
            ' exception and tagged with this check's number.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode IsRevisionMarieOk de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4905_IsRevisionMarieOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsRevisionMarieOk")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsRevisionMarieOk", bOk.ToString)
        Return bOk
    End Function

End Class
