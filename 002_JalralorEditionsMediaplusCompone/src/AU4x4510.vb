' Runs one graded workbook exercise through the base manager's lifecycle phases. PreInit saves the
' user's parameters into pioUserParameters, and TestComplete hands them back to be restored. Init
' copies the source workbook into a destination folder and opens the copy, and InitComplete hides
' the Watch Window and saves. PreTest rebuilds the same destination path to find that workbook
' again and stops at the first check that is not Ok. Test then scores the Watch Window and watch
' setup. Each phase rethrows WindowsApplicationException unchanged and wraps any other exception
' with that phase's error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Friend Class AU4x4510
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and passed to RestoreParamUser in TestComplete; if
    ''' PreInit returned early or threw before that line, it is still Nothing when TestComplete
    ''' restores it.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

#Region "Référence des ressources"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so code typed as this class gets the Excel component Paths; because
    ''' it shadows rather than overrides, a caller holding a base-typed reference reaches the base
    ''' member instead; both accessors go straight to pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One number per lifecycle phase, from 2005419 for PreInit to 2005424 for TestComplete; the
    ''' catch block of each phase stamps its own value on the wrapping exception so the failing
    ''' phase can be told apart.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4510_PreInit_Error = 2005419
        AU4x4510_Init_Error = 2005420
        AU4x4510_InitComplete_Error = 2005421
        AU4x4510_PreTest_Error = 2005422
        AU4x4510_Test_Error = 2005423
        AU4x4510_TestComplete_Error = 2005424
    End Enum

