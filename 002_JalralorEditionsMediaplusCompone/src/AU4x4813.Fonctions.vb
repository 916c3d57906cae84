' Grading helpers that read the Locked state of Excel ranges. CellLocked reports whether a target
' range counts as locked, and OthersCellsUnlocked checks whether any cell in the one-cell frame
' around C4:G13 is unlocked. Test calls CellLocked on C4:G13 of the second worksheet first, then
' OthersCellsUnlocked, and a True from either gives a score of 0. Both rethrow
' WindowsApplicationException unchanged and wrap any other exception with their own error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.AU4x4813.enuExceptionNumber
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Partial Friend Class AU4x4813

#Region "Private Methods"

#Region "Functions"

    ''' <summary>
    ''' Indique une cellule est verrouillee ou pas
    ''' </summary>
    ''' <param name="oRange">La plage a controler</param>
    ''' <returns>
    ''' True : Si verrouillee sinon False
    ''' </returns>
    ''' <history>
    '''     [04/09/2007] Created
    ''' </history>
    Private Function CellLocked(ByVal oRange As ExcelInterop.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CellLocked")
        Try

            ' Locked comes back as DBNull when a multi-cell range mixes locked and unlocked cells,
            ' and this counts as locked. For example, if only C4 is unlocked, the range still
            ' fails.
            If IsDBNull(oRange.Locked) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellLocked", "True")
                Return (True)
            End If

            ' Once past the DBNull check, every cell shares one state, so True here means the
            ' whole range is locked.
            If CBool(oRange.Locked) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellLocked", "True")
                Return (True)
            End If

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellLocked")
            Throw
        Catch e As Exception
            ' Wraps other failures, such as COM errors from reading the range, under this method's
            ' error number.
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction CellLocked du point : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_CellLocked_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellLocked")
            Throw eR
        End Try

        ' Reached only when every cell in the range is unlocked.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellLocked", "False")
        Return (False)

    End Function

    ''' <summary>
    ''' Verifie si l'une des cellules autour de la zone C4:G13 est deverrouillee
    ''' </summary>
    ''' <history>
    '''     [04/09/2007] Created
    ''' </history>
    Private Function OthersCellsUnlocked(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRange1 As ExcelInterop.Range = Nothing
        Dim oRange2 As ExcelInterop.Range = Nothing
        Dim oRange3 As ExcelInterop.Range = Nothing
        Dim oRange4 As ExcelInterop.Range = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "OthersCellsUnlocked")

        Try

            ' Rows 3 and 14 span B to H, so they cover the corner cells, and the column ranges
            ' only need rows 4 to 13.
            oRange1 = oSheet.Range("B3:H3")
            oRange2 = oSheet.Range("B14:H14")
            oRange3 = oSheet.Range("B4:B13")
            oRange4 = oSheet.Range("H4:H13")

            ' A mixed DBNull state on any edge means at least one cell there is unlocked.
            If IsDBNull(oRange1.Locked) Or _
               IsDBNull(oRange2.Locked) Or _
               IsDBNull(oRange3.Locked) Or _
               IsDBNull(oRange4.Locked) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "OthersCellsUnlocked", "True")
                Return (True)
            End If

            If Not CBool(oRange1.Locked) Or _
               Not CBool(oRange2.Locked) Or _
               Not CBool(oRange3.Locked) Or _
               Not CBool(oRange4.Locked) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "OthersCellsUnlocked", "True")
                Return (True)
            End If

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "OthersCellsUnlocked")
            Throw
        Catch e As Exception
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction OthersCellsUnlocked du point : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_OthersCellsUnlocked_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "OthersCellsUnlocked")
            Throw eR
        Finally
            oRange1 = Nothing
            oRange2 = Nothing
            oRange3 = Nothing
            oRange4 = Nothing
        End Try

        ' Reached only when all four edges are entirely locked.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "OthersCellsUnlocked", "False")
        Return (False)

    End Function

#End Region

#End Region

End Class
