' Grades one Excel exercise through the lifecycle phases of the base assigned-unit manager.
' PreInit checks the host application and saves the user's settings, and Init copies the source
' workbook into the user's working folder and opens it. InitComplete saves it, PreTest runs a
' chain of guard checks on it, Test scores the pivot table on the second sheet, and TestComplete
' closes files and puts the saved settings back. Each phase returns the first non-Ok ReadyState it
' meets and calls the base implementation only when all its own steps succeed. The settings
' captured in PreInit are kept in a field until TestComplete, so PreInit must run first.
' Unexpected errors are wrapped with a phase-specific number, while WindowsApplicationException
' passes through unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Overrides the lifecycle steps of the base manager. Each override opens a trace on entry and
''' closes it on every exit path, both returns and throws, so the trace calls stay paired.
''' </summary>
Friend Class AU4x4610
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Members"

    ''' <summary>
    ''' Holds the settings snapshot that SaveParamUser returns in PreInit, which RestoreParamUser
    ''' receives in TestComplete. It stays Nothing if PreInit returned or threw before reaching the
    ''' save.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region "enuExceptionNumber"

    ''' <summary>
    ''' Liste des exceptionnumber utilisés pour cette unité affectée
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>ErrorIdentifier</summary>
        AU4x4610_PreInit_Error = 2005488
        ''' <summary>ErrorIdentifier</summary>
        AU4x4610_Init_Error = 2005489
        ''' <summary>ErrorIdentifier</summary>
        AU4x4610_InitComplete_Error = 2005490
        ''' <summary>ErrorIdentifier</summary>
        AU4x4610_PreTest_Error = 2005491
        ''' <summary>ErrorIdentifier</summary>
        AU4x4610_Test_Error = 2005492
        ''' <summary>ErrorIdentifier</summary>
        AU4x4610_TestComplete_Error = 2005493
    End Enum

#End Region


#Region "PreInit"

    ''' <summary>
    ''' PreInit de cette unité affectée
    ''' </summary>
    ''' <returns>ReadyState : indique si le déroulement peut se poursuivre</returns>
    ''' <remarks>La sauvegarde des données utilisateur doit obligatoirement être effectué à cette étape pour une prise en compte des paramétres utilisateurs</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire de traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order matters: the application is validated before the common tasks run and before
        ' the user settings are saved.
        Try

            'Tests de validité de l'application'
            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application ends PreInit here, before the settings are saved and before
            ' base PreInit runs, so pioUserParameters keeps its previous value.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oState
            End If

            'Les étapes communes de la composante
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des parametres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch exp As WindowsApplicationException

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Exceptions that already carry an error number are rethrown as they are, so a number
            ' set deeper down is not replaced by AU4x4610_PreInit_Error.
            Throw

        Catch exp As Exception

            ' Any other failure is wrapped, with the original kept as the inner exception so its
            ' stack and message survive.
            Dim oExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            oExp.ErrorNumber = enuExceptionNumber.AU4x4610_PreInit_Error
            ' The error is logged before the closing trace, so the log entry falls inside this
            ' method's trace span.
            Trace.TraceError("Error : " & oExp.ToString)

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oExp

        End Try

        'Commentaire de traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Traitements généraux
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Init de cette unité affectée
    ''' </summary>
    ''' <returns>ReadyState : indique si le déroulement peut se poursuivre</returns>
    ''' <remarks>Copie du fichier source dans le dossier de travail de l'utilisateur</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState



        ' Describes the copy job: one folder pair and one source/destination file-name pair.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        ' Starts as Nothing so that the Finally block can clear it even if the failure comes
        ' before Open.
        Dim oworkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Commentaire de traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The source folder is Paths.SourceFilePath and the destination is Paths(Resources),
            ' the same expression PreTest and TestComplete use for the working folder.
            oFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)
            ' Both file names come from resource keys. File_DestinationName_1 must match the name
            ' PreTest later combines with the same folder, or GetWorkBook will look for a
            ' different file.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Open, because the workbook that is opened and graded is
            ' the copy in the destination folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            ' The path is rebuilt from the same folder and resource name the copy used.
            ' GetFullPath turns it into an absolute path before Excel opens it.
            oworkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oworkbook.Activate()
            ' This is a setting on the whole Excel application, not on this workbook, so it also
            ' affects every other workbook open in that instance.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not oworkbook Is Nothing Then
                ' Maximises the active window, which after Activate is the window of the copied
                ' workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Les étapes communes de la composante
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch exp As WindowsApplicationException

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' Already-numbered exceptions pass through without being re-wrapped as
            ' AU4x4610_Init_Error.
            Throw

        Catch exp As Exception

            ' Wraps unexpected failures from the copy, the open or the final tasks, keeping the
            ' original as the inner exception.
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), exp)
            oExp.ErrorNumber = enuExceptionNumber.AU4x4610_Init_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' The Finally block still runs after this throw.
            Throw oExp
        Finally
            ' Clears only the local references on every exit path. The workbook itself stays open
            ' in Excel for the later phases.
            oworkbook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        'Commentaire de traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Traitements généraux
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' InitComplete de cette unité affectée
    ''' </summary>
    ''' <returns>ReadyState : indique si le déroulement peut se poursuivre</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState


        'Commentaire de traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Saves whatever workbook is active, which after Init is the copied exercise file.
        Try

            ' The count check avoids calling Save when no workbook is open.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch exp As WindowsApplicationException

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            ' Passes numbered exceptions through unchanged.
            Throw

        Catch exp As Exception

            ' The message text matches Init's, but the error number tells the two phases apart.
            Dim oExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            oExp.ErrorNumber = enuExceptionNumber.AU4x4610_InitComplete_Error
            Trace.TraceError("Error : " & oExp.ToString)

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oExp

        End Try

        'Commentaire de traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Traitements généraux
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' PreTest de cette unité affectée
    ''' </summary>
    ''' <returns>ReadyState : indique si le déroulement peut se poursuivre</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Starts as Nothing and is given a value only through GetWorkBook. Every check after that
        ' call works on whatever GetWorkBook leaves in this variable.
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Each guard overwrites this state. The first non-Ok value is returned and the guards
        ' after it are skipped.
        Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire de traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The guards run in a fixed order and each assumes the ones before it passed. For example,
        ' IsSheetNumberOK runs before IsSheetsNameOK and IsCommentOK, which address sheets by
        ' index.
        Try

            'Les étapes communes de la composante
            oState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok result from the common tasks returns before Excel is activated, and base
            ' PreTest is not called.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Activation de l'application et d'un classeur (le premier ouvert)
            My.Component.ApplicationManager.Activate()

            'Tests sur le mode d'édition
            oState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check comes right after activation and before any workbook is looked
            ' up.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' The full path is built the same way Init built it when opening the copy, so both
            ' phases point to the same file.
            oState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Si le classeur est masqué ...
            oState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' This check gets only the destination file name, not the workbook object.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Si le classeur courant n'est pas actif ...
            oState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            ' Checks that the workbook found above is the active one.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            'Si la classeur ne contient pas au moins 2 feuilles ...
            oState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            ' Stops here if the sheet count is not accepted, so the index-based checks below never
            ' run on a workbook with too few sheets.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Passes index 0 to the sheet-name check.
            oState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Checks the comment at cell K79 on the sheet at index 1.
            oState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "K79")
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

        Catch exp As WindowsApplicationException

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' Numbered exceptions from any guard are rethrown as they are.
            Throw

        Catch exp As Exception

            ' Unexpected failures in the guard chain are wrapped with AU4x4610_PreTest_Error.
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), exp)
            oExp.ErrorNumber = enuExceptionNumber.AU4x4610_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oExp
        Finally
            ' Clears the local reference on every path, including the early returns inside the
            ' Try.
            oWorkbook = Nothing
        End Try

        'Commentaire de traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Traitements généraux
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Test de cette unité affectée
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>ReadyState : indique si une erreur a été détectée</returns>
    ''' <remarks>Tests sur la présence d'un tableau  croisé dynamique</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        'Initialisation du résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Local COM references, cleared in the Finally block.
        Dim oworkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim osheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim opivot As Microsoft.Office.Interop.Excel.PivotTable = Nothing

        ' These lookups are outside the Try, so an exception here is not wrapped with
        ' AU4x4610_Test_Error and no closing trace is written.
        oworkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Sheets is 1-based, so index 2 is the second sheet. The pivot table is looked for there,
        ' not on the active sheet.
        osheet = oworkbook.Sheets(2)
        Dim oPivottables As Microsoft.Office.Interop.Excel.PivotTables = osheet.PivotTables

        'Debut du traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Each failed criterion sets Score 0 and its own message key, traces that key and still
        ' returns Ok. A wrong answer is a score, not a ReadyState error. The order decides the
        ' message: a table with a correct source but two row fields gets Html_Response_D even if
        ' its data field is also wrong.
        Try

            ' Nombre de tcd = 0 ?
            If oPivottables.Count = 0 Then
                ' With no pivot table on the second sheet, nothing else is checked.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' > 1 tableau ?
            If oPivottables.Count > 1 Then
                ' More than one table is also a failure, so every check below sees exactly one
                ' table.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The count is exactly 1 here, so Item(1) is the only table.
            opivot = oPivottables.Item(1)

            ' source
            If opivot.SourceData.ToString <> Resources.GetStringValue("Var_PivotSource1") And opivot.SourceData.ToString <> Resources.GetStringValue("Var_PivotSource2") Then
                ' Reached only when the source text matches neither accepted resource value.
                ' Because the test uses And, a match on either one passes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' lignes
            If CType(opivot.RowFields, Microsoft.Office.Interop.Excel.PivotFields).Count <> 1 Then
                ' There must be exactly one row field. Html_Response_D is used both for a wrong
                ' count and for a wrong field name.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Runs only when there is exactly one row field, so RowFields(1) is that field. Its
            ' name must equal Var_PivotRow.
            If CType(opivot.RowFields(1), Microsoft.Office.Interop.Excel.PivotField).Name <> Resources.GetStringValue("Var_PivotRow") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' colonnes
            If CType(opivot.ColumnFields, Microsoft.Office.Interop.Excel.PivotFields).Count <> 1 Then
                ' The column-field checks follow the same pattern as the row checks and share
                ' Html_Response_E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ColumnFields(1) is the only column field here and must be named Var_PivotColumn.
            If CType(opivot.ColumnFields(1), Microsoft.Office.Interop.Excel.PivotField).Name <> Resources.GetStringValue("Var_PivotColumn") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' données
            If CType(opivot.DataFields, Microsoft.Office.Interop.Excel.PivotFields).Count <> 1 Then
                ' There must be exactly one data field, or the message is Html_Response_H.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' The data field's summary function must be a sum. Any other function, such as Count
            ' or Average, gives Html_Response_F.
            If CType(opivot.DataFields(1), Microsoft.Office.Interop.Excel.PivotField).Function <> Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlSum Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' SourceName is the name of the underlying source column, not the caption Excel shows,
            ' such as "Sum of X". Renaming the caption therefore does not affect this check.
            If CType(opivot.DataFields(1), Microsoft.Office.Interop.Excel.PivotField).SourceName <> Resources.GetStringValue("Var_PivotResult") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                'Fin du traçage Info
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'relevés terminés
            result.Score = 100
            ' Reached only when every criterion above passed, which gives full marks.
            result.Message = Resources.HtmlWellDone


        Catch exp As WindowsApplicationException

            'Commentaire d'erreurs :
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            ' Numbered exceptions thrown while reading the pivot table are rethrown unchanged.
            Throw

        Catch exp As Exception

            ' Other failures, such as a COM error reading a pivot property, are wrapped with
            ' AU4x4610_Test_Error.
            Dim oExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            oExp.ErrorNumber = enuExceptionNumber.AU4x4610_Test_Error
            Trace.TraceError("Error : " & oExp.ToString)

            'Commentaire d'erreurs
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oExp
        Finally
            ' Clears all local COM references on every exit, including the early returns with
            ' Score 0.
            oworkbook = Nothing
            osheet = Nothing
            oPivottables = Nothing
            opivot = Nothing
        End Try
        'Commentaire d'erreurs (OK)
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Only a fully passed table reaches this line. Every failing branch returned its own Ok
        ' earlier with a different trace key.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' TestComplete de cette unité affectée
    ''' </summary>
    ''' <returns>ReadyState : indique si le déroulement peut se poursuivre</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire de traçage
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The order matters: common tasks, edit mode, closing the working file, closing other
        ' files, restoring the settings, then a final sweep of the folders.
        Try

            'Les étapes communes de la composante
            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks do not return Ok, the remaining steps are skipped and the user
            ' settings are not restored.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state also triggers closing the files in the working and template
                ' folders before returning.
                If oState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If that closing step fails, its state is returned instead of the None state
                    ' from the common tasks.
                    If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Commentaire de traçage
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Tests sur le mode d'édition
            oState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check must pass before any workbook is closed.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Fermeture du fichier sans enregistrer les modifications...
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Other open files are closed after the working file. A non-Ok result returns before
            ' the user settings are restored.
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            'Réinitialisation des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Si une instance d'Excel est encore active ...
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final sweep closes whatever is still open in the working and template folders.
            ' It runs after the settings are restored, so a failure here still leaves them
            ' restored.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Commentaire de traçage
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

        Catch exp As WindowsApplicationException

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ' Numbered exceptions from the closing or restore helpers are rethrown as they are.
            Throw

        Catch exp As Exception

            ' Unexpected failures are wrapped with AU4x4610_TestComplete_Error.
            Dim oExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            oExp.ErrorNumber = enuExceptionNumber.AU4x4610_TestComplete_Error
            Trace.TraceError("Error : " & oExp.ToString)

            'Commentaire de traçage
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oExp

        End Try

        'Commentaire de traçage
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Traitements génraux
        Return MyBase.TestComplete()

    End Function

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base field pioPaths. CType throws InvalidCastException if that
    ''' field holds an object that cannot be converted to Component.Paths. Calls written as
    ''' Paths(Resources) apply the default member of Component.Paths to the resources.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

End Class
