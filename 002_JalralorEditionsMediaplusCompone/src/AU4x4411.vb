' Grades one Excel exercise by driving the workbook through the lifecycle the base Manager
' exposes: PreInit, Init, InitComplete, PreTest, Test and TestComplete. Init copies the exercise
' workbook from the source folder to the destination folder and opens it. InitComplete saves it
' and removes any existing chart template file. PreTest checks the workbook's structure. Test
' scores 0 or 100 depending on whether a template file exists and, when applied to a fresh chart,
' gives chart style 2 with five series. User parameters captured in PreInit live in a field until
' TestComplete restores them, so PreInit must run before TestComplete.
Imports System.IO

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Each overridden phase follows the same error pattern. A WindowsApplicationException is rethrown
''' unchanged after closing the trace. Any other exception is wrapped in a new
''' WindowsApplicationException with the phase's error number, logged with Trace.TraceError and
''' thrown.
''' </summary>
Friend Class AU4x4411

    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Members "

    ''' <summary>
    ''' Only the first member has an explicit value; the rest count up by one. Init_Error is
    ''' 2005278, and so on up to SourceChartOK_Error at 2005283. Inserting a member in the middle
    ''' shifts every number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4411_PreInit_Error = 2005277
        AU4x4411_Init_Error
        AU4x4411_InitComplete_Error
        AU4x4411_PreTest_Error
        AU4x4411_Test_Error
        AU4x4411_TestComplete_Error
        AU4x4411_SourceChartOK_Error
    End Enum

    ''' <summary>
    ''' Set by PreInit from the source file path and handed back to RestoreParamUser in
    ''' TestComplete. If PreInit returns early or fails, this stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Used for the source folder, the template paths and the personal folder. Paths(Resources) is
    ''' used throughout as the destination folder where the working copy of the workbook lives.
    ''' </summary>
    Protected Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methods "

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " PreInit "
    ''' <summary>
    ''' When the application check fails, its ReadyState is returned directly and MyBase.PreInit is
    ''' not called. The base result is only reached after the common tasks and the parameter save
    ''' have both succeeded.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oTestValidApp As AssignedUnit.ReadyState

            oTestValidApp = My.Component.PreInit.IsValidApplication(Resources)
            If oTestValidApp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oTestValidApp
            End If

            ' Runs only once the application is known to be valid, because the early return above
            ' skips it.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The saved parameters are needed later by TestComplete, so this assignment must stay
            ' in PreInit.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch weaw As WindowsApplicationException

            ' Rethrown as is so that an error number already set by a lower layer is not replaced
            ' by AU4x4411_PreInit_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' The original exception is kept as the inner exception, so the logged text includes
            ' the underlying cause.
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_PreInit_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim lFileInfos As FileInfos
        Dim lFoldersInfos As FolderInfos
        Dim oXlWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' One FolderInfos describes the copy: the source folder, the destination folder and a
            ' single source/destination file-name pair taken from resources.
            lFoldersInfos = New FolderInfos
            lFoldersInfos.SourceFolder = Paths.SourceFilePath
            lFoldersInfos.DestinationFolder = Paths(Resources)
            lFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lFoldersInfos.FileInfosList.Add(lFileInfos)
            ' The copy must finish before Open below, which reads the file from the destination
            ' folder under its destination name.
            FileSystem.FileCopy(lFoldersInfos)

            ' The path is rebuilt from the same destination folder and resource name used for the
            ' copy. Changing either key here without changing it above would open a missing file.
            oXlWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                 Path.GetFullPath(Path.Combine(lFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The cast to _Workbook is needed because the interop Workbook type exposes both an
            ' Activate method and an Activate event. The _Workbook interface resolves the call to
            ' the method.
            CType(oXlWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' This is an application-wide setting, so it stays in effect for every workbook open
            ' in this Excel instance.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = _
                  Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not oXlWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _
                Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Receives the source path and the exercise folder under the personal folder, built
            ' from Paths.PersonalFolder and Resources.JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch weaw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_Init_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lWinAppEx

        Finally
            ' Only clears the local references; the opened workbook stays open in Excel.
            oXlWorkbook = Nothing
            lFileInfos = Nothing
            lFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Saving is guarded by the count because ActiveWorkbook cannot be saved when no
            ' workbook is open.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            ' Removing any template file already in the template folder means the existence check
            ' in Test can only pass if the file is created again after this point.
            If System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths.TemplatePath, Resources.GetStringValue("Var_FolderFile")))) Then
                System.IO.File.Delete(Path.GetFullPath(Path.Combine(Paths.TemplatePath, Resources.GetStringValue("Var_FolderFile"))))
            End If

        Catch weaw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_InitComplete_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oTestReadyState As AssignedUnit.ReadyState
        Dim oXLSWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks below run in a fixed order, and the first one that is not Ok is returned
            ' as is. Reordering them changes which problem gets reported.
            oTestReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            ' Excel is brought forward before the edit-mode and workbook checks, which all read
            ' live application state.
            My.Component.ApplicationManager.Activate()

            oTestReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            ' Looks for the working copy at the same destination path Init opened. The later
            ' checks receive this same oXLSWkb variable.
            oTestReadyState = My.Component.PreTest.GetWorkBook(Resources, oXLSWkb, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            oTestReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            oTestReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oXLSWkb)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            oTestReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oXLSWkb)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            ' Index 0 is passed for the sheet-name check, while the comment, chart and series
            ' checks below use sheet 1.
            oTestReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oXLSWkb, 0)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            ' Checks the comment on sheet 1 at cell I9.
            oTestReadyState = My.Component.PreTest.IsCommentOK(Resources, oXLSWkb, 1, "I9")
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            oTestReadyState = My.Component.PreTest.IsChartOK(Resources, oXLSWkb, 1)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

            ' Five series are checked here on the workbook's own chart. SourceChartOK applies a
            ' separate five-series check to the chart built from the template.
            oTestReadyState = My.Component.PreTest.SeriesNb5OK(Resources, oXLSWkb, 1)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oTestReadyState
            End If

        Catch weaw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_PreTest_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lWinAppEx
        Finally
            oXLSWkb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oXLSWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oXLSWsh As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oXLSCco As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim oXLSCht As Microsoft.Office.Interop.Excel.Chart = Nothing
        ' A fresh Result is assigned before anything else, so callers always get a non-Nothing
        ' result, even when an exception follows.
        result = New AssignedUnit.Result

        oXLSWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Takes the first sheet and the first chart object on it. If there is no chart,
            ' Item(1) throws and the error is reported as AU4x4411_Test_Error.
            oXLSWsh = oXLSWkb.Sheets.Item(1)

            oXLSCco = oXLSWsh.ChartObjects()
            oXLSCht = CType(oXLSCco.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

            ' A missing template file scores 0 with response A. The ReadyState is still Ok because
            ' the outcome is carried in result, not in the state.
            If Not File.Exists(Path.GetFullPath(Path.Combine(Paths.TemplatePath, Resources.GetStringValue("Var_FolderFile")))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The template exists but does not give the expected chart, so the score is 0 with
            ' response B. For example, style 2 with four series fails.
            If Not SourceChartOK(oXLSCht) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when both checks pass; no partial score exists between 0
            ' and 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch weaw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_Test_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lWinAppEx
        Finally
            oXLSWkb = Nothing
            oXLSWsh = Nothing
            oXLSCco = Nothing
            oXLSCht = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test does not call MyBase.Test. It returns its own Ok state on every non-exception path.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oTestReadyState As AssignedUnit.ReadyState

            ' If the common tasks report None, every file in the exercise folders is closed before
            ' the None state is returned. A failing close takes precedence over the None state.
            oTestReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oTestReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oTestReadyState
            End If

            ' Reuses the PreTest edit-mode check, and stops before any file is closed if the check
            ' is not Ok.
            oTestReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oTestReadyState
            End If

            ' Its ReadyState is not inspected, unlike the close calls that follow.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oTestReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oTestReadyState
            End If

            ' Runs after the working and other files are closed, and before the final close of the
            ' exercise folders. It uses the parameters stored by PreInit.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Closes every file in both the destination folder and the template folder. Only the
            ' returned state decides whether TestComplete reaches MyBase.TestComplete.
            oTestReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oTestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oTestReadyState
            End If

        Catch weaw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_TestComplete_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " SourceChartOK "
    ''' <summary>
    ''' Builds a new chart in the active workbook and applies the template file to it. It then
    ''' checks the result rather than reading the chart passed in. Any failure while building or
    ''' applying the template yields False instead of an exception.
    ''' </summary>
    Private Function SourceChartOK(ByVal oChart As Microsoft.Office.Interop.Excel.Chart) As Boolean

        Dim oXLSWsh As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oXLSSHS As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim oXLSCht As Microsoft.Office.Interop.Excel.Chart = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "SourceChartOK")
        Try
            Try
                ' The sheet is added to the active workbook and set to very hidden, which keeps it
                ' out of Excel's unhide dialog. It is not removed afterwards.
                oXLSWsh = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Add
                oXLSWsh.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVeryHidden

                oXLSSHS = oXLSWsh.Shapes.AddChart
                oXLSCht = oXLSSHS.Chart

                ' The template is read from Excel's own TemplatesPath. Test checked for the file
                ' under Paths.TemplatePath, and nothing here makes the two folders the same.
                oXLSCht.ApplyChartTemplate(Path.GetFullPath(Path.Combine(My.Component.ApplicationManager.Application.TemplatesPath, _
                       Resources.GetStringValue("Var_FolderFile"))))

            Catch ex As Exception

                ' Any exception from adding the sheet, adding the chart or applying the template
                ' is treated as a wrong answer, not as a component error.
                TraceHelp.FinTrace(Me.GetType.ToString, "SourceChartOK", "False")
                Return False
            End Try

            ' Or evaluates both sides, so the series count is read even when the style already
            ' fails. The chart must have style 2 and exactly five series; style 2 with six series
            ' returns False.
            If (Not CInt(oXLSCht.ChartStyle) = 2) Or (Not CType(oXLSCht.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count = 5) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "SourceChartOK", "False")
                Return False
            End If

        Catch weaw As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "SourceChartOK")
            Throw

        Catch ex As Exception
            Dim lWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SourceChartOK du point : " & _
                Me.GetType().ToString(), ex)

            lWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4411_SourceChartOK_Error

            Trace.TraceError("Error : " & lWinAppEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "SourceChartOK")
            Throw lWinAppEx
        Finally
            oXLSWsh = Nothing
            oXLSSHS = Nothing
            oXLSCht = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "SourceChartOK", "True")
        Return True
    End Function
#End Region

End Class
