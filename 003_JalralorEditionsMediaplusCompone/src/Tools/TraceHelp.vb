Namespace Tools
''' <summary>
''' Calls must come in pairs: DebutTrace indents and FinTrace unindents, so a missing FinTrace
''' leaves every later trace line one level deeper.
''' </summary>
Public Class TraceHelp
  ''' <summary>
  ''' Retourne l'information de simple Trace sans parametre
  ''' </summary>
  ''' <param name="sNomClass">Nom de la class</param>
  ''' <param name="sNomFunction">Nom de la function</param>
  ''' <remarks></remarks>
  Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
    Trace.Unindent()
    Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
  End Sub

  ''' <summary>
  ''' Fin de la function avec parametre 
  ''' </summary>
  ''' <param name="sNomClass">Nom de la class</param>
  ''' <param name="sNomFunction">Nom de function</param>
  ''' <param name="sInfo">Information</param>
  ''' <remarks></remarks>
  Public Shared Sub FinTrace(ByVal sNomClass As String, ByVal sNomFunction As String, ByVal sInfo As String)
    ' Written before Unindent so the return value appears at the function's indentation, under its
    ' DEBUT line.
    Trace.TraceInformation("Retour: " & sInfo)
    Trace.Unindent()
    Trace.WriteLine("FIN function " & sNomClass & "." & sNomFunction)
  End Sub

  ''' <summary>
  ''' Debut de function
  ''' </summary>
  ''' <param name="sNomClass">Nom de la class</param>
  ''' <param name="sNomFunction">Nom de la fonction</param>
  ''' <remarks></remarks>
  Public Shared Sub DebutTrace(ByVal sNomClass As String, ByVal sNomFunction As String)
    Trace.WriteLine("DEBUT function " & sNomClass & "." & sNomFunction)
    Trace.Indent()
  End Sub
  Public Shared Sub WriteWarnTrace(ByVal sMessage As String)
    Trace.TraceWarning(sMessage)
  End Sub

End Class
End Namespace
