Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4104: the check that bookmark s01 starts its paragraph.
''' </summary>
Partial Friend Class AU3x4104

    ''' <summary>PreTest: the bookmark begins at the start of its paragraph.</summary>
    Private Function BookmarkStart(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As MsWord.Document, ByVal sBookmark As String) As ReadyState
        ' The trace opened here is closed on every way out. An exception closes it with no result,
        ' and a normal return closes it with bOk written as text.
        TraceHelp.DebutTrace(Me.GetType.ToString, "BookmarkStart")
        Dim bOk As Boolean = False
        Try
            ' Indexing Word's Bookmarks collection by a name that no bookmark bears raises an
            ' error. A missing bookmark therefore ends in the general Catch and leaves as an
            ' exception, not as the warning dialog.
            Dim oRange As MsWord.Range = oDocument.Bookmarks(sBookmark).Range
            ' Character positions are compared. A bookmark starting at 120 in a paragraph that
            ' starts at 120 passes, and one starting at 125 in that paragraph fails.
            bOk = oRange.Start = oRange.Paragraphs(1).Range.Start
        Catch ex As WindowsApplicationException
            ' An error already of the component's exception type goes out unchanged and keeps its
            ' own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkStart")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode BookmarkStart de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4104_BookmarkStart_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkStart")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkStart", bOk.ToString)
        ' A failed check falls through to build the warning returned below.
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

End Class
