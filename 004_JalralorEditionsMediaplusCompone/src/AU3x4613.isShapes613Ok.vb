Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The rest of AU3x4613: the check of the unit's four drawings.
''' </summary>
Partial Friend Class AU3x4613

    ''' <summary>PreTest: the drawings pba613, lev613, cim613 and 180a613 are there.</summary>
    Private Function isShapes613Ok(ByVal oDocument As MsWord.Document) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "isShapes613Ok")
        Dim bOk As Boolean = False
        Try
            ' Names are collected once and lowercased, so the four lookups below ignore case. For
            ' example, a shape named "PBA613" counts as "pba613".
            Dim oNames As New List(Of String)
            ' Only the floating Shapes collection is read, so an inline picture carrying one of
            ' these names is not seen.
            For Each oShape As MsWord.Shape In oDocument.Shapes
                oNames.Add(oShape.Name.ToLower)
            Next
            ' All four names must be present, and AndAlso stops at the first one that is missing.
            ' Duplicate names do no harm, because Contains needs only one hit.
            bOk = oNames.Contains("pba613") AndAlso oNames.Contains("lev613") AndAlso oNames.Contains("cim613") AndAlso oNames.Contains("180a613")
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isShapes613Ok")
            Throw
        Catch ex As Exception
            ' Other failures, such as a COM error while reading a shape name, are wrapped with the
            ' original as the inner exception and numbered for this check.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode isShapes613Ok de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4613_isShapes613Ok_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isShapes613Ok")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isShapes613Ok", bOk.ToString)
        ' If any of the four names is missing, the host gets the warning box and is asked to start
        ' again.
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
