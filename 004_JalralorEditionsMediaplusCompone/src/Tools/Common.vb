' Provides helpers: a culture-aware decimal separator swap, two readers of Word built-in document
' properties, and a substring that returns empty instead of throwing. The two property readers
' share one pattern: they trace entry and exit with indentation, read the property through
' late-bound reflection, and signal failure with a sentinel return value rather than an exception.
Imports System.Globalization
Imports WordInterop = Microsoft.Office.Interop.Word

Namespace Tools
Public Class Common

  Public Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String
    Dim sDecimalSeparator As String = ""
    sDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    ' Only "." is replaced, so "3.5" becomes "3,5" under a culture whose separator is ","; commas
    ' already in the input stay as they are.
    Return sDecimalNumber.Replace(".", sDecimalSeparator)
  End Function

  '-------------------------------------------------------------------------
  Public Function GetCountWords(ByVal oDocument As WordInterop.Document) As Integer
    Dim returnValue As Integer = 0
    Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".GetCountWords")
    Trace.Indent()
    Try
      Dim oValue As Object
      With oDocument
        ' The "item" property of the built-in property collection is read by reflection, with the
        ' enum value as its index.
        oValue = .BuiltInDocumentProperties.GetType().InvokeMember("item", _
                                         System.Reflection.BindingFlags.GetProperty, _
                                         Nothing, _
                                         .BuiltInDocumentProperties, _
                                         New Object() {WordInterop.WdBuiltInProperty.wdPropertyWords})
        ' The "value" of the returned property object comes back as Object and is converted to
        ' Integer on assignment.
        returnValue = oValue.GetType().InvokeMember("value", _
                                                    System.Reflection.BindingFlags.GetProperty, _
                                                    Nothing, oValue, Nothing)
      End With
      Trace.TraceInformation("Retour : Ok")
      Return returnValue
    Catch oEx As Exception
      Trace.TraceError("Error : " & oEx.Message)
      ' -1 marks any failure, so callers can tell it apart from a real count of zero or more.
      Return -1
    Finally
      ' Runs on both return paths, so the trace indentation opened above is always closed.
      Trace.Unindent()
      Trace.WriteLine("FIN function " & Me.GetType.ToString & ".GetCountWords")
    End Try
  End Function

  '-------------------------------------------------------------------------
  Public Function GetTitleDocument(ByVal oDocument As WordInterop.Document) As String
    Dim returnValue As String = ""
    Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".GetTitleDocument")
    Trace.Indent()
    Try
      Dim oValue As Object
      With oDocument
        oValue = .BuiltInDocumentProperties.GetType().InvokeMember("item", _
                                         System.Reflection.BindingFlags.GetProperty, _
                                         Nothing, _
                                         .BuiltInDocumentProperties, _
                                         New Object() {WordInterop.WdBuiltInProperty.wdPropertyTitle})
        returnValue = oValue.GetType().InvokeMember("value", _
                                                    System.Reflection.BindingFlags.GetProperty, _
                                                    Nothing, oValue, Nothing)
      End With
      Trace.TraceInformation("Retour : Ok")
      Return returnValue
    Catch oEx As Exception
      Trace.TraceError("Error : " & oEx.Message)
      ' A failed read and an empty title both give "", so callers cannot tell them apart.
      Return ""
    Finally
      Trace.Unindent()
      Trace.WriteLine("FIN function " & Me.GetType.ToString & ".GetTitleDocument")
    End Try
  End Function

  Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
    Try
      ' An out-of-range start or length gives an empty string, not a partial one: "abc" with start
      ' 1 and length 5 returns "".
      Return text.Substring(startIndex, length)
    Catch ex As ArgumentOutOfRangeException
      Return String.Empty
    End Try
  End Function

End Class
End Namespace
