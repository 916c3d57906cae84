' Runs pre-checks on a Word instance and on one of its documents, each returning a ReadyState that
' is either Ok or carries a ready-filled warning message box together with whether the caller
' should wait for a manual action or start again. CommonTasks looks at the state reported by
' ApplicationManager. GetDocument finds the working document by its full name and hands it back
' through its ByRef argument. The remaining checks take that document, or file paths, and each
' compare one feature against an expected value. Every check keeps no state between calls and
' follows one pattern: indented trace, the test, an early Return on failure, and exception
' wrapping tagged with its own enuExceptionNumber member.
Imports App = Microsoft.Office.Interop.Word
Imports Jalralor.Editions
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Namespace My.Component
''' <summary>
''' Holds only Shared functions, and the private constructor stops instances, so the checks are
''' called straight on the class in whatever order the caller needs; the document checks dereference
''' their oDocument argument, so they need a live document such as the one GetDocument returns.
''' </summary>
Friend NotInheritable Class PreTest
    ''' <summary>
    ''' Error numbers put on the WindowsApplicationException that wraps an unexpected failure, one
    ''' member per check, so a logged number points back to the check that failed; the values are
    ''' not contiguous, so the members are matched by name, not by range.
    ''' </summary>
    Friend Enum enuExceptionNumber
        PreTest_CommonTasks_Error = 2021527
        PreTest_GetDocument_Error = 2021528
        PreTest_IsDocumentActive_Error = 2021529
        PreTest_IsCheckBoxOK_Error = 2021530
        PreTest_IsBookmarkOK_Error = 2021531
        PreTest_IsNumberparagraphOK_Error = 2021532
        PreTest_isOpulentTheme_Error = 2021533
        PreTest_isOfficeTheme_Error = 2021534
        PreTest_isTableOk_Error = 2021549
        PreTest_hasTemplate_Error = 2021704
        PreTest_isShapesOk_Error = 2021758
        PreTest_hasDocument_Error = 2021751
        PreTest_CountSectionOK_Error = 2021818
        PreTest_CountPagesOK_Error = 2021882
        PreTest_CountTableOfContents_Error = 2022070
    End Enum

    ''' <summary>
    ''' Private and empty so that no PreTest object can be created; every member is reached through
    ''' the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    '-------------------------------------------------------------------------------
    ' BUT : permet de regrouper toutes les méthodes de vérification d'une AU
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 08/03/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function CommonTasks(ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim oMessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
        Dim oApplicationState As ApplicationManager.EnuApplicationSate
        Trace.WriteLine("DEBUT function PreTest.CommonTasks")
        Trace.Indent()
        ' The Finally block runs on every early Return as well as on exceptions, so the
        ' Trace.Indent here is always balanced by its Unindent and the trace depth stays correct
        ' for the next check.
        Try
            'On test si Word est actif
            oApplicationState = My.Component.ApplicationManager.IsApplicationAlive()

            Select Case oApplicationState
                Case ApplicationManager.EnuApplicationSate.Ok
                    ' Leaves the Select so that control reaches the shared Ok return below; the
                    ' other two branches return from inside the Select.
                    Exit Select
                ' A busy Word gets its own message and the wait-for-manual-action state, unlike
                ' the fallback branch which asks for a restart.
                Case ApplicationManager.EnuApplicationSate.IsBusy
                    oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With oMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_AL")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour: ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
                Case Else
                    oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    With oMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_AM")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End Select


            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_CommonTasks_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function PreTest.CommonTasks")
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' BUT : permet de récupérer la référence au document de travail de l'AU
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 08/03/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function GetDocument(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByRef oDocument As App.Document, ByVal sDocumentName As String) As ReadyState
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWordApplication As App.Application

        Trace.WriteLine("DEBUT function GetDocument")
        Trace.Indent()
        Try
            ' Reads the Word Application object through ApplicationManager, the same source that
            ' IsDocumentActive and CommonTasks use.
            oWordApplication = My.Component.ApplicationManager.Application

            ' The ByRef argument itself is the loop variable, so whatever document the loop stops
            ' on is what the caller receives.
            For Each oDocument In oWordApplication.Documents
                If oDocument.FullName.ToLower = sDocumentName.ToLower Then
                    Exit For
                End If
                ' Clearing the reference on each pass that does not match means a scan that
                ' finishes without Exit For leaves oDocument as Nothing, which is what the test
                ' below relies on to detect a missing document.
                oDocument = Nothing
            Next

            ' Only the Nothing case raises the warning; on success the found document stays in
            ' oDocument for the caller and the local Application reference is dropped.
            If oDocument Is Nothing Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_C")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            Else
                oWordApplication = Nothing
            End If
            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au document de travail de l'AU en cours", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_GetDocument_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function GetDocument")
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' BUT : permet de connaitre si le document est actif
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 08/03/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function IsDocumentActive(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document) As ReadyState
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function IsDocumentActive")
        Trace.Indent()
        Try
            ' ActiveDocument is read on every call, so a switch of window by the user between two
            ' checks is seen; when Word has no document open, reading ActiveDocument raises an
            ' error, which the generic catch below wraps with the IsDocumentActive number.
            If Not oDocument.Equals(My.Component.ApplicationManager.Application.ActiveDocument) Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
            End If
            Trace.TraceInformation("Retour : OK")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du document de travail", ex)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_IsDocumentActive_Error)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsDocumentActive")
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' BUT : permet de vérifier les cases à cocher
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 01/04/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function IsCheckBoxOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document, ByVal iCheckBoxCount As Integer) As ReadyState
        Dim oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function IsCheckBoxOK")
        Trace.Indent()
        Try
            ' Protection is tested first, so an unprotected document is reported before its fields
            ' are counted; any other protection type, or none at all, fails here.
            If oDocument.ProtectionType <> App.WdProtectionType.wdAllowOnlyFormFields Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            ' FormFields counts every legacy form field, not only check boxes: with iCheckBoxCount
            ' = 5, a document with five check boxes and one text field gives 6 and fails, and one
            ' with four check boxes fails with 4.
            If oDocument.FormFields.Count <> iCheckBoxCount Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.WriteLine("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de cases à cocher du QCM", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_IsCheckBoxOK_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsCheckBoxOK")
            oDocument = Nothing
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' BUT : permet de tester l'existence de signet dans le document
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 01/04/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function IsBookmarkOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document, ByVal tBookmarks As String()) As ReadyState
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oBookmarks As New System.Collections.Generic.List(Of String)

        Trace.WriteLine("DEBUT function IsBookmarkOK")
        Trace.Indent()
        Try
            ' The names are copied into a List before the loop; a Nothing array makes AddRange
            ' throw, which reaches the generic catch and comes out as the IsBookmarkOK error
            ' rather than a dialog.
            oBookmarks.AddRange(tBookmarks)

            ' Names are tried in the order of the array, and Bookmarks.Exists takes each name as
            ' given, so one missing name anywhere in the list is enough to fail.
            For Each sBookmark As String In oBookmarks
                If Not oDocument.Bookmarks.Exists(sBookmark) Then
                    With oMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)

                End If
            Next

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de signet dans la page", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_IsBookmarkOK_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsBookmarkOK")
            oBookmarks = Nothing
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' BUT : permet de vérifier le nombre de paragraphe
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 15/07/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function IsNumberparagraphOK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document, ByVal pioUserParameters As Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters) As ReadyState

        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function IsNumberparagraphOK")
        Trace.Indent()
        Try
            ' Word always counts the final paragraph mark, so an empty document has one paragraph,
            ' and a text with three paragraphs followed by an empty line counts as four;
            ' NumberParagraph has to be set on that basis.
            If oDocument.Paragraphs.Count <> pioUserParameters.NumberParagraph Then
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_B")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de paragraphe dans le document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_IsNumberparagraphOK_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function IsNumberparagraphOK")
        End Try
    End Function

    '-------------------------------------------------------------------------------
    ' BUT : permet de vérifier que le thème opulent du classeur est le bon
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 03/08/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function isOpulentTheme(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As ReadyState

        Dim oOfficeTheme As New Components.Office.V2007.Word.AssignedUnits.Tools.OfficeTheme
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function isOpulentTheme")
        Trace.Indent()
        Try
            'mettre en correspondance le thème avec le nom courant de l'option
            If Not oOfficeTheme.isOpulentTheme(oTheme) Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_F")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test du thème Median du classeur actif", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_isOpulentTheme_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function isOpulentTheme")
        End Try
    End Function


    '-------------------------------------------------------------------------------
    ' BUT : permet de vérifier que le thème office est actif pour les objets intégrés
    ' OPTIMISATIONS : -
    ' BUGS CONNUS   : -
    ' MODIFS        : le 03/08/2010 => génération du fichier
    '-------------------------------------------------------------------------------
    Friend Shared Function isOfficeTheme(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As ReadyState


        Dim oOfficeTheme As New Components.Office.V2007.Word.AssignedUnits.Tools.OfficeTheme
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function isOfficeTheme")
        Trace.Indent()
        Try
            ' The helper decides alone what counts as a match; this method only maps its Boolean
            ' to a ReadyState.
            If Not oOfficeTheme.isOfficeTheme(oTheme) Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_F")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'application du thème Office sur le document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_isOfficeTheme_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function isOfficeTheme")
        End Try
    End Function
    '----------------------------------------------------------------------------------
    'BUT : permet de vérifier que la structure du tableau est correct
    'OPTIMISATION : -
    'BUGS CONNU   : -
    'MODIFS       : le 10/08/2010 => génération du fichier
    '----------------------------------------------------------------------------------
    Friend Shared Function isTableOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document, ByVal iCountTable As Integer, ByVal iIndexTable As Integer, ByVal iCountColumn As Integer, ByVal iCountRow As Integer, ByVal iCountCell As Integer) As ReadyState
        Dim oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim iLoopColumnCount As Integer
        Dim oColumn As Microsoft.Office.Interop.Word.Column = Nothing

        Trace.WriteLine("DEBUT function isTableOk")
        Trace.Indent()
        Try

            ' The total count is checked before indexing, so a document with fewer tables than
            ' expected is reported as a dialog and not as an index error.
            If oDocument.Tables.Count <> iCountTable Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour Nombre de tableau: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            ' Tables is a one-based Word collection, so iIndexTable = 1 is the first table; an
            ' index beyond the count makes Word raise an error that the outer catch wraps as the
            ' isTableOk error, not as a dialog. With expected values 3 columns, 4 rows and 12
            ' cells, a plain 3x4 table passes, while the same table with two cells merged reports
            ' 11 cells and fails; Or evaluates all three counts every time.
            If oDocument.Tables(iIndexTable).Columns.Count <> iCountColumn Or oDocument.Tables(iIndexTable).Rows.Count <> iCountRow Or oDocument.Tables(iIndexTable).Range.Cells.Count <> iCountCell Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour Structure du tableau: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            ' The inner Try turns a failure to reach any column into a structure warning instead
            ' of the wrapped error; Word raises an error when a column is accessed on a table
            ' whose cells have mixed widths, even when the totals above match.
            Try
                ' Only the column access matters; the value stored in oColumn is never read, and
                ' the loop runs from 1 to iCountColumn, so iCountColumn = 0 skips it.
                For iLoopColumnCount = 1 To iCountColumn
                    oColumn = oDocument.Tables(iIndexTable).Columns(iLoopColumnCount)
                Next iLoopColumnCount
            Catch ex As Exception
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour Structure des colonnes: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End Try

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test sur le tableau du document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_isTableOk_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function isTableOk")
            oColumn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tells whether the document still holds the drawings of a shapes exercise (floating or inline).
    ''' </summary>
    Friend Shared Function isShapesOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document) As ReadyState
        Dim oMessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing
        Trace.WriteLine("DEBUT function isShapesOk")
        Trace.Indent()
        Try
            ' Floating and inline drawings are added, so the check fails only when both counts are
            ' zero; one inline picture with no floating shape is enough to pass.
            If oDocument.Shapes.Count + oDocument.InlineShapes.Count = 0 Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If
            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification des formes du document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_isShapesOk_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function isShapesOk")
        End Try
    End Function

    '-----------------------------------------------------------------------------------
    'BUT : permet de vérifier l'existence du modèle
    'OPTIMISATION : -
    'BUGS CONNU   : -
    'MODIFS       : le 27/08/2010 => génération du fichier
    '-----------------------------------------------------------------------------------
    Friend Shared Function hasTemplate(ByVal sTemplatePath As String, ByVal sTemplateFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim oMessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

        Trace.WriteLine("DEBUT function hasTemplate")
        Trace.Indent()
        Try

            ' Path.Combine returns the second part alone when it is already rooted, and
            ' GetFullPath resolves a relative result against the process's current directory, so
            ' "Models" with "unit.dotx" is looked for under that directory. File.Exists answers
            ' False rather than throwing for a folder or an unreachable file, while a Nothing
            ' argument or an invalid path makes Combine or GetFullPath throw, which the generic
            ' catch wraps as the hasTemplate error.
            If Not IO.File.Exists(IO.Path.GetFullPath(IO.Path.Combine(sTemplatePath, sTemplateFile))) Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode hasTemplate de pré-test d'une AU", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_hasTemplate_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function hasTemplate")
        End Try
    End Function

    '------------------------------------------------------------------------------------------
    'BUT : permet de vérifier l'existence d'un document
    'OPTIMISATION : -
    'BUGS CONNU   : -
    'MODIFS       : le 23/11/2010 => génération du fichier
    '-----------------------------------------------------------------------------------------
    Friend Shared Function hasDocument(ByVal sDocumentPath As String, ByVal sDocumentFile As String, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As ReadyState
        Dim oMessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

        Trace.WriteLine("DEBUT function hasDocument")
        Trace.Indent()
        Try
            ' The rules of Combine, GetFullPath and File.Exists described for hasTemplate apply
            ' here unchanged, so a missing file gives a dialog and a malformed path gives an
            ' exception.
            If Not IO.File.Exists(IO.Path.GetFullPath(IO.Path.Combine(sDocumentPath, sDocumentFile))) Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode hasDocument de pré-test d'une AU", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_hasDocument_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function hasDocument")
        End Try
    End Function

    '----------------------------------------------------------------------------------
    'BUT : permet de vérifier si le document contient le nombre de sections attendu
    'OPTIMISATION : -
    'BUGS CONNU   : -
    'MODIFS       : le 13/10/2010
    '----------------------------------------------------------------------------------
    Friend Shared Function CountSectionOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document, ByVal iCountSection As Integer) As ReadyState
        Dim oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function CountSectionOk")
        Trace.Indent()
        Try
            ' A document with no section breaks has one section, and each section break adds one,
            ' so two breaks give 3; the expected value has to be set on that basis.
            If oDocument.Sections.Count <> iCountSection Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour Nombre de section: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test sur le nombre de sections du document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_CountSectionOK_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function CountSectionOk")
        End Try
    End Function

    '----------------------------------------------------------------------------------
    'BUT : permet de savoir si une table des matières est présente dans le document
    'OPTIMISATION : -
    'BUGS CONNU   : -
    'MODIFS       : le 13/01/2010
    '----------------------------------------------------------------------------------
    Friend Shared Function CountTableOfContents(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document) As ReadyState
        Dim oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function CountTableOfContents")
        Trace.Indent()
        Try
            ' The expected count is fixed at 1 in the code, unlike the other count checks, which
            ' take it as an argument.
            If oDocument.TablesOfContents.Count <> 1 Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test sur le nombre de table de matière du document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_CountTableOfContents_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function CountTableOfContents")
        End Try
    End Function

    '----------------------------------------------------------------------------------
    'BUT : permet de vérifier si le document contient le nombre de pages attendu
    'OPTIMISATION : -
    'BUGS CONNU   : -
    'MODIFS       : le 25/01/2011
    '----------------------------------------------------------------------------------
    Friend Shared Function CountPagesOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document, ByVal iCountPage As Integer) As ReadyState
        Dim oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function CountPagesOk")
        Trace.Indent()
        Try
            ' Range.Information returns an Object, hence CInt; the page count comes from Word's
            ' current layout, so it changes with text, margins and pagination, and the same file
            ' can give a different count on another setup.
            If CInt(oDocument.Range.Information(Microsoft.Office.Interop.Word.WdInformation.wdNumberOfPagesInDocument)) <> iCountPage Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour Nombre de page: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test sur le nombre de pages du document", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_CountPagesOK_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function CountPagesOk")
        End Try
    End Function

    ''' <summary>
    ''' Passes when the document is set up as a main mail merge document of any type and returns
    ''' ShowDialogAndStartAgain when Word reports it as not a merge document.
    ''' </summary>
    Friend Shared Function isMergedDocument(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As App.Document) As ReadyState
        Dim oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Trace.WriteLine("DEBUT function isMergedDocument")
        Trace.Indent()
        Try
            ' Any main document type but wdNotAMergeDocument passes, whatever kind of
            ' merge it is set up for.
            If oDocument.MailMerge.MainDocumentType = App.WdMailMergeMainDocType.wdNotAMergeDocument Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour Nombre de section: ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim oNewWindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test pour savoir si le document est toujours un document préparé pour le publipostage", ex)
            oNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.PreTest_CountSectionOK_Error)
            Trace.TraceError("Error : " & oNewWindowsApplicationException.ToString)
            Throw oNewWindowsApplicationException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function isMergedDocument")
        End Try
    End Function

End Class
End Namespace
