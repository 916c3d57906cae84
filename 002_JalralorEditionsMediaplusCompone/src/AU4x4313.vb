' Scores one Excel exercise in which the learner sets page breaks on a copy of a workbook. The
' class follows the base manager's lifecycle: PreInit checks the machine and saves the user's
' Excel settings, Init copies the exercise file and opens it, InitComplete saves it, PreTest
' checks the workbook's state, Test scores the first sheet's page breaks, and TestComplete closes
' files and restores the saved settings. The settings captured in PreInit stay in a field until
' TestComplete hands them back. Each phase wraps unexpected exceptions in a
' WindowsApplicationException carrying its own number from the enum, while
' WindowsApplicationExceptions pass through unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Mpp = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports A = Microsoft.Office.Interop.Excel
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters.Excel
Imports WA = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel

Friend Class AU4x4313
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Constants"
    ''' <summary>
    ''' Gives each lifecycle method its own error number, so a traced or rethrown wrapper shows
    ''' which phase failed. Adding a phase means adding a value here and using it in that phase's
    ''' catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU4x4313_PreInit_Error = 2005192
        AU4x4313_Init_Error = 2005193
        AU4x4313_InitComplete_Error = 2005194
        AU4x4313_PreTest_Error = 2005195
        AU4x4313_Test_Error = 2005196
        AU4x4313_TestComplete_Error = 2005197
        AU4x4313_CountVBreaksManual_Error = 2005198
    End Enum
#End Region

