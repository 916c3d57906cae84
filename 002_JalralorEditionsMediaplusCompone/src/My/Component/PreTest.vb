' Checks that the Excel instance, a workbook and its sheets are in an expected state, with one
' shared function per check. Each check reads its expected counts, names, formulas and message
' texts from the given ResourceManager. Each returns a ReadyState: Ok when the condition holds,
' otherwise ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction, with a MessageBoxContent
' that is built here but not displayed. The class holds no fields; GetWorkBook hands back the
' workbook it finds through a ByRef argument so it can be passed to later checks.
' WindowsApplicationException passes through unchanged, and any other exception is wrapped with
' the function's number from enuExceptionNumber.
Imports System.Windows.Forms
Imports OExcel = Microsoft.Office.Interop.Excel
Imports ediv1 = Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Namespace My.Component
''' <summary>
''' NotInheritable and made only of Shared functions, so it is used without an instance. Each check
''' stands alone: none reads a result of another, and the caller chooses which checks to run and in
''' which order.
''' </summary>
Friend NotInheritable Class PreTest
    ''' <summary>
    ''' Liste des erreurs que la classe peut lever
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The first member is set to 2005788, and each following member without an explicit value
        ''' takes the previous one plus one. So PreTest_GetWorkBook_Error is 2005789, and
        ''' PreTest_IsShared_Error, twenty-one places after the first, is 2005809.
        ''' </summary>
        PreTest_CommonTasks_Error = 2005788
        PreTest_GetWorkBook_Error
        PreTest_IsWorkBookActive_Error
        PreTest_IsWorkBookHide_Error
        PreTest_IsSheetNumberOK_Error
        PreTest_IsSheetsNameOK_Error
        PreTest_IsCommentOK_Error
        PreTest_IsInEditMode_Error
        PreTest_isMedianTheme_Error
        PreTest_IsCaptionWindowCorrect_Error
        PreTest_IsNormalView_Error
        PreTest_IsCheckBoxOK_Error
        PreTest_IsOptionButtonOK_Error
        PreTest_IsChartOK_Error
        PreTest_SeriesNb4OK_Error
        PreTest_SeriesNb5OK_Error
        PreTest_IsTextBoxOK_Error
        PreTest_IsPictureOK_Error
        PreTest_IsListObjectsNumberOk_Error
        PreTest_IsSheetActive_Error
        PreTest_IsPivotTableNumberOK_Error
        PreTest_IsShared_Error
        ''' <summary>
        ''' Set explicitly instead of continuing the sequence, so it is 2005838 rather than 2005810.
        ''' A member inserted above it takes the next implicit number and does not shift this value.
        ''' </summary>
        preTest_isValidCell_Error = 2005838
    End Enum

    ''' <summary>
    ''' Maps the state reported by ApplicationManager.IsApplicationAlive to a ReadyState. IsBusy
    ''' asks for a manual action with message AL, Ok passes, and any other member of
    ''' EnuApplicationSate falls into Case Else and asks to start again with message AM.
    ''' </summary>
    Friend Overloads Shared Function CommonTasks(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace("PreTest", "CommonTasks")

        Dim eApplicationState As ApplicationManager.EnuApplicationSate
        Dim MessageContent As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent = Nothing

        Try
            eApplicationState = ApplicationManager.IsApplicationAlive
            Select Case eApplicationState
                ' Busy is answered with WaitForManualAction rather than a restart, using the same
                ' message AL that IsInEditMode returns for a disabled control.
                Case ApplicationManager.EnuApplicationSate.IsBusy
                    'Etat intermédiaire
                    MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_AL"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessageContent)
                ' Nothing is built here; control falls out of the Select to the Ok return below,
                ' which only this branch reaches because the other two return inside their Case.
                Case ApplicationManager.EnuApplicationSate.Ok
                    'OK
                Case Else
                    'Etat ERROR
                    MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_AM"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                    TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                    ' Any state other than IsBusy and Ok lands here, so a new state value added to
                    ' the enumeration is treated as an error until it gets its own Case.
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End Select
            TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' WindowsApplicationException is rethrown with a bare Throw, which keeps its stack
            ' trace and its own ErrorNumber. The only work done first is closing the trace entry
            ' opened at the start.
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune de pré-test d'une AU",
                                                    ex)
            ' The wrapper carries this function's enumeration value, so the failing check can be
            ' told from the number alone. The caught exception is passed to the wrapper's
            ' constructor together with the message.
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error

            ' The wrapper's text is written as a trace error, then the trace entry opened at the
            ' start is closed, and only then is the wrapper thrown.
            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "CommonTasks")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Searches the workbooks open in the Excel instance for the one whose FullName (the full path)
    ''' equals sWorkBookName ignoring letter case. The match goes back to the caller through the
    ''' ByRef oWorkBook. A path differing only in case still matches, while the same file name in
    ''' another folder does not. If workbooks are open but none matches, the variable ends as
    ''' Nothing and StartAgain is returned with message C.
    ''' </summary>
    Friend Overloads Shared Function GetWorkBook(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByRef oWorkBook As OExcel.Workbook, ByVal sWorkBookName As String) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "GetWorkBook")
        Try
            ' ApplicationManager.Application is the single Excel Application every check in this
            ' class reads from.
            With ApplicationManager.Application
                ' Récupération de l'objet Workbook de l'AU en cours
                For Each oWorkBook In .Workbooks
                    ' Both sides are lowered before comparing, so the test ignores case but still
                    ' requires the whole path to be equal.
                    If oWorkBook.FullName.ToLower = sWorkBookName.ToLower Then
                        Exit For
                    End If
                    ' Clearing the variable after each non-match means that, once every open
                    ' workbook has been visited without a match, it holds Nothing rather than the
                    ' last workbook seen. The Nothing test below relies on this.
                    oWorkBook = Nothing
                Next
            End With
            ' S'il n'y a pas de classeur de travail
            If oWorkBook Is Nothing Then
                ' The expected workbook is not open in this Excel instance, so the caller is told
                ' to start again with message C.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_C"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "GetWorkBook", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "GetWorkBook", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "GetWorkBook")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au classeur de travail de l'AU en cours",
                                        ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_GetWorkBook_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "GetWorkBook")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Compares the given workbook with Excel's ActiveWorkbook using Equals. Another workbook being
    ''' active, or none at all, gives WaitForManualAction with message A, unlike most checks here,
    ''' which return StartAgain. A Nothing oWorkBook cannot call Equals, so it raises and is wrapped
    ''' with PreTest_IsWorkBookActive_Error.
    ''' </summary>
    Friend Overloads Shared Function IsWorkBookActive(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkBook As OExcel.Workbook) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsWorkBookActive")
        Try
            ' Si le classeur de travail de l'AU en court n'est pas actif
            If Not oWorkBook.Equals(ApplicationManager.Application.ActiveWorkbook) Then
                ' Built only when the active workbook differs from the one passed in; the caller
                ' receives this content together with the state.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_A"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsWorkBookActive", "ShowDialogAndWaitForManualAction")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsWorkBookActive", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsWorkBookActive")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsWorkBookActive_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsWorkBookActive")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Returns StartAgain with message D as soon as it finds a window whose Visible is False. With
    ''' sNameWorkbook left empty (the default), every window of every open workbook is inspected.
    ''' Otherwise only workbooks whose Name, the file name without path, equals sNameWorkbook are
    ''' inspected, so a name matching no open workbook gives Ok.
    ''' </summary>
    Friend Overloads Shared Function IsWorkBookHide(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, Optional ByVal sNameWorkbook As String = "") As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWindow As OExcel.Window = Nothing
        Dim IsWindowHide As Boolean = False
        TraceHelp.DebutTrace("PreTest", "IsWorkBookHide")
        Try
            ' Parcour de tous les classeur du document
            For Each oCurrentWorkBook As OExcel.Workbook In ApplicationManager.Application.Workbooks

                ' The empty default selects the all-workbooks mode; any non-empty value switches
                ' to the name filter in the ElseIf, and workbooks with another name are skipped.
                If sNameWorkbook = "" Then
                    ' Si le nom du classeur n'a pas été passé en paramètre, on parcours toutes les fenêtres
                    For Each oWindow In oCurrentWorkBook.Windows
                        ' Exit For leaves only the window loop; the flag is acted on just below,
                        ' still inside the workbook loop.
                        If oWindow.Visible = False Then
                            IsWindowHide = True
                            Exit For
                        End If
                    Next

                ElseIf oCurrentWorkBook.Name = sNameWorkbook Then
                    '  on parcours les fenêtres du classeur indiqué
                    For Each oWindow In oCurrentWorkBook.Windows
                        ' Same window scan as above, limited to the named workbook.
                        If oWindow.Visible = False Then
                            IsWindowHide = True
                            Exit For
                        End If
                    Next
                End If

                ' Tested after each workbook, so the method returns at the first hidden window
                ' found. The flag needs no reset because a True value always leads straight to
                ' this return.
                If IsWindowHide = True Then
                    MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_D"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                    TraceHelp.FinTrace("PreTest", "IsWorkBookHide", "ShowDialogAndStartAgain")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
                End If

            Next

            TraceHelp.FinTrace("PreTest", "IsWorkBookHide", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsWorkBookHide")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'état visible des fenêtres du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsWorkBookHide_Error

            ' No Trace.TraceError call comes before this rethrow, so only the trace entry is
            ' closed.
            TraceHelp.FinTrace("PreTest", "IsWorkBookHide")
            Throw exAppGenerique
        Finally
            oWindow = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requires Sheets.Count, which counts every sheet of the workbook, to equal the number stored
    ''' as text under Total_Sheets. CInt converts that text, and text it cannot convert raises an
    ''' exception wrapped with PreTest_IsSheetNumberOK_Error. Example: Total_Sheets of "3" and a
    ''' workbook with four sheets gives StartAgain with message B.
    ''' </summary>
    Friend Overloads Shared Function IsSheetNumberOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oworkBook As OExcel.Workbook) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsSheetNumberOK")
        Try
            ' Si nombre de feuilles du Workbook différente de celui fixé dans les ressources
            If oworkBook.Sheets.Count <> CInt(resources.GetStringValue("Total_Sheets")) Then
                ' Any difference, more sheets or fewer, takes the same path and the same message
                ' B.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_B"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsSheetNumberOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsSheetNumberOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de feuilles du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsSheetNumberOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsSheetNumberOK")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Compares each sheet's name, ignoring case, with the resource Name_Sheet_ followed by the
    ''' loop's running position, and stops at the first mismatch. The sheet whose Index equals
    ''' iSheetNumberExclude is not compared; the default 0 excludes none because sheet indexes start
    ''' at 1. Example: with three sheets and iSheetNumberExclude 2, sheet 1 is compared with
    ''' Name_Sheet_1, sheet 2 is skipped, and sheet 3 is compared with Name_Sheet_3.
    ''' </summary>
    Friend Overloads Shared Function IsSheetsNameOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, Optional ByVal iSheetNumberExclude As Integer = 0) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oSheet As OExcel.Worksheet = Nothing
        ' Running position used to build the resource key; it starts at 1 to line up with Excel's
        ' 1-based sheet numbering.
        Dim iIndex As Integer = 1
        Dim IsOK As Boolean = True
        TraceHelp.DebutTrace("PreTest", "IsSheetsNameOK")
        Try
            ' Boucle parcourant toutes les feuilles du classeur de travail
            For Each oSheet In oWorkbook.Sheets
                ' On ne teste pas les noms de feuilles à exclure
                If oSheet.Index <> iSheetNumberExclude Then
                    ' Test le nom de la feuille
                    If oSheet.Name.ToLower <> resources.GetStringValue("Name_Sheet_" & iIndex).ToLower Then
                        ' Exit For stops at the first wrong name, so later sheets are not
                        ' compared.
                        IsOK = False
                        Exit For
                    End If
                End If
                ' Incremented for the excluded sheet as well, so the key number keeps following
                ' the sheet's position rather than the count of sheets compared.
                iIndex = iIndex + 1
            Next

            ' Si un nom de feuille n'était pas conforme
            If IsOK = False Then
                ' Message P when the workbook has exactly one sheet, message O otherwise, so the
                ' wording can differ between a single sheet and several.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = If(oWorkbook.Sheets.Count = 1, resources.GetStringValue("General_Message_P"), resources.GetStringValue("General_Message_O")),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsSheetsNameOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nom de feuilles du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsSheetsNameOK_Error

            TraceHelp.FinTrace("PreTest", "IsSheetsNameOK")
            Throw exAppGenerique
        Finally
            oSheet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the note text of cell RefCell on sheet NumSheet and requires it to equal the
    ''' Comment_General resource, compared with the = operator. Any other text gives StartAgain with
    ''' message D. NumSheet is passed to Sheets as an Integer, so it selects by position starting at
    ''' 1. An out-of-range number or an invalid RefCell address raises an exception wrapped with
    ''' PreTest_IsCommentOK_Error.
    ''' </summary>
    Friend Overloads Shared Function IsCommentOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer, ByVal RefCell As String) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oSheet As OExcel.Worksheet = Nothing
        TraceHelp.DebutTrace("PreTest", "IsCommentOK")
        Try
            ' Récupération de la feuille passée en paramètre
            oSheet = oWorkbook.Sheets(NumSheet)
            ' Si le texte du commentaire de a cellule n'a pas la valeur attendue, on gère le message d'erreur
            If oSheet.Range(RefCell).NoteText <> resources.GetStringValue("Comment_General") Then
                ' The note text differs from the expected resource, so the sheet is reported as
                ' not in its expected form.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsCommentOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsCommentOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsCommentOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la présence du commentaire dans la cellule",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsCommentOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsCommentOK")
            Throw exAppGenerique
        Finally
            oSheet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one control on the Worksheet Menu Bar command bar by its fixed type and id values,
    ''' searching recursively into sub-controls, then reads its Enabled flag. A disabled control
    ''' gives WaitForManualAction with message AL, the message CommonTasks uses for a busy
    ''' application. A control that is not found, or is enabled, gives Ok.
    ''' </summary>
    Friend Overloads Shared Function IsInEditMode(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' Type.Missing fills the optional FindControl arguments that are not used, so the COM call
        ' applies its own defaults for them.
        Dim Miss As Object = System.Type.Missing
        Dim currentControle As Microsoft.Office.Core.CommandBarControl = Nothing
        TraceHelp.DebutTrace("PreTest", "IsInEditMode")
        Try
            ' Récupération du contrôle présent dans la barre de commande
            currentControle = ApplicationManager.Application.CommandBars("Worksheet Menu Bar").FindControl(1, 18, Miss, Miss, True)
            ' The Nothing test comes first, joined with AndAlso, so Enabled is never read from a
            ' missing control; not finding the control counts as a pass.
            If Not currentControle Is Nothing AndAlso Not currentControle.Enabled Then
                ' Affichage de message si l'état du contrôle est désactivé
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_AL"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")
                ' WaitForManualAction rather than StartAgain: the condition is in Excel's own
                ' state, not in the workbook's content.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsInEditMode", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsInEditMode")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test du mode d'édition de l'application Excel",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsInEditMode_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsInEditMode")
            Throw exAppGenerique
        Finally
            currentControle = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates the test of oTheme to a Tools.OfficeTheme instance created for this call, and
    ''' turns a False result into StartAgain with message D. What makes a theme acceptable is
    ''' decided entirely by that method; this function only converts its answer.
    ''' </summary>
    Friend Overloads Shared Function isMedianTheme(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' A fresh helper per call; nothing is kept between calls.
        Dim currentTheme As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.OfficeTheme
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "isMedianTheme")
        Try
            ' Vérifie que le thème actif de l'application est bien celui attendu
            If Not currentTheme.isMedianTheme(oTheme) Then
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_D"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                TraceHelp.FinTrace("PreTest", "isMedianTheme", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "isMedianTheme", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "isMedianTheme")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test du thème Median du classeur actif",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_isMedianTheme_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "isMedianTheme")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Fails when the active window's caption contains the active workbook's name immediately
    ''' followed by the NewWindow_Separator resource. InStr with vbBinaryCompare matches the exact
    ''' text and returns the 1-based position of the first match, or 0. So any occurrence anywhere
    ''' in the caption gives StartAgain with message D, and only a caption without it passes. With
    ''' no active window or workbook, the property access raises and is wrapped.
    ''' </summary>
    Friend Overloads Shared Function IsCaptionWindowCorrect(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsCaptionWindowCorrect")
        Try
            ' Teste si le titre de la fenêtre contient le nom du classeur suivi du séparateur de nouvelle fenêtre
            If InStr(1, ApplicationManager.Application.ActiveWindow.Caption.ToString(), ApplicationManager.Application.ActiveWorkbook.Name & resources.GetStringValue("NewWindow_Separator"), vbBinaryCompare) <> 0 Then
                ' Reached when InStr returned a non-zero position, that is, the name and separator
                ' were found together in the caption.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du titre de la fenêtre du classeur",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsCaptionWindowCorrect_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsCaptionWindowCorrect")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Accepts only xlNormalView for the active window; Page Layout or Page Break Preview gives
    ''' StartAgain with message D. Only ActiveWindow is examined, so other windows of the same
    ''' workbook may be in any view.
    ''' </summary>
    Friend Overloads Shared Function IsNormalView(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsNormalView")
        Try
            ' Test que le mode d'affichage est le mode normal, type par defaut
            If ApplicationManager.Application.ActiveWindow.View <> Microsoft.Office.Interop.Excel.XlWindowView.xlNormalView Then
                ' Any view value other than normal leads here with the same message D.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsNormalView", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsNormalView", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsNormalView")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'affichage actif du classeur",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsNormalView_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsNormalView")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Collects the names of all form-control check boxes on sheet NumSheet, then tests two things.
    ''' First, there must be exactly iCheckBoxCount of them. Second, for each number from 1 to
    ''' iCheckBoxCount, a box must be named the QCMCheckBox resource text followed by that number.
    ''' Either failure gives StartAgain with message D. ActiveX check boxes are not counted, because
    ''' only shapes of type msoFormControl are kept.
    ''' </summary>
    Friend Overloads Shared Function IsCheckBoxOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer, ByVal iCheckBoxCount As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oSheet As OExcel.Worksheet = Nothing
        Dim oShape As OExcel.Shape = Nothing
        Dim iIndex As Integer
        ' Declared with upper bound -1, an empty array, so UBound(tCheckBox) + 1 below equals the
        ' number of boxes found, even when none are.
        Dim tCheckBox(-1) As String
        ' Serves first as the next free slot and running count during collection, then is reset
        ' and reused to count expected names found.
        Dim iTotalCheckBoxFind As Integer = 0
        Dim j As Integer
        TraceHelp.DebutTrace("PreTest", "IsCheckBoxOK")
        Try
            oSheet = oWorkbook.Sheets(NumSheet)
            ' Shapes are read by 1-based index from 1 to Shapes.Count; an empty sheet skips the
            ' loop and leaves the array empty.
            For iIndex = 1 To oSheet.Shapes.Count
                ' The test that follows uses AndAlso, so FormControlType is read only after the
                ' shape is known to be a form control.
                oShape = oSheet.Shapes.Item(iIndex)
                ' Si on trouve une case à cocher on la place dans un tableau
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoFormControl AndAlso oShape.FormControlType = Microsoft.Office.Interop.Excel.XlFormControl.xlCheckBox Then
                    ' ReDim Preserve grows the array by one element per box found and keeps the
                    ' names already stored in it.
                    ReDim Preserve tCheckBox(iTotalCheckBoxFind)
                    tCheckBox(iTotalCheckBoxFind) = oShape.Name
                    iTotalCheckBoxFind = iTotalCheckBoxFind + 1
                End If
            Next

            ' Test que le nombre de checkbox trouvé est conforme au nombre attendu
            If UBound(tCheckBox) + 1 <> iCheckBoxCount Then
                ' Count mismatch: too many or too few boxes give the same message, and the names
                ' are not examined.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsCheckBoxOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            Else
                ' Compare le nom des check box trouvé avec les noms attendus
                iTotalCheckBoxFind = 0
                ' Name test. Example with iCheckBoxCount 3 and boxes named prefix1, prefix1 and
                ' prefix2: the count test above passes with three boxes, but only 1 and 2 are
                ' found here, so the total is 2 and the check fails.
                For iIndex = 1 To iCheckBoxCount
                    ' Exit For below stops at the first matching name, so several boxes with one
                    ' name add at most one to the total.
                    For j = 0 To UBound(tCheckBox)
                        ' The number is appended as text to the QCMCheckBox resource, so box 10
                        ' must be named the prefix followed by "10".
                        If resources.GetStringValue("QCMCheckBox") & iIndex = tCheckBox(j) Then
                            iTotalCheckBoxFind = iTotalCheckBoxFind + 1
                            Exit For
                        End If
                    Next
                Next
                ' Si le nombre de case à cocher trouvé est différente de la valeur attendue
                If iTotalCheckBoxFind <> iCheckBoxCount Then
                    ' Reached when at least one expected name was missing from the boxes found.
                    MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_D"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                    TraceHelp.FinTrace("PreTest", "IsCheckBoxOK", "ShowDialogAndStartAgain")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
                End If
            End If
            TraceHelp.FinTrace("PreTest", "IsCheckBoxOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsCheckBoxOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre et nom des cases à cocher du QCM",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsCheckBoxOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsCheckBoxOK")
            Throw exAppGenerique
        Finally
            oSheet = Nothing
            oShape = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same two-step test as IsCheckBoxOK, applied to form-control option buttons on sheet
    ''' NumSheet. Their count must equal iOptionButtonCount, and the names made of the
    ''' QCMOptionButton resource text plus 1 through iOptionButtonCount must all be present. Both
    ''' failures return StartAgain with message D.
    ''' </summary>
    Friend Overloads Shared Function IsOptionButtonOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer, ByVal iOptionButtonCount As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oSheet As OExcel.Worksheet = Nothing
        Dim oShape As OExcel.Shape = Nothing
        Dim iIndex As Integer
        ' Holds option button names despite its name; it starts empty with upper bound -1, so
        ' UBound + 1 is the number found.
        Dim tCheckBox(-1) As String
        Dim iTotalCheckBoxFind As Integer = 0
        Dim j As Integer
        TraceHelp.DebutTrace("PreTest", "IsOptionButtonOK")
        Try
            oSheet = oWorkbook.Sheets(NumSheet)
            For iIndex = 1 To oSheet.Shapes.Count
                oShape = oSheet.Shapes.Item(iIndex)
                ' Si l'on trouve un bouton d'option, on le place dans un tableau 
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoFormControl AndAlso oShape.FormControlType = Microsoft.Office.Interop.Excel.XlFormControl.xlOptionButton Then
                    ' One slot per option button found; earlier names are preserved.
                    ReDim Preserve tCheckBox(iTotalCheckBoxFind)
                    tCheckBox(iTotalCheckBoxFind) = oShape.Name
                    iTotalCheckBoxFind = iTotalCheckBoxFind + 1
                End If
            Next

            ' Teste si le nombre de boutons d'option est identique au nombre attendu
            If UBound(tCheckBox) + 1 <> iOptionButtonCount Then
                ' A count mismatch returns here without the name test being run.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsOptionButtonOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            Else
                ' Si le nombre est correct, on contrôle leurs noms
                iTotalCheckBoxFind = 0
                ' Example with iOptionButtonCount 2 and buttons named prefix2 and prefix3: two
                ' buttons pass the count test, but prefix1 is missing, so the total here is 1 and
                ' the check fails.
                For iIndex = 1 To iOptionButtonCount
                    For j = 0 To UBound(tCheckBox)
                        ' The expected name is the resource prefix followed by the number as text;
                        ' Exit For stops at the first match.
                        If resources.GetStringValue("QCMOptionButton") & iIndex = tCheckBox(j) Then
                            iTotalCheckBoxFind = iTotalCheckBoxFind + 1
                            Exit For
                        End If
                    Next
                Next
                ' Si le nombre est incorrect, affichage du message
                If iTotalCheckBoxFind <> iOptionButtonCount Then
                    MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_D"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                    TraceHelp.FinTrace("PreTest", "IsOptionButtonOK", "ShowDialogAndStartAgain")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
                End If
            End If

            TraceHelp.FinTrace("PreTest", "IsOptionButtonOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsOptionButtonOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre et nom des boutons d'option du QCM",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsOptionButtonOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsOptionButtonOK")
            Throw exAppGenerique
        Finally
            oSheet = Nothing
            oShape = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Requires exactly one embedded chart (a ChartObject) on sheet NumSheet; none or several give
    ''' StartAgain with message J. Separate chart sheets are not part of a worksheet's ChartObjects
    ''' and are not counted.
    ''' </summary>
    Friend Overloads Shared Function IsChartOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWorksheet As OExcel.Worksheet = Nothing
        TraceHelp.DebutTrace("PreTest", "IsChartOK")
        Try
            ' Selected by 1-based position; an out-of-range NumSheet raises and is wrapped with
            ' PreTest_IsChartOK_Error.
            oWorksheet = oWorkbook.Sheets(NumSheet)
            ' Teste si le nombre de graphique est égale a 1
            If oWorksheet.ChartObjects.Count <> 1 Then
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_J"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsChartOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsChartOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsChartOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la présence du graphique dans la feuille",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsChartOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsChartOK")
            Throw exAppGenerique
        Finally
            oWorksheet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works on the first embedded chart of sheet NumSheet. It must have exactly four series, and
    ''' the Formula text of series 1 to 4 must equal the resources Var_SeriesFormula1 to
    ''' Var_SeriesFormula4 respectively. The comparison is position by position, so the right four
    ''' formulas in a different order still fail. A failure at either step gives StartAgain with
    ''' message D.
    ''' </summary>
    Friend Overloads Shared Function SeriesNb4OK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWorksheet As OExcel.Worksheet = Nothing
        Dim oChartObjects As OExcel.ChartObjects = Nothing
        Dim oChart As OExcel.Chart = Nothing
        Dim Series1 As OExcel.Series = Nothing
        Dim Series2 As OExcel.Series = Nothing
        Dim Series3 As OExcel.Series = Nothing
        Dim Series4 As OExcel.Series = Nothing
        ' Tracing starts with a direct Trace.WriteLine and Indent, while the exits still go
        ' through TraceHelp.FinTrace.
        System.Diagnostics.Trace.WriteLine("DEBUT function SeriesNb4OK")
        System.Diagnostics.Trace.Indent()
        Try
            oWorksheet = oWorkbook.Sheets(NumSheet)
            oChartObjects = oWorksheet.ChartObjects
            ' Item(1) needs at least one chart; on a sheet without one the call raises and is
            ' wrapped with PreTest_SeriesNb4OK_Error. IsChartOK on the same sheet establishes that
            ' exactly one exists, making Item(1) that chart.
            oChart = oChartObjects.Item(1).Chart

            ' Test si le nombre de série est égale a 4
            If oChart.SeriesCollection.Count <> 4 Then
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "SeriesNb4OK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            Else
                ' Teste les Formulas de chaque série du graphique
                Series1 = oChart.SeriesCollection(1)
                ' Reached only with exactly four series, so indexes 1 to 4 are all valid here.
                Series2 = oChart.SeriesCollection(2)
                Series3 = oChart.SeriesCollection(3)
                Series4 = oChart.SeriesCollection(4)
                ' Or, unlike OrElse, evaluates all four comparisons, so every Formula is read even
                ' after a mismatch. Each is an exact string comparison, so any difference in
                ' spacing or in how the sheet is referenced counts as a mismatch.
                If (Series1.Formula.ToString() <> resources.GetStringValue("Var_SeriesFormula1")) _
                Or (Series2.Formula.ToString() <> resources.GetStringValue("Var_SeriesFormula2")) _
                Or (Series3.Formula.ToString() <> resources.GetStringValue("Var_SeriesFormula3")) _
                Or (Series4.Formula.ToString() <> resources.GetStringValue("Var_SeriesFormula4")) Then
                    MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                    {
                        .Message = resources.GetStringValue("General_Message_D"),
                        .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                        .Buttons = MessageBoxButtons.OK,
                        .Icon = MessageBoxIcon.Exclamation
                    }
                    TraceHelp.FinTrace("PreTest", "SeriesNb4OK", "ShowDialogAndStartAgain")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
                End If
            End If

            TraceHelp.FinTrace("PreTest", "SeriesNb4OK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "SeriesNb4OK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification des 4 séries du graphique",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_SeriesNb4OK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "SeriesNb4OK")
            Throw exAppGenerique
        Finally
            oWorksheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            Series1 = Nothing
            Series2 = Nothing
            Series3 = Nothing
            Series4 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies three checks in order to the first embedded chart of sheet NumSheet and returns at
    ''' the first failure, always with StartAgain and message D. The chart must have exactly one
    ''' chart group, exactly five series, and an upper bound of 2 for the category name array of the
    ''' primary category axis.
    ''' </summary>
    Friend Overloads Shared Function SeriesNb5OK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWorkSheet As OExcel.Worksheet = Nothing
        Dim oChartObjects As OExcel.ChartObjects = Nothing
        Dim oChart As OExcel.Chart = Nothing
        Dim ChartGroup As OExcel.ChartGroup = Nothing
        Dim oaxes As OExcel.Axis = Nothing
        Dim tCategory As Object = Nothing
        TraceHelp.DebutTrace("PreTest", "SeriesNb5OK")
        Try
            oWorkSheet = oWorkbook.Sheets(NumSheet)
            oChartObjects = oWorkSheet.ChartObjects
            ' As in SeriesNb4OK, a sheet with no embedded chart makes Item(1) raise, and the error
            ' is wrapped with PreTest_SeriesNb5OK_Error.
            oChart = oChartObjects.Item(1).Chart

            ' Test le nombre de groupe de donnée
            If oChart.ChartGroups.Count <> 1 Then
                ' More than one chart group, as with series on a secondary axis or of mixed types,
                ' fails before the series are counted.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "SeriesNb5OK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            ' Si le nombre de séries est égale à 5
            If oChart.SeriesCollection.Count <> 5 Then
                ' Reached only when the chart has a single chart group; four or six series both
                ' fail here.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "SeriesNb5OK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            ' Pour tester le nombre de catégorie d'une série on doit d'abord récuperer l'axe des catégories
            oaxes = oChart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary)
            ' CategoryNames returns the category labels as an array held in an Object, which
            ' UBound below treats as an array at run time.
            tCategory = oaxes.CategoryNames

            ' Si le nombre de category est différent de 2
            If UBound(tCategory) <> 2 Then
                ' The test is on the upper bound, not a length, so the accepted number of
                ' categories follows from the lower bound of the array Excel returns; any other
                ' upper bound gives StartAgain.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "SeriesNb5OK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "SeriesNb5OK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "SeriesNb5OK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification des 5 séries du graphique",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_SeriesNb5OK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "SeriesNb5OK")
            Throw exAppGenerique
        Finally
            oWorkSheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oaxes = Nothing
            tCategory = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scans the shapes of sheet NumSheet for one that is a text box or a freeform and whose name
    ''' equals the Var_NameTextBox resource, stopping at the first hit. No such shape gives
    ''' StartAgain with message D. That includes a text box under another name and a shape with the
    ''' right name but another type.
    ''' </summary>
    Friend Overloads Shared Function IsTextBoxOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWorksheet As OExcel.Worksheet = Nothing
        Dim oShape As OExcel.Shape = Nothing
        Dim iIndex As Integer
        Dim IsExist As Boolean = False
        TraceHelp.DebutTrace("PreTest", "IsTextBoxOK")
        Try
            oWorksheet = oWorkbook.Sheets(NumSheet)
            ' Shapes are indexed from 1. In the test, the inner Or accepts either shape type, and
            ' AndAlso then requires the name as well.
            For iIndex = 1 To oWorksheet.Shapes.Count
                oShape = oWorksheet.Shapes.Item(iIndex)
                ' Si on trouve une textBox
                If (oShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Or oShape.Type = Microsoft.Office.Core.MsoShapeType.msoFreeform) _
                AndAlso oShape.Name.ToString = resources.GetStringValue("Var_NameTextBox") Then
                    IsExist = True
                    Exit For
                End If
            Next

            ' Si l'on a pas trouvé de textBox dans cette feuille
            If Not IsExist Then
                ' Reached when no shape met both conditions, including when the sheet has no
                ' shapes at all.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsTextBoxOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsTextBoxOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsTextBoxOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de la zone de texte dans la feuille",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsTextBoxOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsTextBoxOK")
            Throw exAppGenerique
        Finally
            oWorksheet = Nothing
            oShape = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same search as IsTextBoxOK, for a picture shape named by the Var_PictureName resource. An
    ''' empty sheet, or a picture under another name, gives StartAgain with message D.
    ''' </summary>
    Friend Overloads Shared Function IsPictureOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal NumSheet As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oWorksheet As OExcel.Worksheet = Nothing
        Dim oShape As OExcel.Shape = Nothing
        Dim iIndex As Integer
        Dim IsExist As Boolean = False
        TraceHelp.DebutTrace("PreTest", "IsPictureOK")
        Try
            oWorksheet = oWorkbook.Sheets(NumSheet)
            ' Stops at the first picture with the expected name; further pictures are ignored.
            For iIndex = 1 To oWorksheet.Shapes.Count
                oShape = oWorksheet.Shapes.Item(iIndex)
                ' Recherche une image dans la feuille
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture AndAlso oShape.Name.ToString = resources.GetStringValue("Var_PictureName") Then
                    IsExist = True
                    Exit For
                End If
            Next
            ' Si aucune image n'est trouvée
            If Not IsExist Then
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsPictureOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsPictureOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsPictureOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de l'image dans la feuille",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsPictureOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsPictureOK")
            Throw exAppGenerique
        Finally
            oWorksheet = Nothing
            oShape = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the worksheet itself rather than a workbook and index, and requires exactly one
    ''' ListObject (Excel table) on it; zero or several give StartAgain with message D.
    ''' </summary>
    Friend Overloads Shared Function IsListObjectsNumberOk(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorksheet As OExcel.Worksheet) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsListObjectsNumberOk")
        Try
            ' Test le nombre de liste dans la feuille
            If oWorksheet.ListObjects.Count <> 1 Then
                ' Both missing and extra tables lead here.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If
            TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de listes dans une feuille",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsListObjectsNumberOk_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsListObjectsNumberOk")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Compares the application's active sheet with oSheet using Equals and gives StartAgain with
    ''' message K when they differ. oSheet is ByRef but never assigned here, so the caller's
    ''' reference is left as it was.
    ''' </summary>
    Friend Overloads Shared Function IsSheetActive(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByRef oSheet As OExcel.Worksheet) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsSheetActive")
        Try
            ' Test que la feuille passé en parameter est active
            If Not CType(ApplicationManager.Application.ActiveSheet, OExcel.Worksheet).Equals(oSheet) Then
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_K"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsSheetActive", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsSheetActive", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsSheetActive")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la feuille active du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsSheetActive_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsSheetActive")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Requires exactly one pivot table on oSheet; zero or several give StartAgain with message D.
    ''' </summary>
    Friend Overloads Shared Function IsPivotTableNumberOK(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oSheet As OExcel.Worksheet) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oPivotTables As OExcel.PivotTables = Nothing
        TraceHelp.DebutTrace("PreTest", "IsPivotTableNumberOK")
        Try
            ' PivotTables called without an index yields the sheet's whole collection, whose Count
            ' is tested below.
            oPivotTables = oSheet.PivotTables
            ' Test si le nombre de "pivotTable" dans la feuille est égale à 1
            If oPivotTables.Count <> 1 Then
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
               {
                   .Message = resources.GetStringValue("General_Message_D"),
                   .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                   .Buttons = MessageBoxButtons.OK,
                   .Icon = MessageBoxIcon.Exclamation
               }
                TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de feuilles du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsPivotTableNumberOK_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsPivotTableNumberOK")
            Throw exAppGenerique
        Finally
            oPivotTables = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes only when the workbook is open in shared mode, that is, when MultiUserEditing is
    ''' True. An unshared workbook gives StartAgain with message D.
    ''' </summary>
    Friend Overloads Shared Function IsShared(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace("PreTest", "IsShared")
        Try
            ' Teste que le classeur de travail est bien partagé
            If Not oWorkbook.MultiUserEditing Then
                ' The workbook is not shared, so the caller is told to start again.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                {
                    .Message = resources.GetStringValue("General_Message_D"),
                    .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                    .Buttons = MessageBoxButtons.OK,
                    .Icon = MessageBoxIcon.Exclamation
                }
                TraceHelp.FinTrace("PreTest", "IsShared", "ShowDialogAndStartAgain")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            TraceHelp.FinTrace("PreTest", "IsShared", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsShared")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du partage du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.PreTest_IsShared_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsShared")
            Throw exAppGenerique
        End Try
    End Function

    ''' <summary>
    ''' Checks a list of cell ranges for error values and error formulas. Each row of tCells
    ''' describes one range: column 0 holds the worksheet number, converted with CInt, and column 1
    ''' the range address, converted with CStr. Every cell is tested with Tools.Common's
    ''' isErrorValue and isErrorFormula. The first cell for which either returns True gives
    ''' StartAgain with message AA. Example: rows {1, "A1:B2"} and {3, "C5"} check the four cells of
    ''' A1:B2 on worksheet 1, then C5 on worksheet 3.
    ''' </summary>
    Friend Overloads Shared Function IsValidCell(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As OExcel.Workbook, ByVal tCells(,) As Object) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim oSheet As OExcel.Worksheet = Nothing
        Dim oCurrentRange As OExcel.Range = Nothing
        Dim oRange As OExcel.Range = Nothing
        ' One helper instance serves every cell of every range; isErrorFormula also receives the
        ' resources.
        Dim oTestCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.Common
        Dim iIndex As Integer
        TraceHelp.DebutTrace("PreTest", "IsValidCell")
        Try
            ' Nombre de cellules à contrôler
            For iIndex = 0 To UBound(tCells)
                ' Récupération de l'objet Worksheet de l'AU en cours
                oSheet = oWorkbook.Worksheets(CInt(tCells(iIndex, 0)))
                ' Text in column 1 that is not a valid address makes Range raise, and the error is
                ' wrapped with preTest_isValidCell_Error.
                oCurrentRange = oSheet.Range(CStr(tCells(iIndex, 1)))
                ' Récupération de l'objet RANGE dans le RANGE avec un FOR
                For Each oRange In oCurrentRange
                    'Si la valeur du Range comporte une erreur
                    If oTestCommon.isErrorValue(oRange) Or oTestCommon.isErrorFormula(oRange, resources) Then
                        ' Reached for the first failing cell. The test above uses Or, so both
                        ' helpers run for each cell even when the value check already succeeds.
                        MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent With _
                        {
                            .Message = resources.GetStringValue("General_Message_AA"),
                            .Title = resources.GetStringValue("MessageBox_Title_Warning"),
                            .Buttons = MessageBoxButtons.OK,
                            .Icon = MessageBoxIcon.Exclamation
                        }
                        TraceHelp.FinTrace("PreTest", "IsValidCell", "ShowDialogAndStartAgain")
                        ' Returning from inside both loops stops the scan, so later cells and
                        ' later rows are not examined once one cell fails.
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
                    End If
                Next
            Next

            TraceHelp.FinTrace("PreTest", "IsValidCell", "Ok")
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ediv1.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch exApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace("PreTest", "IsValidCell")
            Throw
        Catch ex As Exception
            ' Réalisation de l'object WindowsApplicationException correspondant à l'exception générique attrapée
            Dim exAppGenerique As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du partage du classeur de travail",
                                    ex)
            exAppGenerique.ErrorNumber = enuExceptionNumber.preTest_isValidCell_Error

            Trace.TraceError("Error : " & exAppGenerique.ToString())
            TraceHelp.FinTrace("PreTest", "IsValidCell")
            Throw exAppGenerique
        Finally
            oSheet = Nothing
            oCurrentRange = Nothing
            oRange = Nothing
            oTestCommon = Nothing
        End Try
    End Function

End Class
End Namespace
