' Shared helpers that bracket each traced routine with matching start and end lines written to
' System.Diagnostics.Trace. They indent the output in between, so nested calls appear as nested
' blocks and each end line lines up with its start line.
Namespace Tools

    Public Class TraceHelp

#Region "New"
        Public Sub New()
        End Sub
#End Region

        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
            Trace.Unindent()
            Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
        End Sub

        ''' <summary>
        ''' Logs the returned value before unindenting, so it appears at the routine's inner level.
        ''' </summary>
        Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
            Trace.TraceInformation("Retour: " & sInfo)
            Trace.Unindent()
            Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
        End Sub

        Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
            Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
            Trace.Indent()
        End Sub
    End Class
End Namespace