#Region "Variables privées"
    ''' <summary>
    ''' Filled by PreInit and read only by TestComplete, which passes it back to RestoreParamUser.
    ''' If PreInit returns early or throws before SaveParamUser, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Excel component's Mpp.Paths type. The getter casts
    ''' the inherited pioPaths field, so the base field must hold an Mpp.Paths instance or the cast
    ''' throws.
    ''' </summary>
    Protected Shadows Property Paths() As Mpp.Paths
        Get
            Return CType(pioPaths, Mpp.Paths)
        End Get
        Set(ByVal value As Mpp.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PréTraitement"
    ''' <summary>
    ''' Runs the machine checks before anything is opened. It returns the first non-Ok ReadyState as
    ''' is, and only on success calls the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As ReadyState
            'vérification des prérequis machine
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A failed check returns before CommonTasks and SaveParamUser, so no user settings are
            ' captured in that case.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Saves the user's parameters here, before Init opens the exercise file, so that
            ' TestComplete can restore them.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_PreInit_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEWAE
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Traitement"
    ''' <summary>
    ''' Copies the exercise's source file into the destination folder given by Paths(Resources) and
    ''' opens that copy in Excel, so the learner never edits the original.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWkb As A.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The source and destination file names come from resources. The same
            ' File_DestinationName_1 key is used again below, in PreTest and in the workbook path,
            ' so all these places must agree.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Workbooks.Open, which opens the destination path built
            ' from the same folder and file name.
            FileSystem.FileCopy(oFolderInfos)
            oWkb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            oWkb.Activate()
            ' Hides comment indicators for the whole Excel application, not only this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = A.XlCommentDisplayMode.xlNoIndicator
            If oWkb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = A.XlWindowState.xlMaximized
            End If
            ' Runs the shared closing steps for Init, with the source path and the exercise folder
            ' under the personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_Init_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEWAE
        Finally
            ' Clearing the locals in Finally drops the references whether Init succeeds or throws.
            oWkb = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active workbook so the prepared copy is on disk before the learner works on it.
    ''' When no workbook is open, the Count guard skips the save.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_InitComplete_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEWAE
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "responseEvaluation"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok ReadyState, so Test only runs
    ''' when all of them pass. The later checks need the workbook that GetWorkBook resolves.
    ''' </summary>
    Public Overrides Function PreTest() As [ReadyState]
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWkb As A.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Brings Excel forward before the edit-mode check and the workbook lookups that
            ' follow.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' Looks up the exercise workbook by the full path of the copy made in Init and passes
            ' oWkb to it. The later checks use the same oWkb.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWkb, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWkb)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWkb)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Checks the sheet names, passing 0 as an argument.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWkb, 0)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Checks the comment on cell N22 of sheet 1, the sheet that Test scores.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWkb, 1, "N22")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_PreTest_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEWAE
        Finally
            oWkb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the first sheet of the active workbook. Each failed rule sets score E0 and a message
    ''' key, and still returns ReadyState Ok. The ReadyState only says the test ran, and the pass or
    ''' fail result travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oWkb As A.Workbook = Nothing
        Dim oSheet As A.Worksheet = Nothing
        Dim iCount As Integer = 0
        result = New Result()
        ' Test reads ActiveWorkbook rather than looking the file up by path, so it relies on
        ' PreTest having checked that the exercise workbook is the active one.
        oWkb = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            oSheet = oWkb.Sheets(1)
            ' The first rule: the active window must be in Page Break Preview, or the answer is E
            ' whatever breaks exist.
            If Not My.Component.ApplicationManager.Application.ActiveWindow.View = A.XlWindowView.xlPageBreakPreview Then
                result.Score = enuScores.E0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Any horizontal page break fails with answer C. This is checked before vertical
            ' breaks are counted.
            If oSheet.HPageBreaks.Count <> 0 Then
                result.Score = enuScores.E0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Only manual vertical breaks count, so automatic breaks that Excel adds for the paper
            ' size do not change the result.
            iCount = CountVBreaksManual(oSheet)
            If iCount = 0 Then
                result.Score = enuScores.E0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Exactly one manual vertical break is allowed. Zero gives A and two or more give D.
            If iCount > 1 Then
                result.Score = enuScores.E0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' The single break must sit on the thirteenth column (M). For example, one manual
            ' break placed before column 10 gives iCount = 1, so it passes the D check, but column
            ' 13's PageBreak is not manual, so the answer is B.
            If CType(oSheet.Columns.Item(13), A.Range).PageBreak <> A.XlPageBreak.xlPageBreakManual Then
                result.Score = enuScores.E0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all five rules pass.
            result.Score = enuScores.E100
            result.Message = Resources.HtmlWellDone
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_Test_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oEWAE
        Finally
            oWkb = Nothing
            oSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Evalutation Complete"
    ''' <summary>
    ''' Cleans up after the test: shared checks, closing the working and other files, restoring user
    ''' settings, and closing everything left in the exercise folders. The first non-Ok state stops
    ''' the sequence.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A state of None still triggers the folder cleanup before returning. If that
                ' cleanup fails, its state is returned instead of None. Any other non-Ok state is
                ' returned without cleanup.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ors As ReadyState
                    ors = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ors.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ors
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Closes the working file identified by 1 without checking a result, before the other
            ' files are closed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Restores the settings saved in PreInit. This happens before the final folder sweep,
            ' which closes whatever is still open in the destination and template folders.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_TestComplete_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEWAE
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Tools"
    ''' <summary>
    ''' Walks the sheet's VPageBreaks collection with 1-based indexes and counts only the breaks
    ''' whose Type is manual. A sheet with no vertical breaks returns 0, because the loop body never
    ''' runs.
    ''' </summary>
    Private Function CountVBreaksManual(ByVal oSheet As A.Worksheet) As Integer
        Dim oVBreak As A.VPageBreak = Nothing
        Dim iCount As Integer = 0
        TraceHelp.DebutTrace(Me.GetType().ToString(), "CountVBreaksManual")
        Try
            For i As Integer = 1 To oSheet.VPageBreaks.Count
                ' The collection's Count is read once, when the loop starts.
                oVBreak = oSheet.VPageBreaks(i)
                If oVBreak.Type = A.XlPageBreak.xlPageBreakManual Then
                    iCount = iCount + 1
                End If
            Next
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "CountVBreaksManual")
            Throw
        Catch oEx As Exception
            Dim oEWAE As WindowsApplicationException = New WindowsApplicationException( _
             "Une erreur est survenue durant la vérification de la fonction GroupRow du point : " & Me.GetType().ToString(), oEx)
            oEWAE.ErrorNumber = enuExceptionNumber.AU4x4313_CountVBreaksManual_Error
            Trace.TraceError("Error : " & CType(oEWAE, BaseException).ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "CountVBreaksManual")
            Throw oEWAE
        Finally
            oVBreak = Nothing
        End Try
        ' The count is written into the closing trace, so logs show which answer branch Test took.
        TraceHelp.FinTrace(Me.GetType().ToString(), "CountVBreaksManual", "iCount" & iCount.ToString())
        Return iCount
    End Function
#End Region

#Region "Faire tourner le test"

#End Region

End Class
