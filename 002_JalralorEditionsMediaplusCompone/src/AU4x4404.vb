' Runs one Excel exercise through the plugin base's phases: PreInit checks Excel and saves the
' user's settings, Init copies the exercise workbook into the working folder and opens it,
' InitComplete saves it, PreTest runs an ordered chain of workbook checks, Test grades the data
' labels of the second series of the first chart on sheet 1, and TestComplete closes files and
' restores the settings. pioUserParameters carries the saved settings from PreInit to
' TestComplete. Init and PreTest must agree on the workbook location, because both build it from
' Paths(Resources) and the resource File_DestinationName_1. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with a number from
' enuExceptionNumber.
#Region "Imports"

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp


#End Region

''' <summary>
''' Each phase override returns a ReadyState. The first non-Ok state found ends the phase early and
''' goes back to the caller. When every step is Ok, the phase ends by calling the base
''' implementation of the same phase, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU4x4404
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Déclaration des variables"

    ''' <summary>
    ''' Holds the value returned by SaveParamUser in PreInit, which TestComplete passes back to
    ''' RestoreParamUser. If PreInit never reaches that call, it is still Nothing when TestComplete
    ''' uses it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Déclaration des propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and reads and writes the inherited pioPaths field directly. Calls
    ''' written as Paths(Resources) go through the default member of Component.Paths to get the
    ''' working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get

        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Déclaration des méthodes"
    ''' <summary>
    ''' The order matters: Excel is validated first, then the common folder tasks run, and only then
    ''' are the user settings saved into pioUserParameters.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Check if Excel is in a valid state to play the assigned unit

            Dim enuResult As Client.Plugin.Base.AssignedUnit.ReadyState = _
                        My.Component.PreInit.IsValidApplication(Resources)
            ' When IsValidApplication reports any non-Ok state, that state is returned as it is
            ' and no folder or settings work is done.
            If enuResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return enuResult
            End If

            'Clearing, creating and closing all specific the Jalralor folders of the computer
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Save the users parameters, set new ones and Close all files opened in Excel
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace of an exception that already carries its
            ' own error number.
            Throw
        Catch exp As Exception
            ' Any other failure is wrapped with the PreInit error number, written to the trace as
            ' an error, and then thrown. The trace end marker is written before each exit.
            Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            With GeneratedExp
                .ErrorNumber = enuExceptionNumber.AU4x4404_PreInit_Error
            End With
            Trace.TraceError("Error : " & GeneratedExp.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw GeneratedExp
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "PreInit")

        ' This point is reached only when every step succeeded, so the base PreInit decides the
        ' final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source exercise file into the working folder under its destination name, opens
    ''' that copy in Excel, and then runs the shared final tasks against the user's exercise folder
    ''' inside the personal folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim FilesList As FileInfos
        Dim FoldersInfo As FolderInfos
        Dim Workbook As Workbook = Nothing

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Create the work environment

            'Init the source and destination folder
            FoldersInfo = New FolderInfos
            With FoldersInfo
                .SourceFolder = Paths.SourceFilePath
                ' The destination folder comes from the Paths default member. PreTest later looks
                ' for the workbook in the same folder.
                .DestinationFolder = Paths(Resources)
            End With

            'Init the file source and the file destination to copy
            FilesList = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' A single source/destination name pair is queued, so FileCopy handles exactly one
            ' file for this exercise.
            FoldersInfo.FileInfosList.Add(FilesList)

            'Call the copy method
            FileSystem.FileCopy(FoldersInfo)

            ' The path opened is the destination folder combined with the destination file name,
            ' which matches the file that FileCopy just wrote.
            Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FoldersInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'To activate the opened document
            Workbook.Activate()

            'Hide the comment indicators
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            'Maximize the document
            If Not Workbook Is Nothing Then
                ' Activate ran just before this, so the active window is the window of the
                ' workbook opened here.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Final tasks : Save the users parameters, set new ones and Close all files opened in Excel
            'and reset the view comment, the Totals picture and the user Name 
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, _
                                      System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            With GeneratedExp
                .ErrorNumber = enuExceptionNumber.AU4x4404_Init_Error
            End With
            Trace.TraceError("Error : " & GeneratedExp.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw GeneratedExp
        Finally
            ' The Finally block drops the local references on every exit path, including the
            ' rethrow paths. The Excel workbook itself stays open for the later phases.
            Workbook = Nothing
            FilesList = Nothing
            FoldersInfo = Nothing
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whatever workbook is active once initialisation is finished, so the copy on disk
    ''' matches the state left by Init's final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The count check skips the save when no workbook is open, because ActiveWorkbook
            ' would have nothing to refer to in that case.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            With GeneratedExp
                .ErrorNumber = enuExceptionNumber.AU4x4404_InitComplete_Error
            End With
            Trace.TraceError("Error : " & GeneratedExp.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw GeneratedExp
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok. Each later
    ''' check assumes the earlier ones passed, for example that the workbook was found before its
    ''' sheets, comment and chart are inspected.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ActiveWorkbook As Workbook = Nothing
        Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Check if Excel is in a valid state to play the assigned unit
            currentState = My.Component.PreTest.CommonTasks(Resources)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check if Excel is in Edit Mode
            My.Component.ApplicationManager.Activate()
            ' Excel is activated just before this check, so the edit-mode check runs against the
            ' application the user is working in.
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check if the Workbook is open and set the Worbook object
            currentState = My.Component.PreTest.GetWorkBook(Resources, ActiveWorkbook, _
                                System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The expected full path is built the same way Init built it, and the later checks
            ' receive the ActiveWorkbook variable passed in here.
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check if the workbook is visible
            currentState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check if the workbook is active
            currentState = My.Component.PreTest.IsWorkBookActive(Resources, ActiveWorkbook)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check if the sheet number is ok
            currentState = My.Component.PreTest.IsSheetNumberOK(Resources, ActiveWorkbook)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check if the sheets name are ok
            currentState = My.Component.PreTest.IsSheetsNameOK(Resources, ActiveWorkbook, 0)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check for the comment in the first sheet - Cell I9
            currentState = My.Component.PreTest.IsCommentOK(Resources, ActiveWorkbook, 1, "I9")
            ' The comment check, the chart checks and Serie2OK all look at sheet index 1, which is
            ' the same sheet that Test grades.
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check the presence and the type of the chart
            currentState = My.Component.PreTest.IsChartOK(Resources, ActiveWorkbook, 1)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check the series number of the chart
            currentState = My.Component.PreTest.SeriesNb4OK(Resources, ActiveWorkbook, 1)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Check serie 2 of the chart
            currentState = Serie2OK(Resources, ActiveWorkbook, 1)
            ' Serie2OK comes last because it reads the values of series 2, which is only
            ' meaningful once the chart's presence, type and series count have been checked.
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'So, there are no error occurred when executing the PreTest method, we clean the method memory by release some variables

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                                                                 exp)
            With GeneratedExp
                .ErrorNumber = enuExceptionNumber.AU4x4404_PreTest_Error
            End With
            Trace.TraceError("Error : " & GeneratedExp.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw GeneratedExp
        Finally
            ' Only the local reference is released. The workbook stays open for Test.
            ActiveWorkbook = Nothing
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the exercise by the data labels of series 2 of the first chart on sheet 1. With no
    ''' series-level labels, a label on point 1 or point 2 gives response C and no such label gives
    ''' response A. Series labels not centred give response B. Centred series labels score 100.
    ''' Every graded outcome returns Ok, so a wrong answer is reported through result and not
    ''' through the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkbook As Workbook = Nothing
        Dim oWorksheet As Worksheet = Nothing
        Dim oChartObjects As ChartObjects = Nothing
        Dim oChart As Chart = Nothing
        Dim oSeries As Series = Nothing
        Dim oPoints As Points = Nothing

        ' The caller's result is replaced before any check, so an exception thrown below leaves a
        ' fresh, empty Result in the caller's variable.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The workbook is read before the Try. If no workbook is active, the access to Sheets
        ' fails inside the Try and is wrapped as a Test error.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Check for the deletion of totals
            oWorksheet = oWorkbook.Sheets(1)
            oChartObjects = oWorksheet.ChartObjects
            ' Only the first chart object on the sheet is graded. PreTest's IsChartOK and
            ' SeriesNb4OK run before this on the same sheet.
            oChart = CType(oChartObjects.Item(1), ChartObject).Chart
            oSeries = oChart.SeriesCollection(2)
            ' HasDataLabels covers labels applied to the whole series. Labels set on single points
            ' are checked separately in the branch below.
            If oSeries.HasDataLabels = False Then
                oPoints = oSeries.Points
                ' Or does not short-circuit, so Item(1) and Item(2) are both read. The series
                ' therefore needs at least two points, which Serie2OK required by reading two
                ' values in PreTest.
                If oPoints.Item(1).HasDataLabel Or oPoints.Item(2).HasDataLabel Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                ' Series-level labels count as correct only in the centre position. Any other
                ' position scores 0 with response B.
                If CType(oSeries.DataLabels, DataLabels).Position <> XlDataLabelPosition.xlLabelPositionCenter Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' Reached only when the series has labels placed in the centre. The early returns
            ' above still run the Finally block that clears the references.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            With GeneratedExp
                .ErrorNumber = enuExceptionNumber.AU4x4404_Test_Error
            End With
            Trace.TraceError("Error : " & GeneratedExp.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw GeneratedExp
        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oSeries = Nothing
            oPoints = Nothing
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The Ok state is built here directly instead of calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tears the exercise down in a fixed order: common checks, an edit-mode check, closing the
    ''' working file, closing the other files, restoring the user's settings, and finally closing
    ''' the files in the Jalralor folders. Any non-Ok state from the checked steps ends the sequence
    ''' early.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Check for the Workbooks opened
            Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only an Error state triggers closing the files in the Jalralor folders. If that
                ' cleanup also fails, its state replaces the original one. Any other non-Ok state
                ' is returned without cleanup.
                If currentState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim finalState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If finalState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return finalState
                    End If
                End If
                ' When the folder cleanup succeeds, or is not attempted, the original state from
                ' CommonTasks is the one returned.
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'Check if Excel is in Edit Mode
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            ' Excel in edit mode stops the teardown here, before any file is closed or any setting
            ' is restored.
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close all opened files
            currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The state returned by CloseWorkingFile is not checked, so only CloseOtherFiles can
            ' stop the sequence at this point. In that case the user's settings have not yet been
            ' restored.
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'Reset the user parameter
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Close all files opened in the specific Jalralor environments
            currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The folder cleanup runs after RestoreParamUser, so a failure here is reported after
            ' the settings have already been put back.
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

        Catch exp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            With GeneratedExp
                .ErrorNumber = enuExceptionNumber.AU4x4404_TestComplete_Error
            End With
            Trace.TraceError("Error : " & GeneratedExp.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw GeneratedExp
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Autres méthodes"
    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning message when the first two values of the
    ''' given series are missing, unreadable or zero, and Ok otherwise. Example: values {10, 15}
    ''' give Ok, while {0, 15} or a series with only one value give the General_Message_D dialog.
    ''' </summary>
    Private Function Serie2OK(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As Workbook, ByVal NumSheet As Integer) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorksheet As Worksheet = Nothing
        Dim oChartObjects As ChartObjects = Nothing
        Dim oChart As Chart = Nothing
        Dim oSerie As Series = Nothing
        ' The message content travels inside the returned ReadyState. This method only fills it in
        ' and leaves the display to the caller.
        Dim MsgBox As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Dim Serie2Val1 As String = ""
        Dim Serie2Val2 As String = ""

        'Display name of current function in the trace file
        DebutTrace(Me.GetType.ToString, "Serie2OK")

        ' The outer Try/Finally clears the COM references on every exit, including the early
        ' dialog returns and the rethrows from the inner handlers.
        Try
            Try
                'Check for the series 2 of the chart
                oWorksheet = oWorkbook.Sheets(NumSheet)
                oChartObjects = oWorksheet.ChartObjects()
                oChart = CType(oChartObjects.Item(1), ChartObject).Chart
                oSerie = oChart.SeriesCollection(2)
                Try
                    ' Values gives an array with indexes starting at 1, so GetValue(1) and
                    ' GetValue(2) are the first two points. A missing array, a missing value, or
                    ' fewer than two elements throws here, and the bare Catch below turns that
                    ' into the dialog state.
                    Serie2Val1 = CType(oSerie.Values, Array).GetValue(1).ToString
                    Serie2Val2 = CType(oSerie.Values, Array).GetValue(2).ToString
                Catch
                    With MsgBox
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    FinTrace(Me.GetType.ToString, "Serie2OK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBox)
                End Try

                ' The text is converted back to Integer for the zero test. Text that cannot be
                ' converted throws, which is not handled by the bare inner Catch and goes to the
                ' outer handler, where it is wrapped as a Serie2OK error.
                If CType(Serie2Val1, Integer) = 0 Or CType(Serie2Val2, Integer) = 0 Then
                    With MsgBox
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    FinTrace(Me.GetType.ToString, "Serie2OK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBox)
                End If
            Catch exp As WindowsApplicationException
                FinTrace(Me.GetType.ToString, "Serie2OK")
                Throw
            Catch exp As Exception
                ' Failures outside the value read are wrapped with the Serie2OK number, for
                ' example a sheet with no chart object or a chart with fewer than two series.
                Dim GeneratedExp As New WindowsApplicationException("Une erreur est survenue durant la vérification de la série 2 du graphique dans le point : " & Me.GetType.ToString, exp)
                With GeneratedExp
                    .ErrorNumber = enuExceptionNumber.AU4x4404_Serie2OK_Error
                End With
                Trace.TraceError("Error : " & GeneratedExp.ToString)
                FinTrace(Me.GetType.ToString, "Serie2OK")
                Throw GeneratedExp
            End Try

        Finally
            ' Only the references are released. The workbook, sheet and chart stay as the user
            ' left them.
            oWorksheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oSerie = Nothing
        End Try

        'Display name of current function in the trace file
        FinTrace(Me.GetType.ToString, "Serie2OK", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

    ''' <summary>
    ''' Each value is set on the wrapper exception by the generic catch of the method whose name it
    ''' carries, so the number tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4404_PreInit_Error = 2005228
        AU4x4404_Init_Error = 2005229
        AU4x4404_InitComplete_Error = 2005230
        AU4x4404_PreTest_Error = 2005231
        AU4x4404_Test_Error = 2005232
        AU4x4404_TestComplete_Error = 2005233
        AU4x4404_Serie2OK_Error = 2005234
    End Enum

End Class
