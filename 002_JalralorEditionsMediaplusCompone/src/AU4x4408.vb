' Runs one graded Excel exercise through the plugin lifecycle: it copies a prepared workbook into
' a working folder, opens it, checks its structure, then scores the primary value axis of the
' first chart on the first sheet. PreInit stores the user's Excel settings in pioUserParameters
' and TestComplete restores them, so PreInit must have run before TestComplete can restore
' anything. Every phase traces its start and end, stops early and returns the first ReadyState
' that is not Ok, and otherwise hands over to the base class's version of the same phase. A
' WindowsApplicationException passes through unchanged, while any other exception is wrapped with
' the error number of the phase where it happened.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component


''' <summary>
''' Manager for one exercise: Init, PreTest and TestComplete all build the working path from
''' Paths(Resources) and the resource string File_DestinationName_1, so those two values must stay
''' in step across the phases.
''' </summary>
Friend Class AU4x4408
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    ' Les membres de la classe
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Private pioUserParameters As Tools.UserParameters
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    ' Les enumerations utilisé au sein de la classe
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Friend Enum enuExceptionNumber
        AU4x4408_PreInit_Error = 2005255
        AU4x4408_Init_Error = 2005256
        AU4x4408_InitComplete_Error = 2005257
        AU4x4408_PreTest_Error = 2005258
        AU4x4408_Test_Error = 2005259
        AU4x4408_TestComplete_Error = 2005260
        AU4x4408_LabelOK_Error = 2005261
    End Enum
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    ' Les proprietes de la classe
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member so code in this class reads and writes pioPaths directly; the same
    ''' object also serves as an indexer taking Resources, which yields the working folder used by
    ''' Init, PreTest and TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    ' Les fonctions exposés de la classe
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Stays unused by the early returns below when the application is valid; only a failing
        ' state is returned from here.
        Dim oReadystate As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Validation comes first so that a non-Ok state returns before any common tasks run or
            ' user settings are saved.
            oReadystate = My.Component.PreInit.IsValidApplication(Resources)
            If oReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadystate
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Saves the user's current settings before the exercise changes anything; TestComplete
            ' hands this object back to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_PreInit_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWAEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the result of the base class decides the final ready state.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Describes a single copy: the source file name in SourceFilePath is copied into the
            ' working folder under the destination file name.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(MyBase.Resources)
            oFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' Opens the copy in the working folder, not the original, using the full path of the
            ' folder combined with the destination name, so the learner never edits the source
            ' file.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            oWorkbook.Activate()

            ' Comment indicators are hidden for the whole Excel application, not just for this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Final setup receives the source path and the full path of the exercise folder inside
            ' the user's personal folder.
            My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, MyBase.Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_Init_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWAEx
        Finally
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Saves only when at least one workbook is open; with no open workbook the phase does
            ' nothing and goes on to the base class.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message repeats the one used by Init, but the error number set next tells the
            ' two phases apart.
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_InitComplete_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWAEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Checks run in a fixed order and the first non-Ok state is returned as it is, so the
            ' learner only sees the earliest problem.
            oReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Excel is brought to the front before the edit-mode check and before any workbook is
            ' looked up.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Looks up the working copy at the same full path Init opened; oWorkBook is passed in
            ' here and then handed to each check that follows.
            oReadyState = My.Component.PreTest.GetWorkBook(MyBase.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Checks by file name rather than through the workbook object.
            oReadyState = My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(MyBase.Resources, oWorkBook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, oWorkBook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The sheet-name check is called with 0 while the comment, chart and series checks
            ' below are called with 1.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(MyBase.Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Expects a comment on cell I9 of the sheet given by the index 1.
            oReadyState = My.Component.PreTest.IsCommentOK(MyBase.Resources, oWorkBook, 1, "I9")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsChartOK(MyBase.Resources, oWorkBook, 1)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SeriesNb4OK(MyBase.Resources, oWorkBook, 1)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_PreTest_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWAEx
        Finally
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Grades the learner's work and always reports it through result; a wrong answer still returns
    ''' Ok, with Score set to 0 and a message that says what went wrong.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing
        Dim oAxis As Microsoft.Office.Interop.Excel.Axis = Nothing

        ' result is created before any check so the caller gets an object even if an exception is
        ' thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Uses whatever workbook is active, relying on PreTest having confirmed that the working
        ' copy is the active one.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Always looks at the first sheet and the first chart object on it; PreTest's chart
            ' check is meant to make sure these exist.
            oWorkSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            oChartObjects = CType(oWorkSheet.ChartObjects, Microsoft.Office.Interop.Excel.ChartObjects)
            oChart = CType(oChartObjects.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart
            ' Only the primary value axis is graded, not the category axis or any secondary axis.
            oAxis = CType(oChart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary), Microsoft.Office.Interop.Excel.Axis)

            ' Label position is checked before the major unit, so a workbook failing both gets
            ' only Html_Response_C.
            If Not (LabelOK(oAxis)) Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' MajorUnit is a Double compared exactly with 400. Example: 400 skips to the
                ' success branch with Score 100; 200 set by hand gives Html_Response_B; an
                ' automatic unit gives Html_Response_A whatever its current value.
                If oAxis.MajorUnit <> 400 Then
                    If oAxis.MajorUnitIsAuto Then
                        result.Score = 0
                        result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    Else
                        result.Score = 0
                        ' Puts the actual unit into the message in place of "#1"; for example a
                        ' unit of 250 shows as "250", and the number is formatted with the current
                        ' culture.
                        result.Message = MyBase.Resources.GetStringValue("Html_Response_B").Replace("#1", oAxis.MajorUnit.ToString)
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    result.Score = 100
                    ' The success branch does not return here; it falls through to the final trace
                    ' and the Ok return after the Try block.
                    result.Message = MyBase.Resources.HtmlWellDone
                End If
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_Test_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWAEx
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
            oAxis = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Closes the exercise and restores the user's environment; files are closed before the
    ''' settings are restored.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing every file in the
                ' exercise folders; if that close fails its state is returned, otherwise the
                ' original None state is.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If oReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' The edit-mode check from PreTest is reused here; it runs before any file is closed.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The result of closing the working file, given index 1, is not checked, so the steps
            ' after it always run.
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Uses the settings saved by PreInit; this happens after the other files are closed
            ' and before the final sweep of the exercise folders.
            My.Component.TestComplete.RestoreParamUser(MyBase.Resources, Me.Paths.SourceFilePath, pioUserParameters)
            ' The same folder sweep as in the None case above, now run on the normal path; a
            ' non-Ok result is returned as it is.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_TestComplete_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWAEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    ' Les fonctions privées de la classe
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    Private Function LabelOK(ByVal oAxis As Microsoft.Office.Interop.Excel.Axis) As Boolean
        Dim oPoints As Microsoft.Office.Interop.Excel.TickLabels = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "LabelOK")
        Try
            ' An error while reading TickLabels is treated as a failed check rather than an error,
            ' so Test reports Html_Response_C instead of throwing.
            Try
                oPoints = oAxis.TickLabels
            Catch ex As Exception
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End Try
            If oAxis.TickLabelPosition <> Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNextToAxis Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw
        Catch ex As Exception
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, ex)
            oWAEx.ErrorNumber = enuExceptionNumber.AU4x4408_LabelOK_Error
            Trace.TraceError("Error : " & oWAEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK")
            Throw oWAEx
        Finally
            oPoints = Nothing
        End Try
        ' Reached only when both checks pass.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LabelOK", "True")
        Return True
    End Function

End Class
