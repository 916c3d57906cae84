' Runs one graded Excel exercise through the base manager's lifecycle phases. PreInit validates
' the application and records the user's settings, Init copies the exercise workbook into the
' working folder and opens it, and InitComplete saves it. PreTest runs a fixed chain of checks on
' that workbook and returns the first non-Ok ready state. Test grades the first table on the first
' sheet by two of its style options. TestComplete closes files and restores the settings captured
' in PreInit, so PreInit must have run first. Errors inside each phase's Try block are wrapped
' with that phase's number, and all phases except Test finish by returning the base
' implementation's result.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports OInterop = Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal

Friend Class AU4x4602
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumeration"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase. Only the first value is
    ''' explicit and the rest follow in steps of one, so AU4x4602_Init_Error is 2005433 and
    ''' AU4x4602_TestComplete_Error is 2005437; inserting or reordering members shifts every later
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4602_PreInit_Error = 2005432
        AU4x4602_Init_Error
        AU4x4602_InitComplete_Error
        AU4x4602_PreTest_Error
        AU4x4602_Test_Error
        AU4x4602_TestComplete_Error
    End Enum
#End Region

#Region "Attributes"
    ''' <summary>
    ''' User settings captured by PreInit and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early or threw.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Wraps pioPaths; SourceFilePath, PersonalFolder, TemplateFolder and the indexed form
    ''' Paths(Resources), used here as the working folder, are all read through it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns the validity check's non-Ok state at once, skipping CommonTasks and the parameter
    ''' save; otherwise the result is whatever the base PreInit returns.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim objReadyState As ReadyState
        Try
            'Stop if the application is not valid.

            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return objReadyState
            End If

            'Common tasks for the application process.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Save the User Parameters.

            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            ' Already-wrapped errors pass through unchanged so their own error number survives;
            ' the trace is closed first so every DebutTrace gets a matching FinTrace.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw

        Catch ex As Exception
            ' Any other error is wrapped with this class name and the PreInit number 2005432,
            ' logged, then rethrown.
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x4602_PreInit_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw NewEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from SourceFilePath into the working folder under
    ''' File_DestinationName_1, then opens that copy in the shared Excel instance. PreTest later
    ''' looks for the workbook at the same combined path.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            'Copy the file and open it.

            objFolderInfos = New FolderInfos() : With objFolderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                ' PreTest and TestComplete build their paths from this same Paths(Resources)
                ' expression, so the opened copy and the checked file stay in one folder.
                .DestinationFolder = Me.Paths(Me.Resources)
            End With
            ' Only the first source/destination name pair is queued, so exactly one file is
            ' copied.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' GetFullPath turns the combined folder and file name into an absolute path before
            ' Excel opens it.
            objWorkBook = ApplicationManager.Application.Workbooks.Open( _
                                 System.IO.Path.GetFullPath(IO.Path.Combine(objFolderInfos.DestinationFolder, _
                                        Resources.GetStringValue("File_DestinationName_1"))))

            objWorkBook.Activate()

            ' Hides comment indicators for the whole Excel application, not just this workbook;
            ' PreTest later checks a comment at D90.
            ApplicationManager.Application.DisplayCommentIndicator = _
                OInterop.Excel.XlCommentDisplayMode.xlNoIndicator
            If (objWorkBook Is Nothing = False) Then
                ApplicationManager.Application.ActiveWindow.WindowState = OInterop.Excel.XlWindowState.xlMaximized
            End If

            'Final tasks .
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            ' The Finally below still runs on both rethrow paths, clearing the local references.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x4602_Init_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw NewEx
        Finally
            ' Only local references are cleared; the workbook itself stays open in Excel for the
            ' user.
            objWorkBook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Saves whichever workbook is active, which after Init is the opened copy. With no workbooks
    ''' open nothing is saved and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Save the file.
            If (ApplicationManager.Application.Workbooks.Count > 0  _
            ) Then
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x4602_InitComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw NewEx
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Each check runs only if every earlier one returned Ok, and the first non-Ok state is
    ''' returned unchanged. objWorkBook is passed to GetWorkBook and then to every later check that
    ''' takes a workbook, so that call must stay ahead of them.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim objReadyState As ReadyState
        Dim objWorkBook As OInterop.Excel.Workbook = Nothing
        Try

            'Verify documents are closed.

            objReadyState = My.Component.PreTest.CommonTasks(Resources) : If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            'Focus on the good application.
            ApplicationManager.Activate()

            ' Verify if all documents are in edit mode.

            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources) : If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            'Verify the file.
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkBook, _
                            System.IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), _
                                        Me.Resources.GetStringValue("File_DestinationName_1"))))

            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            'IsWorkBookHideOK
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If
            'Verify the workbook is active.

            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkBook)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            'Verify the number of sheets in the file.

            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkBook)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            ' Verify if sheets name are Ok.
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkBook, 0)

            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            ' The workbook is passed with 1 and the cell address D90, the cell whose comment
            ' display Init altered.
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, 1, "D90")

            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

            ' Sheets(1) is the first sheet because Excel collections start at 1; Test reads
            ' ListObjects(1) from this same sheet.
            objReadyState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, CType(objWorkBook.Sheets(1), OInterop.Excel.Worksheet))
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x4602_PreTest_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw NewEx
        Finally
            objWorkBook = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Grades two options of the first table in order. Last column off gives score 0 with
    ''' Html_Response_A, then row stripes on gives score 0 with Html_Response_B. Only last column on
    ''' with row stripes off scores 100 with HtmlWellDone. Failing grades still return Ok, because
    ''' the grade lives in result, not in the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim objWorkBook As OInterop.Excel.Workbook = Nothing
        Dim objListObject As OInterop.Excel.ListObject = Nothing
        Dim objWorksheet As OInterop.Excel.Worksheet = Nothing
        ' result is replaced on every call, so any Result the caller passed in is discarded.
        result = New Result()

        ' These lookups sit before DebutTrace and the Try block, so an exception from them reaches
        ' the caller without being wrapped or traced.
        objWorkBook = ApplicationManager.Application.ActiveWorkbook

        objWorksheet = CType(objWorkBook.Sheets(1), OInterop.Excel.Worksheet)

        'Get List Objects.
        objListObject = objWorksheet.ListObjects(1)

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'ShowTableStyleLastColumn = false
            If (objListObject.ShowTableStyleLastColumn = False) Then
                ' Example: with the last column off and row stripes on, the score is 0 with
                ' Response A, because this check runs first and returns.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'ShowTableStyleRowStripes = True
            If (objListObject.ShowTableStyleRowStripes = True) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
                'All Ok conclusion.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            Catch ex As WindowsApplicationException
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw
            Catch ex As Exception
                Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
                NewEx.ErrorNumber = enuExceptionNumber.AU4x4602_Test_Error
                Trace.TraceError("Error : " & NewEx.ToString)
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw NewEx
            Finally
                objWorkBook = Nothing
                objWorksheet = Nothing
                objListObject = Nothing
            End Try
            ' The Ok tag marks the full-score path in the trace; early returns tag their response
            ' key instead.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' When CommonTasks reports None, the working and template folders are still closed before None
    ''' is returned; any other non-Ok state returns at once without closing anything. On Ok the
    ''' phase checks edit mode, closes the working file, closes other files, restores the saved
    ''' settings and closes what remains in the folders, stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim objReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                If (objReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    ' A failure while closing takes precedence and is returned instead of the None
                    ' state.
                    Dim objReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (objReadyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return objReadyStateClose
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return objReadyState
            End If

            ' Reuses PreTest's edit-mode check; a non-Ok result returns before any file is closed
            ' or any setting restored.
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return objReadyState
            End If

            '1]Close the working file.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '2]Close other files.
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return objReadyState
            End If


            'Restore the state of the user configuration.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)


            '3]Close all files in Jalralor folders.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw
        Catch ex As Exception
            ' Any other error is wrapped with the TestComplete number 2005437.
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x4602_TestComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw NewEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
