' Classifies how the rows of a worksheet are grouped by reading the outline level of rows 3
' through 22 once, in the constructor. It counts how many of those 20 rows match each of five
' expected level patterns. testLevel sends each row to one of six TestCase routines by its row
' number, and each routine raises the counters whose pattern expects the level it sees. The public
' functions only compare counters with 20, so a pattern counts as present only when every row
' matched it. Errors other than WindowsApplicationException are wrapped with a number from
' enuExceptionNumber and rethrown after the routine closes its trace.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Namespace Tools

    Public Class OutlineLevel

#Region "Private Variables"

        ''' <summary>
        ''' Each counter holds the number of rows, out of the 20 examined, whose level fits one
        ''' pattern. A row adds at most one to each counter, so 20 means a full match. This one
        ''' expects level 1 on rows 3 and 22, level 2 on rows 9, 15 and 21, and level 3 on every
        ''' other row.
        ''' </summary>
        Private pilListA_NoChange As Int32 = 0
        ''' <summary>
        ''' Expects level 1 on rows 3 and 4, level 2 on rows 5, 11 and 17, and level 3 on every
        ''' other row.
        ''' </summary>
        Private pilListB_NoChange As Int32 = 0
        ''' <summary>
        ''' Expects level 1 on rows 3, 9, 15, 21 and 22 and level 2 on every other row;
        ''' isModifiedOutline and isInvalideOutline read it.
        ''' </summary>
        Private pilListA_Correct As Int32 = 0
        ''' <summary>
        ''' Expects level 1 on rows 3, 4, 5, 11 and 17 and level 2 on every other row.
        ''' </summary>
        Private pilListB_Correct As Int32 = 0
        ''' <summary>
        ''' Every TestCase routine adds one here for level 1, so 20 means no row in the range is
        ''' grouped.
        ''' </summary>
        Private pilNoList As Int32 = 0

#End Region

#Region " Classes Shared Enums "

        ''' <summary>
        ''' Error numbers attached to wrapped exceptions, one per routine. Members after the first
        ''' take consecutive values, so inserting one in the middle shifts the numbers of every
        ''' member after it.
        ''' </summary>
        Friend Enum enuExceptionNumber As Int32

            OutlineLevel_testLevel_Error = 2005819
            OutlineLevel_TestCase1_Error
            OutlineLevel_TestCase2_Error
            OutlineLevel_TestCase3_Error
            OutlineLevel_TestCase4_Error
            OutlineLevel_TestCase5_Error
            OutlineLevel_TestCase6_Error
            OutlineLevel_hasSubtotals_Error
            OutlineLevel_isOutlineDeleted_Error
            OutlineLevel_isInvalideOutline_Error
            OutlineLevel_isModifiedOutline_Error
            OutlineLevel_New_Error

        End Enum

#End Region

#Region "Properties"

#End Region

#Region "New"

        ''' <summary>
        ''' All analysis happens here, so the counters describe the sheet as it was when the
        ''' instance was built, and later edits to the sheet are not seen by the query functions. A
        ''' WindowsApplicationException from testLevel is passed on as is; anything else becomes a
        ''' single OutlineLevel_New_Error.
        ''' </summary>
        Public Sub New(ByVal osheet As Microsoft.Office.Interop.Excel.Worksheet)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "New")
            Try
                testLevel(osheet)
            Catch Exception As WindowsApplicationException
                ' Closing the trace before rethrowing keeps the Trace indent balanced after the
                ' indent DebutTrace made on entry. Throw without an operand keeps the original
                ' stack trace.
                TraceHelp.FinTrace(Me.GetType.ToString(), "New")
                Throw
            Catch ex As Exception
                ' Any other failure is wrapped so callers see one exception type that carries an
                ' error number.
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'initialisation de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_New_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "New")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "New")
        End Sub

#End Region

