Imports System.Globalization
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint

Namespace Tools
    ''' <summary>
    ''' Helpers the units share: finding words in a shape's text, charts of a presentation, layouts
    ''' of its master, and string helpers.
    ''' </summary>
    Public Class Common

        ''' <summary>A chart found on a slide, and whether it carries a tag set in InitComplete.</summary>
        Public Structure GraphResult
            Dim SlideIndex As Integer
            Dim Shape As PowerPointInterop.Shape
            Dim IsTag As Boolean
        End Structure

        ''' <summary>
        ''' Only "." is replaced with the current culture's decimal separator.
        ''' </summary>
        Public Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String
            Return sDecimalNumber.Replace(".", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
        End Function

        ''' <summary>An out-of-range start or length gives "" instead of an exception.</summary>
        Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
            Try
                Return text.Substring(startIndex, length)
            Catch ex As ArgumentOutOfRangeException
                Return String.Empty
            End Try
        End Function

        ''' <summary>Number of times sWord stands as a whole word in the range (TextRange or TextRange2);
        ''' with bMatchCase the case must match too.</summary>
        Public Function FindText(ByVal oRange As Object, ByVal sWord As String, ByVal bMatchCase As Boolean) As Integer
            Dim sText As String = CStr(oRange.Text)
            Dim oOptions As Text.RegularExpressions.RegexOptions = If(bMatchCase, Text.RegularExpressions.RegexOptions.None, Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return Text.RegularExpressions.Regex.Matches(sText, "(?<!\w)" & Text.RegularExpressions.Regex.Escape(sWord) & "(?!\w)", oOptions).Count
        End Function

        ''' <summary>Place (from 1) in oRange.Words of the iOccurrence-th word equal to sWord; 0 when absent.</summary>
        Public Function GetTextPosition(ByVal oRange As Object, ByVal sWord As String, ByVal iOccurrence As Integer) As Integer
            Dim iFound As Integer = 0
            Dim oWords As Object = oRange.Words()
            For i As Integer = 1 To CInt(oWords.Count)
                If String.Equals(CStr(oRange.Words(i).TrimText.Text), sWord, StringComparison.CurrentCultureIgnoreCase) Then
                    iFound += 1
                    If iFound = iOccurrence Then Return i
                End If
            Next
            Return 0
        End Function

        ''' <summary>The layout of the first master that bears this name; Nothing when none does.</summary>
        Public Function GetMasterCustomLayout(ByVal sLayoutName As String, ByVal oPresentation As PowerPointInterop.Presentation) As PowerPointInterop.CustomLayout
            For Each oDesign As PowerPointInterop.Design In oPresentation.Designs
                For Each oLayout As PowerPointInterop.CustomLayout In oDesign.SlideMaster.CustomLayouts
                    If oLayout.Name = sLayoutName Then Return oLayout
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>The charts of one slide (iSlide) or of every slide (-1).</summary>
        Public Function GetGraphCount(ByVal oPresentation As PowerPointInterop.Presentation, ByVal iSlide As Integer) As List(Of GraphResult)
            Dim oResults As New List(Of GraphResult)
            For Each oSlide As PowerPointInterop.Slide In oPresentation.Slides
                If iSlide <> -1 AndAlso oSlide.SlideIndex <> iSlide Then Continue For
                For Each oShape As PowerPointInterop.Shape In oSlide.Shapes
                    If oShape.HasChart = Microsoft.Office.Core.MsoTriState.msoTrue Then
                        oResults.Add(New GraphResult With {.SlideIndex = oSlide.SlideIndex, .Shape = oShape, .IsTag = oShape.Tags("Identite") <> ""})
                    End If
                Next
            Next
            Return oResults
        End Function

    End Class
End Namespace
