Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Grading unit for one Excel exercise step, run as PreInit, Init, InitComplete, PreTest, Test
''' and TestComplete. Each phase traces its start and end, stops early by returning a non-Ok
''' ReadyState, and calls the base method only when it gets to its end. The user settings saved
''' in PreInit are carried in pioUserParameters until TestComplete hands them back.
''' </summary>
Friend Class AU4x4606
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables Tableau de bord"
#End Region
#Region "Déclarations"
#Region "Enumerations"
    ''' <summary>
    ''' One error number per phase, used only when a phase wraps an unexpected exception, so a
    ''' logged number names the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4606_PreInit_Error = 2005458
        AU4x4606_Init_Error = 2005459
        AU4x4606_InitComplete_Error = 2005460
        AU4x4606_PreTest_Error = 2005461
        AU4x4606_Test_Error = 2005462
        AU4x4606_TestComplete_Error = 2005463
    End Enum
#End Region
#Region "Objets"
    'Données de la paire de fichier sources et destination
    Private pioUserParameters As Tools.UserParameters
#End Region
#End Region
#Region "Functions/Sub"
#End Region
#Region "Propriétés"
    ''' <summary>
    ''' In Visual Basic, Return Nothing from a Guid property gives the default value,
    ''' Guid.Empty.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Casts the base field pioPaths to Component.Paths; CType throws InvalidCastException if
    ''' that field holds an unrelated type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "Events"
#End Region
#Region "Méthodes"
    ''' <summary>
    ''' Checks Excel first; if that check is not Ok, CommonTasks and SaveParamUser are skipped
    ''' and pioUserParameters stays Nothing.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lroReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace les informations
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '------------------------------------------------------------------------------------------------------
            'Vérification de la présence de l'application et de la version
            lroReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            'Si la vérification s'est mal déroulée
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                'On quitte la fonction
                Return lroReadyState
            End If
            'Fin de la vérification
            '------------------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions communes à l'exécution
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            'Fin des instructions communes à l'exécution
            '------------------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions spécifiques à l'exercice
            'Sauvegarde les paramètres spécifiques utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            'Fin des instructions spécifiques à l'exercice
            '------------------------------------------------------------------------------------------------------
        Catch ex As WindowsApplicationException
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On remonte l'erreur à l'appelant
            Throw
        Catch ex As Exception
            ' A WindowsApplicationException is rethrown as is so its own ErrorNumber survives;
            ' any other exception is wrapped with this phase's number and logged once.
            Dim lroException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lroException.ErrorNumber = AU4x4606.enuExceptionNumber.AU4x4606_PreInit_Error
            Trace.TraceError("Error : " & lroException.ToString)
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lroException
        End Try
        ' The base PreInit is reached only when every step above succeeded.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'On appel la fonction MyBase
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lroFolderInfos As FolderInfos
        Dim lroFichierInfos As FileInfos

        Dim lroWorkbook As Microsoft.Office.Interop.Excel.Workbook
        lroWorkbook = Nothing
        'On trace les informations
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions communes à l'exécution
            '--------------------------------------------------
            lroFolderInfos = New FolderInfos
            'Dossier source des fichiers sources
            lroFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            'Dossier de destination des fichiers sources
            lroFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' The destination name here must match the one PreTest uses to find the workbook,
            ' or PreTest will not find the copy.
            lroFichierInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            lroFolderInfos.FileInfosList.Add(lroFichierInfos)
            'Copie des fichiers sources dans le dossier bureau.
            Client.Plugin.Base.Component.FileSystem.FileCopy(lroFolderInfos)

            ' Opens the copy in the exercise folder, never the source file, so the user's work
            ' cannot alter the source.
            lroWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(lroFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the workbook makes ActiveWindow below refer to its window.
            lroWorkbook.Activate()
            'On n'affiche ni les commentaires ni leur indicateur
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If lroWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions spécifiques à l'exercice
            '----------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
            'Fin des instructions spécifiques à l'exercice
            '------------------------------------------------------------------------------------------------------
        Catch ex As WindowsApplicationException
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On remonte l'erreur à l'appelant
            Throw
        Catch ex As Exception
            Dim lroException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lroException.ErrorNumber = AU4x4606.enuExceptionNumber.AU4x4606_Init_Error
            Trace.TraceError("Error : " & lroException.ToString)
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lroException
        Finally
            ' Only the local references are dropped; the workbook stays open in Excel for the
            ' user to work on.
            lroWorkbook = Nothing
            lroFichierInfos = Nothing
            lroFolderInfos = Nothing
        End Try
        'On trace les informations
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'On appel la fonction MyBase
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'On trace les informations
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions communes à l'exécution
            '--------------------------------------------------
            'Sauvegarde du classeur actif
            If CType(My.Component.ApplicationManager.Application.Workbooks.Count, Integer) > 0 Then
                CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).Save()
            End If

            'Fin des instructions communes à l'exécution
            '------------------------------------------------------------------------------------------------------
        Catch ex As WindowsApplicationException
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On remonte l'erreur à l'appelant
            Throw
        Catch ex As Exception
            Dim lroException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lroException.ErrorNumber = AU4x4606.enuExceptionNumber.AU4x4606_InitComplete_Error
            Trace.TraceError("Error : " & lroException.ToString)
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lroException
        End Try
        'On trace les informations
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'On appel la fonction MyBase
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns its own ReadyState at the first failure, so the order below decides
    ''' which message the user gets first.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lroReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lroWorkbook As Microsoft.Office.Interop.Excel.Workbook
        lroWorkbook = Nothing

        'On trace les informations
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions communes à l'exécution
            '--------------------------------------------------
            lroReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If

            'Activation de Component.ApplicationManager.Application
            My.Component.ApplicationManager.Activate()

            'Fin des instructions communes à l'exécution
            '------------------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions spécifiques à l'exercice
            '----------------------------------------------------
            lroReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The edit-mode check comes before any workbook access because Excel rejects
            ' automation calls while a cell is being edited.
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If
            ' The path is rebuilt the same way Init built it, so it points to the copy that
            ' Init opened; lroWorkbook is then used by the checks that follow.
            lroReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, lroWorkbook, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If
            ' This check takes the file name, not the workbook object.
            lroReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If

            lroReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, lroWorkbook)
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If

            lroReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, lroWorkbook)
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If

            lroReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, lroWorkbook, 0)
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If

            ' Test later reads ListObjects.Item(1) on this same first sheet and relies on this
            ' check having passed.
            lroReadyState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, lroWorkbook.Sheets.Item(1))
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On quitte la fonction
                Return lroReadyState
            End If

            'Fin des instructions spécifiques à l'exercice
            '------------------------------------------------------------------------------------------------------
        Catch ex As WindowsApplicationException
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On remonte l'erreur à l'appelant
            Throw
        Catch ex As Exception
            Dim lroException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lroException.ErrorNumber = AU4x4606.enuExceptionNumber.AU4x4606_PreTest_Error
            Trace.TraceError("Error : " & lroException.ToString)
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lroException
        Finally
            lroWorkbook = Nothing
        End Try
        'On trace les informations
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'On appel la fonction MyBase
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always replaces result with a new Result. The outcome is carried only by result.Score, 0
    ''' or 100, and the message; the ReadyState is Ok on every graded path.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lroWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Dim lroWorksheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim lroActiveSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim lroActiveCell As String
        Dim lroListObject As Microsoft.Office.Interop.Excel.ListObject
        lroWorkbook = Nothing
        lroWorksheet = Nothing
        lroActiveSheet = Nothing


        lroActiveCell = ""
        lroListObject = Nothing

        ' These lines run before the Try, so an exception here reaches the caller as raised,
        ' without AU4x4606_Test_Error.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        lroWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Sheets(1) is the first sheet in tab order, which need not be the active sheet read
        ' on the next line.
        lroWorksheet = lroWorkbook.Sheets(1)
        lroActiveSheet = My.Component.ApplicationManager.Application.ActiveSheet
        ' The user's active cell is saved before A1 is selected, so most failure branches can
        ' put the selection back.
        lroActiveCell = My.Component.ApplicationManager.Application.ActiveCell.Address
        lroWorksheet.Range("A1").Select()
        ' The first table on the first sheet, the one whose count PreTest checked.
        lroListObject = lroWorksheet.ListObjects.Item(1)
        'On trace les informations
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions de test
            '----------------------------------
            If lroWorksheet.AutoFilterMode = True Then
                '..Test A
                If (lroActiveSheet.AutoFilter.Filters(1).On = True) Or (lroActiveSheet.AutoFilter.Filters(2).On = True) _
                              Or (lroActiveSheet.AutoFilter.Filters(3).On = True) Or (lroActiveSheet.AutoFilter.Filters(4).On = True) Then
                    ' Restores the user's selection before returning a failure.
                    lroWorksheet.Range(lroActiveCell).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    'On trace les informations
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            End If
            ' Any remaining sort field counts as a sort, whatever order it leaves the rows in.
            If lroListObject.Sort.SortFields.Count <> 0 Then
                lroWorksheet.Range(lroActiveCell).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The table must show its totals row; the row checks below assume it is there.
            If lroListObject.ShowTotals = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' DataBodyRange excludes the header and totals rows. It is selected so that
            ' Application.Selection.Address reports its span in absolute form, such as
            ' $A$2:$D$88.
            lroListObject.DataBodyRange.Select()
            '..Test B
            If My.Component.ApplicationManager.Application.Selection.Address = "$A$2:$D$89" Then

                lroWorksheet.Range(lroActiveCell).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '..Test C
            If My.Component.ApplicationManager.Application.Selection.Address <> "$A$2:$D$88" Then
                lroWorksheet.Range(lroActiveCell).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Compares the displayed text of A84 to A88, the last five data rows, with the
            ' resource values, ignoring case. Text is the formatted value, so cell format and
            ' column width affect it. The And operator does not short-circuit, so all five
            ' cells are read every time. The Then branch is empty; only a mismatch acts.
            If (CType(lroWorksheet.Range("A88").Text, String).ToLower = Me.Resources.GetStringValue("Var_CellA88Value").ToLower) And (CType(lroWorksheet.Range("A87").Text, String).ToLower = Me.Resources.GetStringValue("Var_CellA87Value").ToLower) _
          And (CType(lroWorksheet.Range("A86").Text, String).ToLower = Me.Resources.GetStringValue("Var_CellA86Value").ToLower) And (CType(lroWorksheet.Range("A85").Text, String).ToLower = Me.Resources.GetStringValue("Var_CellA85Value").ToLower) _
          And (CType(lroWorksheet.Range("A84").Text, String).ToLower = Me.Resources.GetStringValue("Var_CellA84Value").ToLower) Then
            Else
                lroWorksheet.Range(lroActiveCell).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            'Traitements si tout est ok
            result.Score = 100
            ' On success the selection is left on the data body range.
            result.Message = Me.Resources.HtmlWellDone

            'Fin des instructions de test
            '----------------------------
            '------------------------------------------------------------------------------------------------------
        Catch ex As WindowsApplicationException
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'On remonte l'erreur à l'appelant
            Throw
        Catch ex As Exception
            Dim lroException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lroException.ErrorNumber = AU4x4606.enuExceptionNumber.AU4x4606_Test_Error
            Trace.TraceError("Error : " & lroException.ToString)
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lroException
        Finally
            lroWorkbook = Nothing
            lroWorksheet = Nothing
            lroActiveSheet = Nothing
            lroListObject = Nothing
        End Try
        'On trace les informations
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok means grading ran, not that the user passed.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise files and restores the user's settings, stopping at the first step
    ''' that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lroReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        'On trace les informations
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions communes à l'exécution
            '--------------------------------------------------
            lroReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common checks fail, only NotReady leads to closing files in the
            ' exercise and template folders; any other state returns at once.
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si erreur sur VérifyJalralorApplication on ne cherche pas à fermer les classeurs
                If lroReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lroCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' If this close fails, its state is returned in place of the one from
                    ' CommonTasks.
                    lroCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    'Si le retour est autre chose que ok alors on sort...
                    If lroCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'On trace les informations
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        'On quitte la fonction
                        Return lroCloseReadyState
                    End If

                End If
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'On quitte la fonction
                Return lroReadyState
            End If

            'Fin des instructions communes à l'exécution
            '------------------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------
            'Exécution des instructions spécifiques à l'exercice
            '----------------------------------------------------
            lroReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The edit-mode check runs again here because closing workbooks is also an
            ' automation call.
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'On quitte la fonction
                Return lroReadyState
            End If

            'Fermeture du classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' An early return here skips RestoreParamUser, so the user's settings are restored
            ' only after the working file and the other files have closed.
            lroReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'On quitte la fonction
                Return lroReadyState
            End If


            'Restaure les paramètres spécifiques utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' The last step closes anything still open from the exercise and template folders.
            lroReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If lroReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace les informations
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                'On quitte la fonction
                Return lroReadyState
            End If


            'Fin des instructions spécifiques à l'exercice
            '------------------------------------------------------------------------------------------------------
        Catch ex As WindowsApplicationException
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On remonte l'erreur à l'appelant
            Throw
        Catch ex As Exception
            Dim lroException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lroException.ErrorNumber = AU4x4606.enuExceptionNumber.AU4x4606_TestComplete_Error
            Trace.TraceError("Error : " & lroException.ToString)
            'On trace les informations
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lroException
        End Try
        'On trace les informations
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'On appel la fonction MyBase
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
