' Sets up and grades one Excel exercise: a workbook is copied into a working folder, opened, and
' later checked to see whether the user hid rows 20 and 21 of the first sheet correctly. The
' lifecycle overrides share one piece of state. PreInit saves the user's Excel parameters into
' pioUserParameters, and TestComplete hands them back, so PreInit must have run first. PreTest
' verifies the copied workbook's state through a chain of checks, and Test asks four private
' row/cell predicates in a fixed order to pick a feedback message and score. Every override traces
' entry and exit and turns unexpected exceptions into WindowsApplicationException.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Inside each Try block, a WindowsApplicationException is rethrown unchanged after closing the
''' trace. Any other exception is wrapped with this class's name, tagged with the method's own
''' enuExceptionNumber value, logged with Trace.TraceError and rethrown. Exceptions from these
''' blocks therefore always reach the caller as WindowsApplicationException.
''' </summary>
Friend Class AU4x4311
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Members "

    ''' <summary>
    ''' Filled in PreInit by SaveParamUser and passed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early because the application check failed.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

#Region " ctor "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' pioPaths is not declared here, so it comes from the base manager. CType throws
            ' InvalidCastException if that field holds a Paths object of another type. The indexed
            ' form Me.Paths(Me.Resources) is used elsewhere as the working (destination) folder.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Overrides method "

    ''' <summary>
    ''' Etape de pré-initialisation de la G.A.
    ''' </summary>
    ''' <returns>EnuReadyState</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' If the application check is not Ok, its state is returned as is. Then CommonTasks,
            ' the parameter save and MyBase.PreInit are all skipped.
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' MAJ : 16/06/2008 - Ajout Historique utilisateur
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The saved parameters are kept in the field until TestComplete restores them, tied to
            ' the same source file path.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_PreInit_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded, so the final ready state comes from the
        ' base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Etape d'initialisation de la G.A.
    ''' </summary>
    ''' <returns>EnuReadyState</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFilesInfo As FileInfos
        Dim oFoldersInfo As FolderInfos
        Dim wbJalralor As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFoldersInfo = New FolderInfos
            oFoldersInfo.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfo.DestinationFolder = Me.Paths(Me.Resources)
            oFilesInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfo.FileInfosList.Add(oFilesInfo)
            ' Builds one copy request: the resource-named source file in the source folder becomes
            ' the resource-named destination file in the working folder. Adding more FileInfos to
            ' FileInfosList would copy more files in the same call.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfo)

            ' Ouverture des fichiers Excel
            wbJalralor = My.Component.ApplicationManager.Application.Workbooks.Open( _
              Path.GetFullPath(Path.Combine(oFoldersInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The workbook being opened is the copy, built from the same destination folder and
            ' name used for the copy, so the source file is never edited. The cast to _Workbook is
            ' needed because on the interop Workbook type Activate is both a method and an event,
            ' which makes a direct call ambiguous in VB.
            CType(wbJalralor, ExcelInterop._Workbook).Activate()

            ' 20/08/2008 - Ajout désactivation des commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            ' Maximise la fenetre si workbook ouvert
            If Not wbJalralor Is Nothing Then
                ' It is applied to the active window, which is the exercise workbook activated
                ' just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' MAJ : 19/06/2008 - Activation du fichier de destination
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_Init_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appException
        Finally
            ' Runs on success and on failure, so the local workbook and path helper references are
            ' dropped on every exit path.
            wbJalralor = Nothing
            oFilesInfo = Nothing
            oFoldersInfo = Nothing
        End Try
        ' Only reached after the copy, the open and FinalTasks all completed.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Etape d'initialisation terminée
    ''' </summary>
    ''' <returns>EnuReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'Save des fichiers
        Try
            ' When no workbook is open, nothing is saved and the base InitComplete still runs.
            ' Otherwise the workbook that is active at this moment is the one saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_InitComplete_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Etape de pré-test de la G.A.
    ''' </summary>
    ''' <returns>EnuReadyState</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim WbOpen As ExcelInterop.Workbook = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed chain, and the first state that is not Ok is returned.
            ' Later checks never see a workbook that failed an earlier one.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' The Excel application is brought forward before the edit-mode and workbook checks
            ' query it.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The path is rebuilt from the same working folder and destination file name that Init
            ' opened. The checks after this one are given WbOpen.
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, WbOpen, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' This check works from the file name alone, not from WbOpen.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, WbOpen)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, WbOpen)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, WbOpen, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Tableau à deux dimensions (Numero de la feuille, Adresse de cellule)
            Dim aoCellCheck As Object(,)
            ' New Object(0, 1) gives bounds 0..0 by 0..1, so the array holds one check: sheet 1
            ' paired with range A20:A21. That is the same range Test reads later. Each further
            ' check would need one more row in the first dimension.
            aoCellCheck = New Object(0, 1) {}
            aoCellCheck(0, 0) = 1
            aoCellCheck(0, 1) = "A20:A21"

            oReadyState = My.Component.PreTest.IsValidCell(Me.Resources, WbOpen, aoCellCheck)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' 20/08/2008 - Ajout vérification présence commentaire
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, WbOpen, 1, "N22")
            ' Cell N22 on sheet 1 is checked after the comment indicators were switched off in
            ' Init. Any state other than Ok stops the chain here.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_PreTest_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appException
        Finally
            ' Cleared on every exit path, including the early returns inside the Try.
            WbOpen = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Etape de test de la G.A.
    ''' </summary>
    ''' <returns>EnuReadyState</returns>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim Wb As ExcelInterop.Workbook = Nothing
        Dim Ws As ExcelInterop.Worksheet = Nothing
        Dim rg As ExcelInterop.Range = Nothing
        ' The ByRef result is replaced before any Excel access, so the caller holds a fresh Result
        ' even when an exception is thrown.
        result = New Result
        ' Read outside the Try. If no workbook is open this gives Nothing, and the sheet access
        ' below then fails inside the Try and is wrapped as the Test error.
        Wb = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Sheet index 1 is the first sheet in Excel's one-based Sheets collection.
            Ws = CType(Wb.Sheets(1), ExcelInterop.Worksheet)
            ' 20/08/2008 - Corrction de la Zone de recherche de cellule vide
            rg = Ws.Range("A20:A21")

            ' Verifier si la zone de cellule est vide
            If CheckEmptyCell(rg) Then
                ' The order of the checks decides which message the user gets. Empty cells win
                ' over visibility, visibility over grouping, and grouping over other hidden rows.
                ' Each failure still returns Ok, because the ready state only says the test ran,
                ' while the grade is in result.Score.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier si la ligne 20 et 21 est cachée
            If Not Me.HideRow(Ws) Then
                ' Reached only with A20 and A21 both filled. Message B is chosen as soon as either
                ' row 20 or row 21 is visible.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier si la ligne 20 et 21 sont imbriquées sous une autre
            '  ligne, sans etre cachée
            If GroupRow(Ws) Then
                ' Reached only once both rows are hidden. Message C means at least one of them
                ' sits in an outline group, for example rows hidden by collapsing a group.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier si les lignes différent de 20 et 21 sont cachée
            If HideOtherRow(Ws) Then
                ' Reached only when rows 20 and 21 are hidden and ungrouped. Message D flags any
                ' extra hidden row from 1 to 19 or 22 to 40.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Tous les test sont exectués, la grilles réponses sont bonnes
            result.Score = 100
            ' Worked case: A20 and A21 filled, rows 20 and 21 hidden at outline level 1, and rows
            ' 1–19 and 22–40 visible. This passes all four checks, so the score is 100. Hiding row
            ' 5 as well would give score 0 with message D.
            result.Message = Me.Resources.HtmlWellDone
        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
              "Une erreur est survenue durant la phase du test de la classe : " _
              & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_Test_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appException
        Finally
            Wb = Nothing
            Ws = Nothing
            rg = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Etape de post-test de la G.A.
    ''' </summary>
    ''' <returns>EnuReadyState</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' When CommonTasks reports None, the files in the working and template folders are
            ' closed before returning. A failure of that close replaces the None state. Any other
            ' state that is not Ok is returned with nothing closed.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim oCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If oCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Vérification que la G.A. est en mode édition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' MAJ : 17/06/2008 - Ajout suppression de classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' MAJ : 17/06/2008 - Ajout suppression de l'ensemble des classeurs
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The state returned by CloseWorkingFile is not inspected. Only the CloseOtherFiles
            ' state can stop the sequence here.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restores the parameters saved in PreInit. This comes after the workbook closes and
            ' before the final folder sweep. If PreInit stopped early, the field passed here is
            ' Nothing.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' MAJ : 19/06/2008 - Suppression des fichiers ouvert dans l'environnement : dossier destination et résultats
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' A failure to close the remaining files is returned instead of the base TestComplete
            ' state.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_TestComplete_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Personal private methods "

    ''' <summary>
    ''' Vérification si la valeur de la cellule est vide
    ''' </summary>
    ''' <returns>True ou False</returns>
    Private Function CheckEmptyCell(ByVal oRange As ExcelInterop.Range) As Boolean
        Dim r As ExcelInterop.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckEmptyCell")
        Try
            ' Walks each cell of the range and returns True at the first one whose Value is
            ' Nothing, which is what interop gives for an empty cell. For A20:A21 with A20 filled
            ' and A21 empty, the loop returns True on its second pass.
            For Each r In oRange
                ' Si la valeur de la cellule est vide
                If r.Value Is Nothing Then
                    ' One empty cell is enough. False is returned only when every cell in the
                    ' range has a value.
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell", "True")
                    Return True
                End If
            Next
        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
              "Une erreur est survenue durant la vérification de la fonction CheckEmptyCell du point : " _
              & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_CheckEmptyCell_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell")
            Throw appException
        Finally
            r = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell", "False")
        Return False
    End Function

    ''' <summary>
    ''' Vérification si la ligne 20 et 21 est cachée
    ''' </summary>
    ''' <returns>True ou False</returns>
    Private Function HideRow(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRange As ExcelInterop.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "HideRow")
        Try
            ' Ligne 20 et 21
            For index As Integer = 20 To 21
                ' Rows.Item(index) gives the whole worksheet row, so Hidden reflects the row
                ' itself and not a single cell.
                oRange = oSheet.Rows.Item(index)
                ' Si ligne n'est pas cachée
                If Not CBool(oRange.Hidden) Then
                    ' The first visible row ends the check with False. True needs rows 20 and 21
                    ' both hidden.
                    TraceHelp.FinTrace(Me.GetType.ToString, "HideRow", "False")
                    Return False
                End If
            Next
        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HideRow")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
              "Une erreur est survenue durant la vérification de la fonction HideRow du point : " _
              & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_HideRow_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HideRow")
            Throw appException
        Finally
            oRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HideRow", "True")
        Return True
    End Function

    ''' <summary>
    ''' Verification si la ligne 20 et 21 est imbriquer sous une ligne
    ''' </summary>
    ''' <returns>True ou False</returns>
    Private Function GroupRow(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRange As ExcelInterop.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "GroupRow")
        Try
            ' Ligne 20 et 21
            For index As Integer = 20 To 21
                ' Like HideRow, this reads whole rows 20 and 21 by one-based index.
                oRange = oSheet.Rows.Item(index)
                ' Si ligne est imbriquée
                If CInt(oRange.OutlineLevel) <> 1 Then
                    ' Outline level 1 means the row is in no group. Any other level on either row
                    ' returns True, so a row placed in one group (level 2) is enough.
                    TraceHelp.FinTrace(Me.GetType.ToString, "GroupRow", "True")
                    Return True
                End If
            Next
        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GroupRow")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
              "Une erreur est survenue durant la vérification de la fonction GroupRow du point : " _
              & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_GroupRow_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "GroupRow")
            Throw appException
        Finally
            oRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "GroupRow", "False")
        Return False
    End Function

    ''' <summary>
    ''' Vérification si les lignes différent de 20 et 21 sont cachées"
    ''' </summary>
    ''' <returns>True ou False</returns>
    Private Function HideOtherRow(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRange As ExcelInterop.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "HideOtherRow")
        Try
            '  les lignes de avant 20
            For index As Integer = 1 To 19
                ' Only rows 1 to 40 are inspected. A hidden row from 41 onward does not change the
                ' result.
                oRange = oSheet.Rows.Item(index)
                ' Si ligne est cachée
                If CBool(oRange.Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HideOtherRow", "True")
                    Return True
                End If
            Next

            '  les lignes de apres 21
            For index As Integer = 22 To 40
                ' Same test for the rows below the target pair. The first hidden row found in
                ' either loop returns True.
                oRange = oSheet.Rows.Item(index)
                ' Si ligne est cachée
                If CBool(oRange.Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HideOtherRow", "True")
                    Return True
                End If
            Next

        Catch ExceptToManage As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HideOtherRow")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException( _
                "Une erreur est survenue durant la vérification de la fonction HideOtherRow du point : " _
                & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x4311_HideOtherRow_Error
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HideOtherRow")
            Throw appException
        Finally
            oRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HideOtherRow", "False")
        Return False
    End Function

#End Region

#Region " Private enumerations "

    ''' <summary>
    ''' Exceptions internes à la classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each method has its own number, running consecutively in the order the methods appear,
        ''' so a logged error identifies the step that failed. A new checked method needs a new
        ''' distinct member so its failures stay distinguishable.
        ''' </summary>
        AU4x4311_PreInit_Error = 2005176
        AU4x4311_Init_Error = 2005177
        AU4x4311_InitComplete_Error = 2005178
        AU4x4311_PreTest_Error = 2005179
        AU4x4311_Test_Error = 2005180
        AU4x4311_TestComplete_Error = 2005181
        AU4x4311_CheckEmptyCell_Error = 2005182
        AU4x4311_HideRow_Error = 2005183
        AU4x4311_GroupRow_Error = 2005184
        AU4x4311_HideOtherRow_Error = 2005185
    End Enum

#End Region

End Class