#End Region

    ''' <summary>
    ''' Returns the validation state as is when the application is not valid, skipping CommonTasks
    ''' and the parameter save; otherwise it saves the user's parameters and defers to the base
    ''' result.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
            Try
                Dim loReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return loReadyState
                End If
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
                pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)
            Catch ex As Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Throw
            Catch ex As Exception
                Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
                loEx.ErrorNumber = enuExceptionNumber.AU4x4510_PreInit_Error
                Trace.TraceError("Error : " & loEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Throw loEx
            End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies one file pair, named by the File_SourceName_1 and File_DestinationName_1 resources,
    ''' from the source path into the destination folder, then opens the copy; PreTest rebuilds the
    ''' same path from Me.Paths(Me.Resources) and File_DestinationName_1, so these must stay in
    ''' step.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim loFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim lioWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            loFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            loFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            loFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)
            ' The copy must finish before Open below, which reads the destination file rather than
            ' the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            ' GetFullPath normalises the combined folder and file name so Open receives an
            ' absolute path.
            lioWB = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(loFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            lioWB.Activate()

            ' Application-wide setting: cells with comments show no indicator in any open
            ' workbook, not only this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' The window is maximised only when a workbook reference was obtained; the
            ' ActiveWindow used is the one the Activate call above brought forward.
            If lioWB IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

                ' FinalTasks receives the source path and the full path of the exercise folder
                ' under the personal folder.
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4510_Init_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loEx
        Finally
            lioWB = Nothing
            loFileInfos = Nothing
            loFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Hides the Watch Window command bar and saves the active workbook, but only when at least one
    ''' workbook is open; with none open both steps are skipped. Test later gives a zero score while
    ''' this bar is hidden, so it must be shown again to pass.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.CommandBars.Item("Watch Window").Visible = False
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4510_InitComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok, so later checks
    ''' never run after an earlier failure; GetWorkBook is called before IsWorkBookActive,
    ''' IsSheetNumberOK, IsSheetsNameOK and IsCommentOK, which all receive the same loWB variable.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim loReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
            Try
                loReadyState = My.Component.PreTest.CommonTasks(Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If
                ' Brings the application forward before the edit-mode check and the workbook
                ' checks that follow.
                My.Component.ApplicationManager.Activate()
                loReadyState = My.Component.PreTest.IsInEditMode(Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If

                ' Same destination path that Init built, so the workbook looked up here is the
                ' copy opened there.
                loReadyState = My.Component.PreTest.GetWorkBook(Resources, loWB, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If
                loReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If

                loReadyState = My.Component.PreTest.IsWorkBookActive(Resources, loWB)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If

                loReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, loWB)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If

                loReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, loWB, 0)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If

                ' Checks the comment on cell H24, with sheet 1 passed as the sheet argument.
                loReadyState = My.Component.PreTest.IsCommentOK(Resources, loWB, 1, "H24")
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyState
                End If

            Catch ex As Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                loEx.ErrorNumber = enuExceptionNumber.AU4x4510_PreTest_Error
                Trace.TraceError("Error : " & loEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw loEx
            Finally
                loWB = Nothing
            End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades in a fixed order, and the first failing rule decides the message: Watch Window hidden
    ''' gives D, no watch gives A, more than one watch gives B, and one watch not on $J$9 gives C.
    ''' Otherwise the score is 100. Every graded outcome, including a zero score, returns an Ok
    ''' state; only exceptions signal a fault. For example, two watches on J9 and K9 give a Count of
    ''' 2 and message B, even though one of them is correct.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim loSheetBilan As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim loRng As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim lowatch As Microsoft.Office.Interop.Excel.Watch = Nothing

        ' The ByRef result is always replaced with a new object, so any value the caller passed in
        ' is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' These lookups run before the Try, so an exception here propagates without the Test error
        ' number or the closing trace.
        loWB = My.Component.ApplicationManager.Application.ActiveWorkbook
        loSheetBilan = loWB.Sheets(1)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            If Not My.Component.ApplicationManager.Application.CommandBars.Item("Watch Window").Visible Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Both count branches return before Watches(1) is read, so the indexer below only runs
            ' when exactly one watch exists.
            If My.Component.ApplicationManager.Application.Watches.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf My.Component.ApplicationManager.Application.Watches.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Watches is indexed from 1, so this is the single watch that remains.
            lowatch = My.Component.ApplicationManager.Application.Watches(1)

            loRng = lowatch.Source
            ' Address with no arguments returns the absolute form without a sheet name, for
            ' example "$J$9". A watch on J9 of any sheet therefore passes, while a relative or
            ' multi-cell source such as "$J$9:$J$10" fails.
            If loRng.Address <> "$J$9" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the Watch Window is visible and the single watch's source is J9.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4510_Test_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loEx
        Finally
            loWB = Nothing
            loSheetBilan = Nothing
            loRng = Nothing
            lowatch = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs CommonTasks first. A state of None makes it close every file in the exercise and
    ''' template folders, and a failed close returns that close state; any other non-Ok state, or a
    ''' None whose close succeeded, is returned as is. When the state is Ok, it checks edit mode,
    ''' closes the working file and other files, restores the saved parameters, then closes the
    ''' folder files again.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
            Try
                Dim loReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    If loReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                        Dim loCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                        If loCloseReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return loCloseReadyState
                        End If
                    End If
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return loReadyState
                End If


                ' Checks edit mode again before anything is closed; a non-Ok state here leaves the
                ' files open and the user parameters unrestored.
                loReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return loReadyState
                End If

                ' This call's outcome is not checked, so the sequence always continues to
                ' CloseOtherFiles.
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                loReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return loReadyState
                End If

                ' Restores the parameters captured in PreInit before the final close of the
                ' exercise and template folders.
                My.Component.TestComplete.RestoreParamUser(Resources, Me.Paths.SourceFilePath, pioUserParameters)
                loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                If loReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return loReadyState
                End If

            Catch ex As Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Throw
            Catch ex As Exception
                Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
                loEx.ErrorNumber = enuExceptionNumber.AU4x4510_TestComplete_Error
                Trace.TraceError("Error : " & loEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Throw loEx
            End Try

        ' Reached only when every closing step returned Ok, and then defers to the base result.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
