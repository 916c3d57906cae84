' Drives one Excel exercise through the base Manager lifecycle. PreInit validates the environment
' and saves user parameters. Init copies a source workbook into the destination folder and opens
' it, and InitComplete saves the active workbook. PreTest checks the workbook and Test scores the
' first sheet's page orientation. TestComplete closes files and restores the saved parameters.
' Each phase pairs DebutTrace with FinTrace on every exit path, passes a
' WindowsApplicationException on unchanged, and wraps any other exception with that phase's
' enuExceptionNumber.
Option Strict On
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions


Friend Class AU4x4121
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Variables privées "
    ''' <summary>
    ''' Assigned only at the end of PreInit and read only by TestComplete's RestoreParamUser; it
    ''' stays Nothing if PreInit returned early or threw before reaching SaveParamUser.
    ''' </summary>
    Dim pioUserParameters As AssignedUnits.Tools.UserParameters
#End Region

#Region " Exception enum "
    ''' <summary>
    ''' Members after the first have no initializer, so VB numbers each one a step above the
    ''' previous: AU4x4121_Init_Error is 2004947 and AU4x4121_TestComplete_Error is 2004951.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4121_PreInit_Error = 2004946
        AU4x4121_Init_Error
        AU4x4121_InitComplete_Error
        AU4x4121_PreTest_Error
        AU4x4121_Test_Error
        AU4x4121_TestComplete_Error
    End Enum
#End Region

#Region " Guid "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region

#Region " Properties "
    ''' <summary>
    ''' Shadows hides the base Paths by name, so only calls made through this class's type reach it.
    ''' CType throws InvalidCastException if pioPaths holds a different Paths type, and returns
    ''' Nothing when pioPaths is Nothing.
    ''' </summary>
    Protected Shadows Property Paths() As Excel.Component.Paths
        Get
            Return CType(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit "
    ''' <summary>
    ''' Stops at the first non-Ok state from IsValidApplication or IsPrinterExist and returns it
    ''' without calling MyBase.PreInit. CommonTasks therefore runs only for a valid application, and
    ''' parameters are saved only after both checks pass.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(MyClass.GetType().ToString, "PreInit")

        Try
            Dim ioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreInit")
                Return ioReadyState
            End If

            ' The result of CommonTasks is not checked; only the two ReadyState checks around it
            ' can stop the phase.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ioReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreInit")
                Return ioReadyState
            End If

            ' The saved parameters are tied to Paths.SourceFilePath, the same path TestComplete
            ' later passes to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            ' Exceptions already of type WindowsApplicationException are caught first and rethrown
            ' with Throw, which keeps their stack trace and error number instead of wrapping them
            ' a second time in the general handler below.
            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the InnerException, so the logged ToString shows both
            ' the phase message and the root cause.
            Dim ioEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", MyClass.GetType().ToString), ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4121_PreInit_Error

            ' Logged through System.Diagnostics.Trace listeners before the closing trace and the
            ' throw; every phase follows the same order.
            Trace.TraceError("Error : " & ioEx.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreInit")
            Throw ioEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreInit")

        Return MyBase.PreInit
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Copies one file into the destination folder, then opens the copy from there. PreTest
    ''' rebuilds the same path from Paths(Resources) and File_DestinationName_1, so the two must
    ''' stay in step.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioWbkBase As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ioFileInfos As FileInfos
        Dim ioFolderInfos As FolderInfos

        AssignedUnits.Tools.TraceHelp.DebutTrace(MyClass.GetType().ToString, "Init")

        Try
            '' Copie des fichiers
            ioFolderInfos = New FolderInfos()
            ' The copy source is the folder from Paths.SourceFilePath; the destination is the
            ' folder given by Paths(Resources).
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths(Resources)

            ' A single source/destination name pair taken from the resource keys; the destination
            ' name is the file that is opened below and later checked in PreTest.
            ioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            ' The copy must finish before Workbooks.Open, which opens the copied file and not the
            ' original.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            '' Ouverture des fichiers
            ioWbkBase = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The workbook is activated so that InitComplete's ActiveWorkbook.Save and Test's
            ' ActiveWorkbook read refer to it, unless the user switches workbooks in between.
            ioWbkBase.Activate()
            ' DisplayCommentIndicator is an Application-level setting, so it hides comment
            ' indicators in every open workbook, not only this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not ioWbkBase Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' GetFullPath normalises PersonalFolder combined with JalralorExerciseFolder into an
            ' absolute path before it is handed to FinalTasks.
            My.Component.Init.FinalTasks(Resources, _
                                         Paths.SourceFilePath, _
                                         IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException( _
                                        "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                        & MyClass.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4121_Init_Error

            Trace.TraceError("Error : " & ioEx.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Init")
            Throw ioEx
        Finally
            ' Clearing the locals only drops these references; the workbook stays open in Excel
            ' for the later phases.
            ioWbkBase = Nothing
            ioFileInfos = Nothing
            ioFolderInfos = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Init")

        Return MyBase.Init
    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Saves whichever workbook is active, which is the one Init opened unless focus has changed
    ''' since.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(MyClass.GetType().ToString, "InitComplete")

        Try
            ' With no workbooks open, ActiveWorkbook is Nothing and Save would throw, so the Count
            ' check skips the save instead.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", MyClass.GetType().ToString), ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4121_InitComplete_Error

            Trace.TraceError("Error : " & ioEx.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "InitComplete")
            Throw ioEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state without calling
    ''' MyBase.PreTest. Excel is activated before the edit-mode check, and the workbook is located
    ''' before any check that inspects it.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioReadyState As ReadyState
        Dim iowbkBase As Microsoft.Office.Interop.Excel.Workbook = Nothing

        AssignedUnits.Tools.TraceHelp.DebutTrace(MyClass.GetType().ToString, "PreTest")

        Try
            ' If CommonTasks is not Ok, nothing else is checked, not even the application
            ' activation below.
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' The same edit-mode check is reused by TestComplete before it closes files.
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ' Builds the same full path Init opened: Paths(Resources) combined with
            ' File_DestinationName_1. iowbkBase starts as Nothing and is handed here before every
            ' check that uses it.
            ioReadyState = My.Component.PreTest.GetWorkBook(Resources, iowbkBase, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ' Checked by file name, not by the workbook object.
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, iowbkBase)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ' The sheet count is checked before the sheet names, so a workbook with the wrong
            ' count fails here first.
            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, iowbkBase)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, iowbkBase, 0)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ' The same cell, D11, is checked on sheet 1 and then on sheet 2; both must be Ok for
            ' the phase to pass.
            ioReadyState = My.Component.PreTest.IsCommentOK(Resources, iowbkBase, 1, "D11")
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsCommentOK(Resources, iowbkBase, 2, "D11")
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
                Return ioReadyState
            End If
        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4121_PreTest_Error

            Trace.TraceError("Error : " & ioEx.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")
            Throw ioEx
        Finally
            ' Only the local reference is cleared; the workbook found by GetWorkBook is not
            ' closed.
            iowbkBase = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Scores the task rather than failing it. A sheet that is not landscape still returns Ok, with
    ''' the outcome carried in result. Unlike the other phases, Test returns its own Ok state and
    ''' never calls MyBase.Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iowbkBase As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim iowksBase As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' result is ByRef and is replaced before any work, so the caller gets a fresh Result even
        ' when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read outside the Try. If no workbook is open this gives Nothing, and the Sheets call
        ' below then throws inside the Try and is wrapped as AU4x4121_Test_Error.
        iowbkBase = My.Component.ApplicationManager.Application.ActiveWorkbook

        AssignedUnits.Tools.TraceHelp.DebutTrace(MyClass.GetType().ToString, "Test")

        Try
            ' Sheets(1) is Excel's 1-based first sheet by position. CType throws if that sheet is
            ' not a Worksheet, for example a chart sheet, and the error is wrapped the same way.
            iowksBase = CType(iowbkBase.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Example: a first sheet in portrait gives Score 0 with the Html_Response_A message;
            ' in landscape it gives Score 100 with HtmlWellDone. No partial score is possible.
            If iowksBase.PageSetup.Orientation <> Microsoft.Office.Interop.Excel.XlPageOrientation.xlLandscape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Test", "Html_Response_A")
                ' This early return still passes through the Finally, which clears both locals.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100

            result.Message = MyClass.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & MyClass.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4121_Test_Error

            Trace.TraceError("Error : " & ioEx.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Test")
            Throw ioEx
        Finally
            iowbkBase = Nothing
            iowksBase = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' If CommonTasks is not Ready, the rest is skipped and its state is returned. On Quit the
    ''' files in the Jalralor folders are still closed first, and a failed close state is
    ''' returned instead of Quit.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Holds each step's state in turn; the first non-Ok one is returned and skips every later
        ' step.
        Dim ioReadyState As ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(MyClass.GetType().ToString, "TestComplete")

        Try
            ' Only the None state leads to the extra CloseAllFilesInJalralorFolders call below;
            ' any other non-Ok state is returned at once.
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' Uses the same folders as the final close further down: Paths(Resources) and
                    ' Paths.TemplateFolder(Resources).
                    Dim ioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ioCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")
                        Return ioCloseReadyState
                    End If
                End If

                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")

                Return ioReadyState
            End If

            ' A non-Ok state here returns before any file is closed or any parameter is restored.
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")
                Return ioReadyState
            End If

            ' The return value is ignored, so a failed close of the working file does not stop
            ' CloseOtherFiles from running.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok state here returns before RestoreParamUser, so user parameters stay as the
            ' exercise left them.
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")
                Return ioReadyState
            End If

            ' pioUserParameters was set in PreInit. This restore runs before the final close
            ' of the Jalralor folders.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Only when this close is Ok does control reach MyBase.TestComplete.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")
                Return ioReadyState
            End If
        Catch ex As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4121_TestComplete_Error

            Trace.TraceError("Error : " & ioEx.ToString)

            AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")
            Throw ioEx
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(MyClass.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function
#End Region

End Class
