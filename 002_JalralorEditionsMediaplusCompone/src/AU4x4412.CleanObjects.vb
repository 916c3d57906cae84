''' <summary>
''' The rest of AU4x4412: releasing the Excel objects a phase held.
''' </summary>
Partial Friend Class AU4x4412

    ''' <summary>
    ''' Drops the reference the phase held. With bCollect, the released objects are also
    ''' collected at once, as the last release of a phase.
    ''' </summary>
    Private Sub CleanObjects(ByRef oObject As Object, Optional ByVal bCollect As Boolean = False)
        oObject = Nothing
        If bCollect Then
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
    End Sub

End Class
