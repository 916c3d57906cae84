' Finds the running slide show window whose presentation is the exercise's working file, for use
' by the grading in Test. It walks the slide show windows and returns the first match, or Nothing
' when none matches. A WindowsApplicationException passes through unchanged, while any other error
' is traced and wrapped with the SlideShowOK error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp

Partial Friend Class AU2x4117

#Region "Private Functions"

    Private Function SlideShowOK() As Microsoft.Office.Interop.PowerPoint.SlideShowWindow

        DebutTrace(Me.GetType.ToString, "SlideShowOK")

        Try
            Dim I As Integer
            ' SlideShowWindows is a 1-based COM collection, so the loop runs from 1 to Count and
            ' does not run at all when Count is 0.
            For I = 1 To My.Component.ApplicationManager.Application.SlideShowWindows.Count
                ' A window matches when its presentation name, lowered, equals the lowered
                ' destination name either as is or with AppExt appended.
                If My.Component.ApplicationManager.Application.SlideShowWindows.Item(I).Presentation.Name.ToLower = resources.GetStringValue("File_DestinationName_1").ToLower _
                            Or My.Component.ApplicationManager.Application.SlideShowWindows.Item(I).Presentation.Name.ToLower & resources.GetBaseStringValue("AppExt") = resources.GetStringValue("File_DestinationName_1").ToLower Then
                    Trace.TraceInformation("Retour : ok")
                    Return My.Component.ApplicationManager.Application.SlideShowWindows.Item(I)
                End If
            Next

            FinTrace(Me.GetType.ToString, "SlideShowOK", "Nothing")
            Return Nothing

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "SlideShowOK")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsParagraphsCorrect", ex)
            oAppEx.ErrorNumber = enuExceptionNumber.AU2x1117_SlideShowOK_Error

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "SlideShowOK")
            Throw oAppEx

        End Try

    End Function

#End Region

End Class
