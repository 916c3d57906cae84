' Runs one PowerPoint exercise through the lifecycle phases of the base manager class. PreInit
' checks the application and saves the user's settings. Init copies a source presentation into a
' working folder and opens it maximized. PreTest checks that the copied presentation is open,
' active and tagged. Test scores the answer by scanning the slides for a tag, and TestComplete
' restores the settings and closes the files. The pioUserParameters field carries the saved
' settings from PreInit through Init to TestComplete, so that order of calls is relied on. In each
' phase, a helper result other than Ok is returned at once, and the base implementation runs only
' after every check has passed.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports PPT = Microsoft.Office.Interop.PowerPoint


''' <summary>Handle the tasks of the associated-unit 2x.41.10.</summary>
Friend Class AU2x4110

    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Class variables"

    ''' <summary>
    ''' Set by PreInit from SaveParamApplication, handed to SaveParamPresentation and FinalTasks in
    ''' Init, and read back by RestoreParamPresentation and RestoreParamApplication in TestComplete;
    ''' it stays Nothing if PreInit returned or threw before the save step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private iStartTag As Integer

#End Region

#Region "Enumerations"

    ''' <summary>The enumeration contains all exception message numbers handled in this class.</summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value, so the next five count up by one: Init is
        ''' 2031367, InitComplete 2031368, PreTest 2031369, Test 2031370 and TestComplete 2031371,
        ''' while PresentationSaveOk is set apart at 2032105.
        ''' </summary>
        AU2x4110_PreInit_Error = 2031366
        AU2x4110_Init_Error
        AU2x4110_InitComplete_Error
        AU2x4110_PreTest_Error
        AU2x4110_Test_Error
        AU2x4110_TestComplete_Error
        AU2x4110_PresentationSaveOk_Error = 2032105
    End Enum

#End Region

#Region " Guid "

    ''' <summary>Gets the guid of the Au.</summary>
    ''' <returns>The guid </returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>Gets or sets the Paths object.</summary>
    ''' <value>The Paths object contains the folders used in this Au.</value>
    ''' <returns>A Paths object.</returns>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member of the same name, so calls made through this class see
            ' the Component.Paths type, whose SourceFilePath, FullTemplatePath and
            ' Paths(Resources) expressions give the folders that every phase below shares.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>Prepares data and tests the Au.</summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The checks run in a fixed order, and the first one that is not Ok is returned unchanged;
        ' only when all pass are settings saved and the base PreInit result returned.
        Try

            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            'Determines if PowerPoint is installed or not
            result = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If the application is not installed, nothing else runs: the template folder is not
            ' emptied and no settings are saved.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If


            'Empties the folder
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            'Is one dialog box opened ?
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' This check comes after the template folder has been emptied, so a dialog-box failure
            ' still leaves that folder empty.
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If


            'Common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)


            'Backs up the necessary user parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch epex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown as is, keeping its own error number and
            ' stack; only the trace is closed first.
            Throw


        Catch ex As Exception
            ' Any other exception is wrapped with a French message naming the runtime class, keeps
            ' the original as inner exception and gets the PreInit error number before being
            ' logged.
            Dim epe As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            epe.ErrorNumber = AU2x4110.enuExceptionNumber.AU2x4110_PreInit_Error
            Trace.TraceError("Error : " & epe.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw epe

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every check returned Ok, so the caller then gets whatever the base
        ' class decides.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>Initializes the work environment of the Au.</summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so that the Finally block can release them on every exit path.
        Dim poFileInfos As FileInfos
        Dim poFoldersInfos As FolderInfos
        Dim poFolderInfos As FolderInfos
        Dim ppOPresentation As PPT.Presentation = Nothing

        ' The copy must finish before Open, because the presentation opened below is the copy in
        ' the destination folder and not the source file.
        Try
            '_____________________________________________________________________________
            '
            '   Copy of the file to the working folder
            '_____________________________________________________________________________

            poFoldersInfos = New FolderInfos()

            ' The destination is Paths(Resources), the same folder that PreTest looks in and that
            ' TestComplete closes files in.
            poFoldersInfos.SourceFolder = Paths.SourceFilePath
            poFoldersInfos.DestinationFolder = Paths(Resources)

            ' The destination name comes from the File_DestinationName_1 resource, which is read
            ' again when opening here and in PreTest, so the copied name and the opened name
            ' always match.
            poFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            poFoldersInfos.FileInfosList.Add(poFileInfos)

            ' All entries in FileInfosList are copied from SourceFolder to DestinationFolder; only
            ' one entry is added here.
            FileSystem.FileCopy(poFoldersInfos)


            '_____________________________________________________________________________
            '
            '   Activation and opening of the file
            '_____________________________________________________________________________

            My.Component.ApplicationManager.Application.Activate()

            ' The full path is built from the destination folder plus the destination name; the
            ' file is opened writable, not as untitled, and with a visible window so the user can
            ' work in it.
            ppOPresentation = My.Component.ApplicationManager.Application.Presentations.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(poFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                                                                          ReadOnly:=Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                                          Untitled:=Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                                          WithWindow:=Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The maximize targets the application's ActiveWindow and is skipped when Open
            ' returned Nothing.
            If Not ppOPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized

            End If

            '   ________________________________________________________________________
            '
            '   Saves the user parameters
            '   ________________________________________________________________________
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Common tasks
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch epex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw


        Catch ex As Exception
            Dim epe As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            epe.ErrorNumber = AU2x4110.enuExceptionNumber.AU2x4110_Init_Error
            Trace.TraceError("Error : " & epe.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw epe

        Finally
            ' Clearing the local references on every path drops this method's hold on the
            ' PowerPoint COM objects, including when an exception is being rethrown.
            poFoldersInfos = Nothing
            poFileInfos = Nothing
            poFolderInfos = Nothing
            ppOPresentation = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Returned only after the copy, open and settings steps have finished without an
        ' exception.
        Return MyBase.Init()


    End Function

#End Region

#Region " PreTest "

    ''' <summary>Prepares data before the user starts a test.</summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' Starts as Nothing and is handed to GetPresentation, then used by IsPresentationActive
        ' and TagOk; the three calls depend on running in this order.
        Dim ppOPresentation As PPT.Presentation = Nothing

        ' Four gates run in sequence: common tasks, getting the presentation, the active check and
        ' the tag check; the first result that is not Ok ends PreTest with that result.
        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            '   Common tasks
            '   ____________________________________________________________________________________________
            result = My.Component.PreTest.CommonTasks(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            '   Active PowerPoint
            '   ____________________________________________________________________________________________
            My.Component.ApplicationManager.Activate()

            '   Get the opened presentation
            '   ____________________________________________________________________________________________
            result = My.Component.PreTest.GetPresentation(Resources, ppOPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built the same way as in Init, so the presentation looked up is the
            ' working copy opened there.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            '   Checks that the presentation is active
            '   ____________________________________________________________________________________________
            result = My.Component.PreTest.IsPresentationActive(Resources, ppOPresentation)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            '   Tag
            '   ____________________________________________________________________________________________
            result = My.Component.PreTest.TagOk(Resources, ppOPresentation)
            ' TagOk runs last and only after the presentation is known to be active.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If


        Catch epex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw


        Catch ex As Exception
            Dim epe As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            epe.ErrorNumber = AU2x4110.enuExceptionNumber.AU2x4110_PreTest_Error
            Trace.TraceError("Error : " & epe.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw epe

        Finally
            ppOPresentation = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when all four gates returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>Executes the test and manage the sending of the results if necessary.</summary>
    ''' <param name="result">Instance of the Result class.</param>
    ''' <returns>Return the result of the test and the message.</returns>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' pbResult turns True only when some slide still carries the deleted-slide tag, which
        ' marks the answer as wrong.
        Dim ppOPresentation As PPT.Presentation = Nothing
        Dim pbResult As Boolean = False

        'Tag class
        Dim poTag As Tag = New Tag()

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The ByRef result is replaced before any check, so the caller always gets a fresh Result
        ' object, even if a later step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read outside the Try, so an exception here is not wrapped with the Test error number and
        ' reaches the caller as thrown.
        ppOPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' PowerPoint slide collections are 1-based, so the loop runs from 1 to Count; with 0
        ' slides it does not run, pbResult stays False and the score becomes 100.
        Try
            '   Checks if the tag has been deleted
            '   ____________________________________________________________________
            For i As Integer = 1 _
                To ppOPresentation.Slides.Count

                ' The loop stops at the first slide for which CheckTag returns True with the
                ' Var_SlideTagDeleted value. One such slide left means the slide was not deleted.
                If poTag.CheckTag(ppOPresentation.Slides(i), Resources.GetStringValue("Var_SlideTagDeleted")) Then
                    pbResult = True
                    Exit For
                End If

            Next i

            If pbResult = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' A wrong answer is still a normal outcome. It returns the same ReadyState(Ok)
                ' as a correct one, and only Score and Message differ.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached when no slide matched: for example, if 5 slides remain and none carries the
            ' tag, Score is 100 with the well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch epex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw


        Catch ex As Exception
            Dim epe As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            epe.ErrorNumber = AU2x4110.enuExceptionNumber.AU2x4110_Test_Error
            Trace.TraceError("Error : " & epe.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw epe

        Finally
            ' Releases the presentation reference and the Tag helper whether the test returned
            ' early, finished or threw.
            ppOPresentation = Nothing
            poTag = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' A correct answer returns Ok; the score and message travel back in the ByRef result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>Restores the working environment and carries out optional actions at the end of the test.</summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        ' The order matters: the presentation settings are restored before the working file is
        ' closed, and the application settings before the folders are swept, so both restores act
        ' while their targets still exist.
        Try
            '   Common tasks
            '_____________________________________________________________________________
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None the working folders are still emptied of open files before
                ' returning. A failure while closing replaces the original result; otherwise
                ' the original fault result is returned.
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then

                    'Closes all the files
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            '   Closes the file
            '_____________________________________________________________________________
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Unlike the steps around it, no result is checked here, so execution goes on to
            ' CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '   Closes the other files
            '_____________________________________________________________________________
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here skips restoring the application settings and the folder sweep below.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            '   Restore the parameters
            '   ____________________________________________________________________
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '   Close all the files in the working folders
            '   ____________________________________________________________________
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Sweeps the working folder and the template folder, the same ones that PreInit
            ' empties and Init copies into.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            '   Quit the application if a presentation was opened with this application
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch epex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' Passes through unchanged after closing the trace, like the other phases.
            Throw

        Catch ex As Exception
            ' Other exceptions are wrapped with the TestComplete error number, logged, and thrown
            ' in place of the original.
            Dim epe As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            epe.ErrorNumber = AU2x4110.enuExceptionNumber.AU2x4110_TestComplete_Error
            Trace.TraceError("Error : " & epe.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw epe
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only after every cleanup step succeeded and the application quit step ran.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
