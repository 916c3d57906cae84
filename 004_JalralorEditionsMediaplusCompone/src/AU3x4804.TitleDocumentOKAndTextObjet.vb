Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4804: the title check and the text of the header's object.
''' </summary>
Partial Friend Class AU3x4804

    ''' <summary>PreTest: the document has a title for the header to show.</summary>
    Private Function TitleDocumentOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As MsWord.Document) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TitleDocumentOK")
        Dim bOk As Boolean = False
        Try
            ' The title comes from Tools.Common.GetTitleDocument, and any string other than ""
            ' passes. A title made only of spaces counts as present.
            bOk = New Tools.Common().GetTitleDocument(oDocument) <> ""
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TitleDocumentOK")
            Throw
        Catch ex As Exception
            ' Other failures, including any raised inside GetTitleDocument that are not of this
            ' type, are wrapped with the original as the inner exception and numbered for this
            ' check.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TitleDocumentOK de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_TitleDocumentOK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TitleDocumentOK")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TitleDocumentOK", bOk.ToString)
        ' With no title, the host gets the warning dialog and a request to start again; nothing is
        ' thrown.
        If bOk Then Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        With oMessageBoxContent
            .Message = resources.GetStringValue("General_Message_D")
            .Title = resources.GetStringValue("MessageBox_Title_Warning")
            .Buttons = MessageBoxButtons.OK
            .Icon = MessageBoxIcon.Exclamation
        End With
        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
    End Function

    ''' <summary>Test: the text of the field or content control found in the header, with its range; "" for a drawing.</summary>
    Private Function TextObjet(ByVal oHeader As MsWord.HeaderFooter, ByVal oObjet As TypeObjet, ByRef oRangeObjet As MsWord.Range) As String
        TraceHelp.DebutTrace(Me.GetType.ToString, "TextObjet")
        ' sValue starts as "". A drawing, or any TypeObjet value other than the two below,
        ' therefore returns "" and leaves oRangeObjet as the caller passed it.
        Dim sValue As String = ""
        Try
            ' Fields and content controls are handled the same way: the whole header range is
            ' taken, not the range of the object itself. The returned text therefore includes
            ' everything else in that header.
            If oObjet = TypeObjet.Field OrElse oObjet = TypeObjet.ContentControl Then
                ' oRangeObjet is ByRef, so the caller receives this header range and can inspect
                ' or change it after the call.
                oRangeObjet = oHeader.Range
                sValue = oRangeObjet.Text
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet")
            Throw
        Catch ex As Exception
            ' Other errors, such as a COM failure reading the header, are wrapped with the
            ' original as the inner exception and numbered for TextObjet.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode TextObjet de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4804_TextObjet_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TextObjet", sValue.ToString)
        Return sValue
    End Function

End Class
