' An Excel exercise unit that runs through ordered phases: it checks the environment, copies a
' source workbook into a working folder and opens it, then saves it. Before grading, it runs a
' chain of workbook checks. It grades by reading the page orientation of the first chart on the
' first sheet, then closes files and restores the user's settings. The only state shared across
' phases is pioUserParameters: it is captured in PreInit and handed back in TestComplete, so
' PreInit must succeed before TestComplete can restore anything. Every phase keeps an existing
' WindowsApplicationException as it is and wraps any other exception with that phase's error
' number.
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin


Friend Class AU4x4412
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each phase has its own error number, which is stored in ErrorNumber on the wrapping
    ''' exception so a caller can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4412_PreInit_Error = 2005290
        AU4x4412_Init_Error = 2005291
        AU4x4412_InitComplete_Error = 2005292
        AU4x4412_PreTest_Error = 2005293
        AU4x4412_Test_Error = 2005294
        AU4x4412_TestComplete_Error = 2005295
    End Enum

#Region "variables globales"

    ''' <summary>
    ''' Set only at the end of a successful PreInit and passed to RestoreParamUser in TestComplete;
    ''' it stays Nothing if PreInit returned early or threw.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "registre"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Shadows the base Paths and exposes the base field pioPaths typed as Component.Paths; the
    ''' CType throws InvalidCastException if the base field holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#Region "Evenements de la TU"
    ''' <summary>
    ''' Each check returns early with its own non-Ok state and skips MyBase.PreInit, so the base
    ''' phase runs only when the application and printer checks pass and the parameters have been
    ''' saved.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pioReadyState As Base.AssignedUnit.ReadyState
            pioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If
            ' Runs only after the application is known to be valid, and before the printer check.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            pioReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If
            ' Saved last, so the parameters are captured only once both checks have returned Ok.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch pioAppException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pioException As Exception
            ' Any other exception is wrapped together with this phase's number and logged through
            ' Trace before being thrown.
            Dim pioAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioAppException.ErrorNumber = enuExceptionNumber.AU4x4412_PreInit_Error
            Trace.TraceError("Error : " & pioAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioAppException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the destination folder under its destination name, opens that
    ''' copy, hides comment indicators and maximizes the window, then runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can reach the workbook reference whether
        ' Open succeeded or not.
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            Dim pioFolderInfos As New Base.Component.FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)
            Dim FileInfos As New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(FileInfos)
            Base.Component.FileSystem.FileCopy(pioFolderInfos)
            ' Opens the copy made by FileCopy, not the source, using the same destination folder
            ' and File_DestinationName_1 resource as the FileInfos entry above.
            pioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            pioWorkBook.Activate()
            ' Masquage des commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not pioWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            ' The exercise folder is resolved under the personal folder and passed with the source
            ' path.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch pioMSAppException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pioException As Exception
            Dim pioAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioAppException.ErrorNumber = enuExceptionNumber.AU4x4412_Init_Error
            Trace.TraceError("Error : " & pioAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioAppException
        Finally
            ' Runs on success and on failure, so the local workbook reference is handed to
            ' CleanObjects in either case.
            Me.CleanObjects(pioWorkBook)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whichever workbook is active. The Count guard skips the save when no workbook is open,
    ''' because ActiveWorkbook would then have nothing to return.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Sauvegarde
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch pioAppException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pioException As Exception
            ' The message text matches Init's, so only AU4x4412_InitComplete_Error tells the two
            ' phases apart.
            Dim pioAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioAppException.ErrorNumber = enuExceptionNumber.AU4x4412_InitComplete_Error
            Trace.TraceError("Error : " & pioAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioAppException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first non-Ok state is returned at once, so later
    ''' checks are skipped and MyBase.PreTest is reached only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioReadyState As New Base.AssignedUnit.ReadyState
        Try
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            ' Activation du Excel
            My.Component.ApplicationManager.Activate()
            ' Excel is activated before the edit-mode check, and the workbook is located only
            ' after that check passes.
            pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If


            ' Ouverture du classeur
            pioReadyState = My.Component.PreTest.GetWorkBook(Resources, pioWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState

            End If

            pioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The sheet-name, comment, chart and series checks each receive this workbook with the
            ' arguments shown; the comment check is given the cell address "I9".
            pioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, pioWorkBook, 0)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioWorkBook, 1, "I9")
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.IsChartOK(Resources, pioWorkBook, 1)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            pioReadyState = My.Component.PreTest.SeriesNb5OK(Resources, pioWorkBook, 1)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch pioMSAppException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pioException As Exception
            Dim pioAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioException)
            pioAppException.ErrorNumber = enuExceptionNumber.AU4x4412_PreTest_Error
            Trace.TraceError("Error : " & pioAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioAppException
        Finally
            ' Releases the workbook reference on every exit path, including the early returns
            ' inside the Try.
            Me.CleanObjects(pioWorkBook)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The grade lives in the Score of result, not in the returned state. Both outcomes return Ok;
    ''' for example, a portrait chart gives Score 0 with the Html_Response_A message, and a
    ''' landscape chart gives Score 100 with the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim pioXlPageOrientation As Microsoft.Office.Interop.Excel.XlPageOrientation
        Dim pochCharts As Microsoft.Office.Interop.Excel.ChartObjects
        Dim poSelection As Object
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        pochCharts = Nothing
        poSelection = Nothing
        ' result is created before the Try, so the caller's reference is replaced even if grading
        ' then throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Reads the workbook that is active when Test is called, outside the Try, so a failure
        ' here is not wrapped with the Test error number.
        pioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            pioWorkSheet = CType(pioWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Passing Missing.Value asks for the whole ChartObjects collection of the sheet.
            ' Item(1) is the first chart, because Excel collections start at 1. If the sheet has
            ' no chart, the exception is wrapped as AU4x4412_Test_Error.
            pochCharts = CType(pioWorkSheet.ChartObjects(System.Reflection.Missing.Value), Microsoft.Office.Interop.Excel.ChartObjects)
            ' The current selection is captured before the chart is activated, so selectObject can
            ' select it again once the orientation has been read.
            poSelection = My.Component.ApplicationManager.Application.Selection
            ' Orientation Portrait : 1, Paysage : 2
            pochCharts.Item(1).Activate()
            pioXlPageOrientation = CType(pochCharts.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart.PageSetup.Orientation
            selectObject(poSelection)
            If pioXlPageOrientation <> Microsoft.Office.Interop.Excel.XlPageOrientation.xlLandscape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch pioMSAppException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pioException As Exception
            Dim pioAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioException)
            pioAppException.ErrorNumber = enuExceptionNumber.AU4x4412_Test_Error
            Trace.TraceError("Error : " & pioAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioAppException
        Finally
            ' Every COM reference taken in Test is handed to CleanObjects here, whichever branch
            ' returned or threw; only the workbook call passes True.
            Me.CleanObjects(pioWorkBook, True)
            Me.CleanObjects(pioWorkSheet)
            Me.CleanObjects(pochCharts)
            Me.CleanObjects(poSelection)
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' A non-Ok result from CommonTasks ends the phase. When that state is None, the files in the
    ''' working and template folders are closed first, and a failed close returns the close state
    ''' instead of None.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioReadyState As Base.AssignedUnit.ReadyState
            pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If pioReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pioCloseReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If pioCloseReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            ' Reuses the PreTest edit-mode check before any file is closed.
            pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            ' Restores the parameters saved in PreInit. It runs after the working and other files
            ' are closed and before the final folder-wide close, and it receives Nothing if
            ' PreInit never saved them.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If pioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
        Catch pioAppException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pioException As Exception
            Dim pioAppException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pioException)
            pioAppException.ErrorNumber = enuExceptionNumber.AU4x4412_TestComplete_Error
            Trace.TraceError("Error : " & pioAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioAppException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Calls Select on a late-bound COM object through reflection, since Selection is typed only as
    ''' Object. Any failure is traced and swallowed, so Test still grades even when the earlier
    ''' selection cannot be selected again.
    ''' </summary>
    Private Sub selectObject(ByRef ioSelection As Object)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "selectObject")
        Try
            ioSelection.GetType.InvokeMember("Select", Reflection.BindingFlags.InvokeMethod, Nothing, ioSelection, New Object() {})
        Catch pioException As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "selectObject")
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "selectObject")
    End Sub

#End Region

End Class
