' Runs one Excel workbook through the plugin lifecycle. PreInit checks the application and saves
' the user's settings, and Init copies a workbook into the working folder and opens it.
' InitComplete adjusts the scenarios in that copy, PreTest validates the workbook before grading,
' Test scores it, and TestComplete closes files and puts the saved settings back. Each phase
' returns a ReadyState, and a non-Ok state ends the phase early. pioUserParameters is the only
' state kept between calls: PreInit writes it and TestComplete reads it. A
' WindowsApplicationException passes through unchanged, while any other exception is wrapped with
' this class's number for the failing method.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports ExcelInterop = Microsoft.Office.Interop.Excel

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit



Friend Class AU4x4713
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the settings returned by SaveParamUser in PreInit, which TestComplete hands back to
    ''' RestoreParamUser. It stays Nothing if PreInit returned early or threw before that call.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each method builds when it wraps
    ''' an unexpected exception, one value per method. An exception that is already a
    ''' WindowsApplicationException keeps whatever number it carried.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4713_PreInit_Error = 2005608
        AU4x4713_Init_Error = 2005609
        AU4x4713_InitComplete_Error = 2005610
        AU4x4713_PreTest_Error = 2005611
        AU4x4713_Test_Error = 2005612
        AU4x4713_TestComplete_Error = 2005613
        AU4x4713_IsCellsOK_Error = 2005614
        AU4x4713_IsScenarioOK_Error = 2005615
    End Enum

    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides ReadOnly Property Guid As Guid
        Get
            ' The local is declared but never assigned, so the property returns the default value
            ' of the Guid structure.
            Dim mioGuid As Guid
            Return mioGuid
        End Get
    End Property


    'propriété ajoutée
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Exposes the base class's pioPaths as Component.Paths, so this class can reach
            ' SourceFilePath, PersonalFolder, TemplateFolder and the indexed Paths(Resources). The
            ' cast throws InvalidCastException if pioPaths holds some other type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The application check runs first. A non-Ok state is returned as is, which skips the
            ' common tasks, the settings capture and MyBase.PreInit.
            Dim mioReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If mioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return mioReadyState
            End If

            'Effectue des traitements de pré-initialisation commune.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Captured before Init opens any workbook, so TestComplete has the user's earlier
            ' settings to restore.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other failure is wrapped with AU4x4713_PreInit_Error, and the original is kept
            ' as the inner exception.
            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_PreInit_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw moEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the application check passed and the tasks above did not throw.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim moFileInfo As FileInfos
        Dim moFolderInfos As FolderInfos
        Dim oWorkbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Holds one source folder, one destination folder and a single file pair. The source
            ' and destination names come from separate resource keys, so the copy can carry a
            ' different name than the source.
            moFolderInfos = New FolderInfos()
            moFolderInfos.SourceFolder = Paths.SourceFilePath
            moFolderInfos.DestinationFolder = Paths(Resources)
            moFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            moFolderInfos.FileInfosList.Add(moFileInfo)

            ' The copy comes first, so the workbook opened below is the one in the destination
            ' folder, not the file under SourceFilePath.
            FileSystem.FileCopy(moFolderInfos)

            ' The path is built from DestinationFolder and File_DestinationName_1. PreTest passes
            ' this same pair to GetWorkBook, so changing either resource key affects both methods.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(moFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkbook.Activate()

            ' Hides comment indicators for the Excel application as a whole, not only for this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator
            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            ' Gets both the source path and the full path of the exercise folder under the user's
            ' personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_Init_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw moEx
        Finally
            ' Only the local references are dropped. The workbook stays open in Excel for the
            ' later phases.
            oWorkbook = Nothing
            moFileInfo = Nothing
            moFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim oRange As ExcelInterop.Range = Nothing
        Dim oScenario As ExcelInterop.Scenario = Nothing
        Dim sTempComment As String
        Dim iCount As Integer
        ' Holds one value per scenario, in position order: scenario 1 gets 0.08, scenario 2 gets
        ' 0.06 and scenario 3 gets 0.075. A sheet with more than three scenarios would index past
        ' the array and end in AU4x4713_InitComplete_Error.
        Dim maTaux() As Double = {0.08, 0.06, 0.075}

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no workbook open, nothing is changed or saved and the method goes straight to
            ' the base call.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' Scenarios are rewritten only when the current culture uses "." as its decimal
                ' separator. With any other separator they keep the values stored in the file, but
                ' the workbook is still saved below.
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." Then
                    oSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1), ExcelInterop.Worksheet)
                    ' Walks the scenarios by 1-based position on the first worksheet of the active
                    ' workbook, which is the one Init opened and activated if it is still active.
                    For iCount = 1 To CType(oSheet.Scenarios, ExcelInterop.Scenarios).Count
                        oScenario = CType(oSheet.Scenarios, ExcelInterop.Scenarios).Item(iCount)
                        ' Each scenario is redefined with D5 as its changing cell. For iCount = 2
                        ' the call becomes ChangeScenario(D5, maTaux(1)), that is 0.06.
                        oRange = oSheet.Range("D5")
                        ' The comment is saved before ChangeScenario and written back afterwards,
                        ' so the redefinition leaves the scenario's comment as it was.
                        sTempComment = oScenario.Comment
                        oScenario.ChangeScenario(oRange, maTaux(iCount - 1))
                        oScenario.Comment = sTempComment
                    Next
                    ' Showing the first scenario writes its value into D5, so the saved sheet
                    ' holds scenario 1's value.
                    CType(oSheet.Scenarios, ExcelInterop.Scenarios).Item(CInt(1)).Show()
                End If
                ' Runs whatever the decimal separator is, so any scenario changes above are saved
                ' in the copy.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_InitComplete_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw moEx
        Finally
            oSheet = Nothing
            oRange = Nothing
            oScenario = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Try

            Dim moReadyState As AssignedUnit.ReadyState

            ' The checks run in a fixed order, and the first non-Ok state is returned at once, so
            ' the user sees one problem per attempt. MyBase.PreTest runs only when every check
            ' passes.
            moReadyState = My.Component.PreTest.CommonTasks(Resources)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            ' Brings the Excel application forward before the edit-mode check and the workbook
            ' lookups.
            My.Component.ApplicationManager.Activate()

            ' Edit mode is checked before any workbook access. TestComplete repeats this check
            ' before it closes files.
            moReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            ' oWorkbook is still Nothing here and is passed to GetWorkBook together with the full
            ' path of the copied file. Every later check reads oWorkbook, so this call must stay
            ' ahead of them.
            moReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            ' Works from the file name only, whereas GetWorkBook above receives the full path.
            moReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            moReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            moReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            ' The literal 0 is passed to IsSheetsNameOK as it stands.
            moReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If
            ' A 1-by-2 table with one row per cell to check: column 0 holds the sheet number and
            ' column 1 the address, so row 0 means sheet 1, cell D8. A second cell would need a
            ' second row, declared as maCellsNumToCheck(1, 1).
            Dim maCellsNumToCheck(0, 1) As Object
            maCellsNumToCheck.SetValue(CInt(1), 0, 0)
            maCellsNumToCheck.SetValue("D8", 0, 1)
            moReadyState = My.Component.PreTest.IsValidCell(Resources, oWorkbook, maCellsNumToCheck)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            ' Checks the comment on sheet 1, cell H12.
            moReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, CInt(1), "H12")
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            ' The checks specific to this workbook come last: cell contents first, then scenarios,
            ' both on the first sheet.
            moReadyState = IsCellsOK(Resources, oWorkbook)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

            moReadyState = IsScenarioOK(Resources, oWorkbook)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return moReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_PreTest_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw moEx
        Finally
            ' Only the local reference is cleared; the workbook stays open for Test.
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim oScenario As ExcelInterop.Scenario = Nothing
        Dim oCommons As New Tools.Common
        Dim oRange As ExcelInterop.Range = Nothing
        Dim iIncrement As Integer
        ' A new Result replaces whatever the caller passed in. Every graded outcome, pass or fail,
        ' is reported through result.Score and result.Message, while the returned state stays Ok.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' The active workbook is read before the Try, so an exception from this line is neither
        ' traced nor wrapped in AU4x4713_Test_Error.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            oSheet = CType(oWorkbook.Worksheets(1), ExcelInterop.Worksheet)
            ' Looks for the first scenario on sheet 1 whose name equals Var_NameScenario, ignoring
            ' case. A scenario named "Abc" would match a resource value "ABC", and any later
            ' duplicate is ignored.
            For iIncrement = 1 To CType(oSheet.Scenarios, ExcelInterop.Scenarios).Count
                If CType(oSheet.Scenarios, ExcelInterop.Scenarios).Item(iIncrement).Name.ToLower = Resources.GetStringValue("Var_NameScenario").ToLower Then
                    oScenario = CType(oSheet.Scenarios, ExcelInterop.Scenarios).Item(iIncrement)
                    Exit For
                End If
            Next

            ' Each check below sets the score to 0, sets its own message and returns. Their order
            ' decides which message the user gets: missing scenario (A), wrong count of values
            ' (C), wrong value (B), then D8 (D).
            If oScenario Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Values(1) is read as the first entry below, so an upper bound of 1 means the
            ' scenario holds exactly one value. A scenario with two changing cells gives 2 and
            ' fails with Html_Response_C.
            If UBound(oScenario.Values) <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The value is compared as text with Var_TauxScenario4 after convertDecimalSeparator.
            ' The text form has to match, not just the number.
            If oScenario.Values(CType(1, [Object])).ToString <> oCommons.convertDecimalSeparator(Resources.GetStringValue("Var_TauxScenario4")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oRange = oSheet.Range("D8")
            ' A blank or non-numeric D8 fails here, before any formatting is attempted.
            If Not IsNumeric(oRange.Value()) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' D8 is formatted with six decimals and at least one integer digit. For example,
                ' 0.5 becomes "0.500000" and 1234.5678 becomes "1234.567800", using the current
                ' culture's separator. Var_ValueD8 must therefore hold six decimals and agree with
                ' that separator after convertDecimalSeparator.
                If Format(oRange.Value(), "###0.000000") <> oCommons.convertDecimalSeparator(Resources.GetStringValue("Var_ValueD8")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_Test_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw moEx
        Finally
            oWorkbook = Nothing
            oSheet = Nothing
            oScenario = Nothing
            oRange = Nothing
            oCommons = Nothing
        End Try
        ' Graded outcomes, pass or fail, all return Ok; only exceptions signal a problem to the
        ' caller.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim moReadyState As AssignedUnit.ReadyState
            moReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok state from the common tasks is returned without running the steps below.
            ' When that state is None, all files in the folders are closed first, and a failure
            ' there returns its own state in place of None.
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If moReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim moReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If moReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return moReadyState2
                    End If
                End If
                Return moReadyState
            End If

            ' Runs the same edit-mode check as PreTest before any file is closed. A non-Ok state
            ' leaves every file open.
            moReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return moReadyState
            End If

            ' No state is read from this call, so it cannot stop the sequence.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            moReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return moReadyState
            End If

            ' Restores the settings saved in PreInit. This runs after the working file and other
            ' files are closed, and before the final sweep of files in the folders.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' A final sweep over the working folder and the template folder. If it fails, its
            ' state is returned and MyBase.TestComplete is not reached.
            moReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If moReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return moReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_TestComplete_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw moEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    Private Function IsCellsOK(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As ExcelInterop.Workbook) As AssignedUnit.ReadyState
        Dim moMessageBoxContent As New MessageBoxContent
        Dim osheet As ExcelInterop.Worksheet = Nothing
        Dim oRange1 As ExcelInterop.Range = Nothing
        Dim oRange2 As ExcelInterop.Range = Nothing
        Dim oRange3 As ExcelInterop.Range = Nothing
        Dim oCommons As New Tools.Common

        ' Both failure paths return ShowDialogAndStartAgain with the same General_Message_D
        ' warning, so the message does not say which cell was wrong. The message text comes from
        ' resourceManager, while the expected values are read from Resources.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCellsOK")
        Try
            osheet = CType(oWorkbook.Sheets.Item(1), ExcelInterop.Worksheet)

            oRange1 = osheet.Range("D4")
            oRange2 = osheet.Range("D6")
            oRange3 = osheet.Range("D8")

            ' The Nothing test has to come before the comparisons below. Or evaluates every
            ' operand, so those comparisons would otherwise call ToString on an empty cell's
            ' value.
            If oRange1.Value() Is Nothing Or
                    oRange2.Value() Is Nothing Or
                    oRange3.Value() Is Nothing Then

                With moMessageBoxContent
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If

            ' D4 and D6 are compared by the text of their values, but D8 by its formula text. A
            ' number typed into D8 in place of the expected formula therefore fails.
            If oRange1.Value().ToString <> Resources.GetStringValue("Var_ValueD4") Or
                    oRange2.Value().ToString <> Resources.GetStringValue("Var_ValueD6") Or
                    oRange3.Formula().ToString <> Resources.GetStringValue("Var_FormulaD8") Then

                With moMessageBoxContent
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK")
            Throw
        Catch ex As Exception
            Dim moEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCellsOK du point : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_IsCellsOK_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK")
            Throw moEx
        Finally
            osheet = Nothing
            oRange1 = Nothing
            oRange2 = Nothing
            oRange3 = Nothing
            oCommons = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Private Function IsScenarioOK(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal oWorkbook As ExcelInterop.Workbook) As AssignedUnit.ReadyState
        Dim moMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim osheet As ExcelInterop.Worksheet = Nothing
        Dim oCommons As New Tools.Common
        Dim ScenarioCI As ExcelInterop.Scenario = Nothing
        Dim ScenarioHT As ExcelInterop.Scenario = Nothing
        Dim ScenarioTVA As ExcelInterop.Scenario = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsScenarioOK")
        Try
            osheet = CType(oWorkbook.Sheets.Item(1), ExcelInterop.Worksheet)

            ' Fewer than three scenarios fails at once. More than three is accepted, and only the
            ' first three by position are checked.
            If CType(osheet.Scenarios, ExcelInterop.Scenarios).Count < 3 Then
                With moMessageBoxContent
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            Else
                ' Scenarios are taken by position, so a correct set created in a different order
                ' fails the name check below.
                ScenarioCI = CType(osheet.Scenarios, ExcelInterop.Scenarios).Item(CType(1, [Object]))
                ScenarioHT = CType(osheet.Scenarios, ExcelInterop.Scenarios).Item(CType(2, [Object]))
                ScenarioTVA = CType(osheet.Scenarios, ExcelInterop.Scenarios).Item(CType(3, [Object]))
            End If

            ' This name comparison is case-sensitive, unlike the lookup in Test.
            If ScenarioCI.Name <> Resources.GetStringValue("Var_NameScenario1") Or
                    ScenarioHT.Name <> Resources.GetStringValue("Var_NameScenario2") Or
                    ScenarioTVA.Name <> Resources.GetStringValue("Var_NameScenario3") Then
                With moMessageBoxContent
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If

            ' Each of the three scenarios must hold exactly one value. This check has to come
            ' before the Values(1) reads below, because Or evaluates all three of them together.
            If UBound(ScenarioCI.Values) <> 1 Or
                UBound(ScenarioHT.Values) <> 1 Or
            UBound(ScenarioTVA.Values) <> 1 Then
                With moMessageBoxContent
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If

            ' The first value of each scenario must match its own resource after
            ' convertDecimalSeparator: the first scenario against Var_TauxScenario1, the second
            ' against Var_TauxScenario2 and the third against Var_TauxScenario3.
            If ScenarioCI.Values(CType(1, [Object])).ToString <> oCommons.convertDecimalSeparator(Resources.GetStringValue("Var_TauxScenario1")) Or
            ScenarioHT.Values(CType(1, [Object])).ToString <> oCommons.convertDecimalSeparator(Resources.GetStringValue("Var_TauxScenario2")) Or
                ScenarioTVA.Values(CType(1, [Object])).ToString <> oCommons.convertDecimalSeparator(Resources.GetStringValue("Var_TauxScenario3")) Then

                With moMessageBoxContent
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK")
            Throw
        Catch ex As Exception

            Dim moEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsScenarioOK du point : " & Me.GetType.ToString, ex)
            moEx.ErrorNumber = enuExceptionNumber.AU4x4713_IsScenarioOK_Error
            Trace.TraceError("Error : " & moEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK")
            Throw moEx
        Finally
            osheet = Nothing
            ScenarioCI = Nothing
            ScenarioHT = Nothing
            ScenarioTVA = Nothing
            oCommons = Nothing
        End Try
        ' Reached only when the count, names, value counts and values all passed.
        TraceHelp.FinTrace(Me.GetType.ToString, "IsScenarioOK", ".")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

End Class
