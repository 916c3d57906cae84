' Runs one Excel exercise through the plugin's fixed sequence of phases. PreInit checks the host
' application and saves the user's settings. Init copies a prepared workbook into a working
' folder, opens it and sets up the window. InitComplete saves it. PreTest runs a chain of checks
' on the open workbook, and Test scores whether a named shape on the first sheet has the expected
' arrow form. TestComplete closes the files and restores the settings that PreInit saved, so the
' two phases share the pioUserParameters field.
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
''' <summary>
''' Each overridden phase calls its MyBase counterpart only after all of its own steps have passed.
''' A non-Ok ReadyState from any helper is returned directly, so the base phase is skipped in that
''' case.
''' </summary>
Friend Class AU4x4418
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Assigned only in PreInit from SaveParamUser and read only in TestComplete, which hands it to
    ''' RestoreParamUser. If PreInit returned early or threw, it is still Nothing when TestComplete
    ''' runs.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Supplies the ErrorNumber for exceptions that a phase wraps itself, one value per phase, from
    ''' 2005323 for PreInit to 2005328 for TestComplete. A WindowsApplicationException raised inside
    ''' a phase is rethrown unchanged, so it keeps whatever number it already had.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4418_PreInit_Error = 2005323
        AU4x4418_Init_Error = 2005324
        AU4x4418_InitComplete_Error = 2005325
        AU4x4418_PreTest_Error = 2005326
        AU4x4418_Test_Error = 2005327
        AU4x4418_TestComplete_Error = 2005328
        
    End Enum

    '****************************************************************************************************
    ' Guid
    '****************************************************************************************************

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed as the Excel component's Paths so that the phases can reach SourceFilePath,
    ''' PersonalFolder and TemplateFolder; it only reads and writes pioPaths.
    ''' </summary>
    Protected Overloads Property Paths() As Components.Office.V2007.Excel.Component.Paths
        Get

            Return Me.pioPaths
        End Get
        Set(ByVal value As Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            Dim _PreInit_ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' This is the first gate: a non-Ok result from IsValidApplication is returned as is.
            ' In that case CommonTasks does not run, and no user parameters are saved.
            _PreInit_ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If _PreInit_ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _PreInit_ReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The returned parameters are taken from the source file path and kept until
            ' TestComplete restores them.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch WinAppExcep As WindowsApplicationException
            ' Rethrown with a bare Throw so the original ErrorNumber and stack trace survive; only
            ' the exit trace is written.
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch exp As System.Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged
            ' through Trace.TraceError, and then thrown in place of the original, which becomes
            ' the inner exception.
            Dim winAppExep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, exp)
            winAppExep.ErrorNumber = CInt(enuExceptionNumber.AU4x4418_PreInit_Error)
            Trace.TraceError("Error : " + winAppExep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw winAppExep

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        
        Dim FilesInfos As Client.Plugin.Base.Component.FileInfos
        Dim FoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim IOExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try

            ' The source folder is the component's source path, and the destination folder is
            ' resolved from the resources. The file copy, the later Open and PreTest all rely on
            ' the same destination.
            FoldersInfos = New Client.Plugin.Base.Component.FolderInfos

            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' A single source and destination file-name pair, both taken from resources.
            ' File_DestinationName_1 is reused below to open the copy and in PreTest to find it
            ' again.
            FilesInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FilesInfos)

            ' The copy must happen before Open, because the workbook that is opened is the copy in
            ' the destination folder, not the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)

            ' GetFullPath over Combine gives an absolute path. For example, a destination folder
            ' of D:\work and a name of book.xlsx open D:\work\book.xlsx.
            IOExcelWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Activating first makes the workbook active, so the maximize below applies to its
            ' window.
            IOExcelWorkbook.Activate()
            ' This is an Excel application setting rather than a workbook setting, so comment
            ' indicators are hidden for every workbook open in that instance.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not IOExcelWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks gets the resources, the source path and the absolute path of the exercise
            ' folder inside the personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, MyBase.Resources.JalralorExerciseFolder)))

        Catch WinAppExcep As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch exp As System.Exception
            Dim winAppExep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, exp)
            winAppExep.ErrorNumber = CInt(enuExceptionNumber.AU4x4418_Init_Error)
            Trace.TraceError("Error : " + winAppExep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw winAppExep

        Finally
            ' Runs on every exit path and only drops the local references. The workbook itself
            ' stays open in Excel for the later phases.
            IOExcelWorkbook = Nothing
            FilesInfos = Nothing
            FoldersInfos = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            ' Save is skipped when no workbook is open, because ActiveWorkbook would then be
            ' Nothing. Whichever workbook is active is the one that gets saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch WinAppExcep As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch exp As System.Exception
            ' The message text matches Init's, but the InitComplete number tells the two failures
            ' apart.
            Dim winAppExep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, exp)
            winAppExep.ErrorNumber = CInt(enuExceptionNumber.AU4x4418_InitComplete_Error)
            Trace.TraceError("Error : " + winAppExep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw winAppExep

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim IOExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            ' The checks below run in a fixed order, and the first one that is not Ok is returned,
            ' so no later check runs. Reordering them changes which message the user gets when
            ' several conditions fail at once.
            _ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' The Excel application is activated before the edit-mode check and the workbook
            ' lookups that follow.
            My.Component.ApplicationManager.Activate()

            _ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' The path is built exactly as in Init, so this looks for the copy that Init opened.
            ' The same IOExcelWorkbook variable given here is the one passed to every later check.
            _ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, IOExcelWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' This check is given only the destination file name, not the workbook variable.
            _ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, IOExcelWorkbook)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, IOExcelWorkbook)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' Sheet names are checked with the argument 0. The comment and text-box checks below
            ' both use sheet index 1, and the comment check targets cell I9.
            _ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, IOExcelWorkbook, 0)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, IOExcelWorkbook, 1, "I9")
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            _ReadyState = My.Component.PreTest.IsTextBoxOK(Me.Resources, IOExcelWorkbook, 1)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

        Catch WinAppExcep As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch exp As System.Exception
            Dim winAppExep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, exp)
            winAppExep.ErrorNumber = CInt(enuExceptionNumber.AU4x4418_PreTest_Error)
            Trace.TraceError("Error : " + winAppExep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw winAppExep

        Finally
            ' Only the local reference is cleared; the workbook stays open for Test.
            IOExcelWorkbook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim IOExcelWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim Shape As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim IOExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' A fresh Result is given to the caller before anything else, so even a failing Test
        ' leaves a new Result in the ByRef argument.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This read happens before the Try, so a failure here escapes without the Test error
        ' number.
        IOExcelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try


            ' Interop sheet indexes are 1-based, so this is the first sheet in the workbook.
            IOExcelWorksheet = IOExcelWorkbook.Sheets(1)

            ' The shape is found by the name held in the Var_NameTextBox resource. If no shape has
            ' that name, Item throws, and the exception is wrapped as a Test error.
            Shape = IOExcelWorksheet.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))
            ' Only the AutoShapeType is compared. A wrong shape scores 0 with the Html_Response_A
            ' message but still returns an Ok ReadyState, because a wrong answer is a result, not
            ' a failure.
            If Shape.AutoShapeType <> MsoAutoShapeType.msoShapeNotchedRightArrow Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), System.Reflection.MethodBase.GetCurrentMethod.Name, "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 with the well-done message, or 0 from the branch
            ' above.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch WinAppExcep As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch exp As System.Exception
            Dim winAppExep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, exp)
            winAppExep.ErrorNumber = CInt(enuExceptionNumber.AU4x4418_Test_Error)
            Trace.TraceError("Error : " + winAppExep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw winAppExep

        Finally
            IOExcelWorkbook = Nothing
            IOExcelWorksheet = Nothing
            Shape = Nothing

        End Try
        ' Test returns its own Ok state and, unlike the other phases, never calls MyBase.
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            Dim _ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok result ends the phase. When the state is None, the files in the working and
            ' template folders are also closed. A failure of that closing step takes priority, and
            ' otherwise the None state is returned.
            _ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If _ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim _ReadyState_bis As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If _ReadyState_bis.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                        Return _ReadyState_bis
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' This reuses the PreTest edit-mode check. If it fails, the phase returns before any
            ' file is closed or any setting restored.
            _ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' The return value of CloseWorkingFile is not checked, so this step never stops the
            ' sequence.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            _ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

            ' Restores the parameters captured in PreInit, using the same source path. It runs
            ' after the working and other files have been closed.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' This is the last step: all files in the working and template folders are closed. A
            ' non-Ok result is returned in place of the base phase.
            _ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If _ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return _ReadyState
            End If

        Catch WinAppExcep As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch exp As System.Exception
            Dim winAppExep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, exp)
            winAppExep.ErrorNumber = CInt(enuExceptionNumber.AU4x4418_TestComplete_Error)
            Trace.TraceError("Error : " + winAppExep.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw winAppExep
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.TestComplete()
    End Function

End Class
