' Runs one assessed PowerPoint task through the plugin lifecycle: PreInit, Init, InitComplete,
' PreTest, Test, then TestComplete. PreInit checks the environment, empties the template folder
' and saves the user's application settings into pioUserParameters. Init copies the exercise file
' into the working folder and opens it, and InitComplete saves it. PreTest finds that same working
' file again and checks it, Test scores whether the active presentation is marked final, and
' TestComplete restores the saved settings and closes files. Each phase returns a helper's non-OK
' ReadyState at once, passes helper WindowsApplicationExceptions through unchanged and wraps any
' other exception with a phase-specific ErrorNumber.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x4609
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each value is set as ErrorNumber only in the general catch branch of the phase with the same
    ''' suffix, so a logged number tells which lifecycle phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4609_PreInit_Error = 2032037
        AU2x4609_Init_Error = 2032038
        AU2x4609_InitComplete_Error = 2032039
        AU2x4609_PreTest_Error = 2032040
        AU2x4609_Test_Error = 2032041
        AU2x4609_TestComplete_Error = 2032042
    End Enum

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and then used by SaveParamPresentation and
    ''' FinalTasks in Init and by both Restore calls in TestComplete. It is only assigned when every
    ''' PreInit check returns OK.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base Paths with the PowerPoint-specific type, so this class can use
    ''' FullTemplatePath, SourceFilePath and the folder lookup taking Resources. Both accessors read
    ''' and write the same pioPaths field, so values set through the base are seen here too.
    ''' </summary>
    Protected Shadows Property Paths() As Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first non-OK state. The template folder is
    ''' emptied only after the installed-application check passes. The parameter snapshot is taken
    ''' last, after all checks and CommonTasks have run.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        '   write method debug trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Check if expected applications are installed
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' The non-OK state is returned as it is, so the caller gets the exact reason from the
            ' helper. The end trace is written before each early return so every start trace has a
            ' matching end trace.
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Write Method End trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If
            'Empty Template Folder
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            'Check if Dialog Box is closed 
            rs = My.Component.PreInit.IsDialogBoxClosed(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
            ' The dialog check runs after the template folder was emptied, so returning here still
            ' leaves that folder empty.
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write Method End trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

            My.Component.PreInit.CommonTasks(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).ApplicationProcessName, CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

            'Save application's parameters
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch WinAppExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Write debug trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A plain Throw keeps the original stack trace and the ErrorNumber that a helper set,
            ' so the exception is not wrapped a second time.
            Throw
        Catch exGen As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' that carries the PreInit number. It is logged through Trace.TraceError and then
            ' thrown to the caller.
            Dim WinAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exGen)
            WinAppExcept.ErrorNumber = enuExceptionNumber.AU2x4609_PreInit_Error
            Trace.TraceError("Error : " & WinAppExcept.ToString)
            ' write method end trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinAppExcept
        End Try
        ' Write Method End trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned OK, so the base class gives the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy with a window and maximizes
    ''' it. It then saves the presentation settings and runs the shared final tasks with the
    ''' parameters kept from PreInit.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        '   write method debug trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '   declare local variables
        Dim poioFileCopyInfos As FolderInfos
        Dim poioFileInfos As FileInfos
        Dim sourceFilePath As FolderInfos
        Dim poCurrentPresentation As Presentation = Nothing

        '   wrap all unknown errors
        Try

            ' The copy takes one file from Paths.SourceFilePath into the working folder that Paths
            ' gives for these Resources.
            poioFileCopyInfos = New FolderInfos
            poioFileCopyInfos.SourceFolder = Me.Paths.SourceFilePath
            poioFileCopyInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The source and destination names both come from resource keys. The destination name
            ' must match the file name that the Open call below and PreTest build, or they will
            ' look for a file that was never copied.
            poioFileInfos = New FileInfos(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            poioFileCopyInfos.FileInfosList.Add(poioFileInfos)

            'Copy the file
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(poioFileCopyInfos)
            'Open source and destination files
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file by its full path in the working folder. The flags ask for a
            ' read-write file, not opened as untitled, and shown with a window; a window is needed
            ' for the ActiveWindow call that follows.
            poCurrentPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(poioFileCopyInfos.DestinationFolder, CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation, and ActiveWindow is
            ' taken to be the newly opened file.
            If Not (poCurrentPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Save present param
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            'Common tasks
            My.Component.Init.FinalTasks(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), Me.Paths, Me.pioUserParameters)
        Catch WinAppExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            '   write method end trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exGen As Exception
            '   add error number and log error
            Dim WinAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exGen)
            WinAppExcept.ErrorNumber = enuExceptionNumber.AU2x4609_Init_Error
            Trace.TraceError("Error : " & WinAppExcept.ToString)
            '   write method end trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinAppExcept
        Finally
            '   free memory
            poioFileCopyInfos = Nothing
            ' The Finally block runs on success and on both catch paths, so these references are
            ' cleared before leaving Init.
            poioFileInfos = Nothing
            sourceFilePath = Nothing
            poCurrentPresentation = Nothing
        End Try

        '   write method end trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Write debug trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no presentation open, this phase does nothing and still returns the base state.
            ' With one or more open, the active presentation is set up and saved through the
            ' ribbon FileSave command, not through a Presentation method.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Set current presentation
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                ' Save current presentation 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch objExWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' write method end trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objEx As Exception
            ' add error number and log error
            Dim objExWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
            ' The message text is the same as the Init message, so only this ErrorNumber tells an
            ' InitComplete failure apart from an Init failure.
            objExWinApp.ErrorNumber = enuExceptionNumber.AU2x4609_InitComplete_Error
            Trace.TraceError("Error : " & objExWinApp.ToString)
            ' Write debug trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objExWinApp
        End Try
        ' Write debug trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Makes four checks in order: CommonTasks, GetPresentation, IsPresentationActive and TagOk.
    ''' Any non-OK state ends the phase at once, so a later check never runs on a presentation an
    ''' earlier check rejected.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim poPresentation As Presentation = Nothing
        ' Write debug trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write debug trace 
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            'Activate APPLICATION
            My.Component.ApplicationManager.Activate()
            'GET PRESENTATION
            rs = My.Component.PreTest.GetPresentation(Me.Resources, poPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' GetPresentation fills poPresentation by reference, using the same working folder and
            ' File_DestinationName_1 name that Init opened. The two checks below use that object,
            ' so they run only when this step returned OK.
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write debug trace 
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            'Activate presentation
            rs = My.Component.PreTest.IsPresentationActive(Me.Resources, poPresentation)
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write debug trace 
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' Is Tag OK ?
            rs = My.Component.PreTest.TagOk(Me.Resources, poPresentation)
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write debug trace 
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

        Catch objExWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Write debug trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exGen As Exception
            Dim objExWinApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exGen)
            objExWinApp.ErrorNumber = enuExceptionNumber.AU2x4609_PreTest_Error
            Trace.TraceError("Error : " & objExWinApp.ToString)
            ' Write debug trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objExWinApp
        Finally
            ' Only the local reference is cleared here. Test does not reuse it but reads
            ' ActivePresentation again.
            poPresentation = Nothing
        End Try
        ' Write debug trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The ByRef result is always replaced with a new Result, so any value the caller passed in is
    ''' lost. The presentation checked is whichever one is active, not one found by path.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim poPresentation As Presentation = Nothing
        '   write method debug trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '   write method parameters if needed
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        '   declare local variables
        poPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        '   wrap all unknown errors
        Try
            'Test 1, x1, presentation finale
            If Not poPresentation.Final Then
                ' A presentation that is not final is a normal wrong answer, not an error. It
                ' scores 0, gets the Html_Response_A message, ends the trace tagged
                ' Html_Response_A and still returns OK. A presentation marked final scores 100 and
                ' ends the trace tagged Ok.
                result.Score = 0
                result.Message = CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            result.Score = 100
            ' The success message is read from the HtmlWellDone property, while the failure
            ' message is looked up by key through GetStringValue.
            result.Message = Resources.HtmlWellDone
        Catch WinAppExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            '   write method end trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exGen As Exception
            '   add error number, acquire result and log error
            Dim WinAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exGen)
            ' Only exceptions raised inside the Try get this number. The ActivePresentation read
            ' above runs before the Try.
            WinAppExcept.ErrorNumber = enuExceptionNumber.AU2x4609_Test_Error
            Trace.TraceError("Error : " & WinAppExcept.ToString)
            ' write method end trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinAppExcept
        Finally
            '   free memory
            poPresentation = Nothing
        End Try

        '   write method end trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' Tears down the session in order: restore presentation settings, close the working file,
    ''' close other files, restore application settings, close files in the working and template
    ''' folders, then quit. A non-OK state from CloseOtherFiles or the folder close ends the phase
    ''' early, so the later steps are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rsCloseAll As Client.Plugin.Base.AssignedUnit.ReadyState
        '  Write trace
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The state from CommonTasks decides whether the full teardown runs at all.
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
            ' Only a None state triggers closing files in the working and template folders. Any
            ' other non-OK state is returned unchanged. If that close itself fails, its state
            ' is returned instead of rs.
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Closes files in the same working folder used by Init and the template folder
                    ' emptied in PreInit.
                    rsCloseAll = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), Me.Paths.FullTemplatePath(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
                    If Not rsCloseAll.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        ' Write debug trace
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsCloseAll
                    End If
                End If
                ' Write debug trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If
            'RESTORE PARAMS PRESENTATION
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            'CLOSE WORKING FILE
            My.Component.TestComplete.CloseWorkingFile(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager), 1)
            'CLOSE ALL FILES, ALL APPLICATION OPEN FILES ARE CLOSE
            rs = My.Component.TestComplete.CloseOtherFiles(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
            ' If this fails, RestoreParamApplication and the folder close below are skipped, so
            ' the application settings saved in PreInit are not restored.
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write debug trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If
            'RESTORE PARAMS APPLICATION
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)
            'CLOSE ALL JALRALOR FILES
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), Me.Paths.FullTemplatePath(CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)), CType(Me.Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))
            ' The folder close runs after the application settings are restored, so a failure here
            ' still leaves them restored.
            If Not rs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Write debug trace
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            'TEST COMPLETE
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch WinAppExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Write debug trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exGen As Exception
            ' add error number, acquire result and log error
            Dim WinAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exGen)
            WinAppExcept.ErrorNumber = enuExceptionNumber.AU2x4609_TestComplete_Error
            Trace.TraceError("Error : " & WinAppExcept.ToString)
            ' Write debug trace
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinAppExcept
        End Try
        ' Write debug trace
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every teardown step returned OK and the quit step raised no exception.
        Return MyBase.TestComplete()
    End Function
End Class