#Region "Functions Privates"
        ''' <summary>
        ''' Visits rows 3 to 22 in order and passes each row's outline level, as text, to the
        ''' routine for that row's position. The Case arms name rows 3, 4, 5/11/17, 9/15/21 and 22,
        ''' and the 11 remaining rows go to TestCase4, which gives the 20 rows the query functions
        ''' compare against.
        ''' </summary>
        Private Sub testLevel(ByVal osheet As Microsoft.Office.Interop.Excel.Worksheet)
            Dim index As Int32 = 0
            TraceHelp.DebutTrace(Me.GetType.ToString(), "testLevel")
            Try
                'The index indicate row who contains information on category
                For index = 3 To 22
                    ' Rows 5, 11, 17 and rows 9, 15, 21 repeat every six rows. Changing the loop
                    ' range or these cases changes how many rows feed each counter, and then the
                    ' threshold of 20 would no longer mean a full match.
                    Select Case index
                        Case 3
                            ' The level is compared as text, so a level above 3 matches no branch
                            ' in any routine and adds to no counter.
                            TestCase1(osheet.Rows(index).OutlineLevel.ToString)
                        Case 4
                            TestCase2(osheet.Rows(index).OutlineLevel.ToString)
                        Case 5, 11, 17
                            TestCase3(osheet.Rows(index).OutlineLevel.ToString)
                        Case 9, 15, 21
                            TestCase5(osheet.Rows(index).OutlineLevel.ToString)
                        Case 22
                            TestCase6(osheet.Rows(index).OutlineLevel.ToString)
                        Case Else
                            TestCase4(osheet.Rows(index).OutlineLevel.ToString)
                    End Select
                Next
            Catch Exception As WindowsApplicationException
                ' A WindowsApplicationException from a TestCase routine already carries that
                ' routine's number and is passed on unchanged, so the caller still sees which
                ' routine failed.
                TraceHelp.FinTrace(Me.GetType.ToString(), "testLevel")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure Testlevel de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_testLevel_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "testLevel")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "testLevel")
        End Sub

        ''' <summary>
        ''' Every pattern expects level 1 on row 3, so level 1 here advances all five counters. Any
        ''' other level rules out every pattern, because no counter can then reach 20.
        ''' </summary>
        Private Sub TestCase1(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "TestCase1")
            Try
                If sLevel = "1" Then
                    'Return Outline Correct
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListB_NoChange = pilListB_NoChange + 1
                    pilListA_Correct = pilListA_Correct + 1
                    pilListB_Correct = pilListB_Correct + 1
                    pilNoList = pilNoList + 1
                End If
            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase1")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase1 de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase1_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase1")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase1")
        End Sub

        ''' <summary>
        ''' Row 4 tells the layouts apart: level 1 fits both B patterns and the ungrouped count,
        ''' level 2 fits only A_Correct, and level 3 fits only A_NoChange.
        ''' </summary>
        Private Sub TestCase2(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "TestCase2")
            Try
                If sLevel = "1" Then
                    'Return Outline Correct
                    pilListB_NoChange = pilListB_NoChange + 1
                    pilListB_Correct = pilListB_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                ' The three If tests are written separately, but at most one can be true, since
                ' sLevel equals at most one of the strings.
                If sLevel = "2" Then
                    pilListA_Correct = pilListA_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                End If

            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase2")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase2 de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase2_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase2")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase2")
        End Sub

        ''' <summary>
        ''' Used for rows 5, 11 and 17: level 1 fits B_Correct and the ungrouped count, level 2 fits
        ''' B_NoChange and A_Correct, and level 3 fits A_NoChange.
        ''' </summary>
        Private Sub TestCase3(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "TestCase3")
            Try
                If sLevel = "1" Then
                    'Return Outline Correct
                    pilListB_Correct = pilListB_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                    pilListA_Correct = pilListA_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                End If

            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase3")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase3 de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase3_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase3")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase3")
        End Sub

        ''' <summary>
        ''' Handles the 11 rows not named in testLevel, so it supplies most of each count. Level 2
        ''' fits both Correct patterns, level 3 fits both NoChange patterns, and level 1 fits only
        ''' the ungrouped count.
        ''' </summary>
        Private Sub TestCase4(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "TestCase4")
            Try
                If sLevel = "1" Then
                    'Return Outline Correct
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListA_Correct = pilListA_Correct + 1
                    pilListB_Correct = pilListB_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListB_NoChange = pilListB_NoChange + 1
                End If

            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase4")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase4 de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase4_Error
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase4")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase4")
        End Sub

        ''' <summary>
        ''' Used for rows 9, 15 and 21: level 1 fits A_Correct and the ungrouped count, level 2 fits
        ''' A_NoChange and B_Correct, and level 3 fits B_NoChange.
        ''' </summary>
        Private Sub TestCase5(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "TestCase5")
            Try
                If sLevel = "1" Then
                    'Return Outline Correct
                    pilListA_Correct = pilListA_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListB_Correct = pilListB_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                End If

            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase5")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase5 de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase5_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase5")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase5")
        End Sub

        ''' <summary>
        ''' Row 22 ends the range: level 1 fits A_NoChange, A_Correct and the ungrouped count, level
        ''' 2 fits B_Correct, and level 3 fits B_NoChange.
        ''' </summary>
        Private Sub TestCase6(ByVal sLevel As String)
            TraceHelp.DebutTrace(Me.GetType.ToString(), "TestCase6")
            Try
                If sLevel = "1" Then
                    'Return Outline Correct
                    pilListA_NoChange = pilListA_NoChange + 1
                    pilListA_Correct = pilListA_Correct + 1
                    pilNoList = pilNoList + 1
                End If
                If sLevel = "2" Then
                    pilListB_Correct = pilListB_Correct + 1
                End If
                If sLevel = "3" Then
                    pilListB_NoChange = pilListB_NoChange + 1
                End If

            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase6")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure TestCase6 de la classe Tools/OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_TestCase6_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase6")
                Throw bae
            End Try
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestCase6")
        End Sub

        ''' <summary>
        ''' True when the sheet fully matches either NoChange pattern, each of which puts all but
        ''' two rows one level deeper than its Correct counterpart. Example: rows 3 and 22 at level
        ''' 1, rows 9, 15 and 21 at level 2 and every other row at level 3 bring A_NoChange to 20,
        ''' so the result is True.
        ''' </summary>
        Public Function hasSubtotals() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString(), "hasSubtotals")
            Try
                'Search Outline subtotal
                If pilListA_NoChange = 20 Or pilListB_NoChange = 20 Then
                    ' The three-argument FinTrace logs the result and also closes this routine's
                    ' trace level before the Return.
                    TraceHelp.FinTrace(Me.GetType.ToString(), "hasSubtotals", "True")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString(), "hasSubtotals", "False")
                    Return False
                End If
            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "hasSubtotals")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la " & _
                                                                                         "fonction hasSubtotals de la classe de la " & _
                                                                                         "classe Tools\OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_hasSubtotals_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "hasSubtotals")
                Throw bae
            End Try

        End Function

        ''' <summary>
        ''' True only when all 20 rows reported level 1. Example: with no grouping at all, pilNoList
        ''' is 20, while A_Correct counts only rows 3, 9, 15, 21 and 22 and B_Correct only rows 3,
        ''' 4, 5, 11 and 17. Both are 5, so isInvalideOutline and isModifiedOutline also return True
        ''' for such a sheet.
        ''' </summary>
        Public Function isOutlineDeleted() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString(), "isOutlineDeleted")
            Try
                If pilNoList = 20 Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isOutlineDeleted", "True")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isOutlineDeleted", "False")
                    Return False
                End If
            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "isOutlineDeleted")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la " & _
                                                                                         "fonction isOutlineDeleted de la classe " & _
                                                                                         "Tools\OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_isOutlineDeleted_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "isOutlineDeleted")
                Throw bae
            End Try

        End Function

        ''' <summary>
        ''' True when the sheet fully matches neither Correct pattern. A full NoChange match also
        ''' counts as invalid here: the A_NoChange layout, for instance, leaves A_Correct at 2 (rows
        ''' 3 and 22) and B_Correct at 4 (rows 3, 9, 15, 21).
        ''' </summary>
        Public Function isInvalideOutline() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString(), "isInvalideOutline")
            Try
                If (pilListA_Correct <> 20) And (pilListB_Correct <> 20) Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isInvalideOutline", "True")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isInvalideOutline", "False")
                    Return False
                End If
            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "isInvalideOutline")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la " & _
                                                                                         "fonction isInvalideOutline de la classe " & _
                                                                                         "Tools\OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_isInvalideOutline_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "isInvalideOutline")
                Throw bae
            End Try


        End Function

        ''' <summary>
        ''' Looks only at A_Correct, so a sheet fully in the B layout also returns True. Such a
        ''' sheet must differ from A at row 4, where B expects level 1 and A expects level 2.
        ''' </summary>
        Public Function isModifiedOutline() As Boolean
            TraceHelp.DebutTrace(Me.GetType.ToString(), "isModifiedOutline")
            Try
                If pilListA_Correct <> 20 Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isModifiedOutline", "True")
                    Return True
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString(), "isModifiedOutline", "False")
                    Return False
                End If
            Catch Exception As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "isModifiedOutline")
                Throw
            Catch ex As Exception
                Dim bae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la " & _
                                                                                         "fonction isModifiedOutline de la classe " & _
                                                                                         "Tools\OutlineLevel", ex)
                bae.ErrorNumber = enuExceptionNumber.OutlineLevel_isModifiedOutline_Error
                Trace.TraceError("Error : " & bae.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "isModifiedOutline")
                Throw bae
            End Try

        End Function


#End Region

    End Class

End Namespace
