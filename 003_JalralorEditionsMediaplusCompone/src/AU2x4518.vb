' Grades a PowerPoint exercise on slide transitions through six lifecycle phases that the plugin
' host calls in order. In PreInit the host application is checked, the template folder is emptied
' and the user's application settings are captured. Init copies two resource files into the
' working folder, opens the first as the presentation and records presentation settings.
' InitComplete prepares the view and saves, and PreTest checks that the working presentation is in
' a gradable state. Test scores every slide's transition and sound, and TestComplete restores the
' captured settings and closes files. PreInit stores pioUserParameters, which Init and
' TestComplete read, so PreInit must run first.
#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

#End Region

Friend Class AU2x4518
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enum "

#Region " enuExceptionNumber "
    ''' <summary>
    ''' One error number per phase, from 2031976 for PreInit to 2031981 for TestComplete. Each is
    ''' set on the WindowsApplicationException that wraps an unexpected failure in that phase, so
    ''' the logged error names the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x4518_PreInit_Error = 2031976
        AU2x4518_Init_Error = 2031977
        AU2x4518_InitComplete_Error = 2031978
        AU2x4518_PreTest_Error = 2031979
        AU2x4518_Test_Error = 2031980
        AU2x4518_TestComplete_Error = 2031981

    End Enum
#End Region

#End Region

#Region " Properties "

#Region " Guid "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
#End Region

#End Region

#Region " PreInit "
    ''' <summary>
    ''' Each gate calls its helper once to test the state and, when that state is not Ok, calls the
    ''' helper again to produce the return value. The returned ReadyState therefore comes from the
    ''' second call, not from the one that was tested.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)

        Try

            If My.Component.PreInit.isApplicationInstalled(Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreInit.isApplicationInstalled(Resources)
            End If

            ' The template folder is emptied only after the application is known to be installed,
            ' and before the dialog box check.
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            If My.Component.PreInit.IsDialogBoxClosed(Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreInit.IsDialogBoxClosed(Resources)
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The captured settings are kept for the whole unit: Init passes them to
            ' SaveParamPresentation and FinalTasks, and TestComplete restores both the
            ' presentation and the application settings from them.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType]().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4518_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
        ' When every gate passes, the result comes from the base class PreInit.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)

        Dim NewFileInfos As Base.Component.FileInfos
        Dim NewFolderInfos As Base.Component.FolderInfos
        Dim Folderinfos As Base.Component.FolderInfos
        Dim oPowerpoint As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            ' Maps the shared source folder to this unit's working folder, Paths.Item(Resources).
            ' Both file pairs below are copied into that folder by the single FileCopy call.
            NewFolderInfos = New Base.Component.FolderInfos
            NewFolderInfos.SourceFolder = Paths.SourceFilePath
            NewFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' File 1 is the presentation that is opened below and checked later by PreTest and
            ' Test.
            NewFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            NewFolderInfos.FileInfosList.Add(NewFileInfos)

            ' File 2's destination name is the sound name Test expects on every slide, compared
            ' case-insensitively. It has to be copied here so the student can pick it.
            NewFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            NewFolderInfos.FileInfosList.Add(NewFileInfos)

            Base.Component.FileSystem.FileCopy(NewFolderInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy in the working folder, not the source file. GetFullPath turns the
            ' combined path into an absolute one before it reaches PowerPoint.
            oPowerpoint = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(NewFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The window is maximized only when Open returned a presentation. Otherwise the method
            ' goes on to the settings steps without maximizing.
            If oPowerpoint IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Relies on pioUserParameters having been filled by PreInit on this same instance.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType]().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4518_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw e
        Finally
            ' Only local references are cleared here, including the presentation reference. The
            ' presentation stays open in PowerPoint for the student.
            NewFolderInfos = Nothing
            NewFileInfos = Nothing
            Folderinfos = Nothing
            oPowerpoint = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Runs only when at least one presentation is open, and then works on the active one, not on a
    ''' path. With no presentation open the method falls through to the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)

        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim oCurrentPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oCurrentPresentation)
                ' Puts the active window in normal view at slide 1. The exact meaning of the flag
                ' is defined inside ActiveSlide.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                ' Runs PowerPoint's built-in Save command so the prepared state is written to the
                ' working file before the student starts.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType]().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4518_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Gates run in a fixed order and the first non-Ok state is returned. The order is common
    ''' checks, then activating the application, then locating the working presentation by its full
    ''' path, then active, tag and slide checks on that presentation.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)

        Dim oPowerpoint As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            If My.Component.PreTest.CommonTasks(Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreTest.CommonTasks(Resources)
            End If

            My.Component.ApplicationManager.Activate()

            ' The path is rebuilt exactly as Init built it, from the working folder and
            ' File_DestinationName_1. The two must stay in step, or the presentation will not be
            ' found.
            If My.Component.PreTest.GetPresentation(Resources, oPowerpoint, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1")))).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreTest.GetPresentation(Resources, oPowerpoint, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            End If

            If My.Component.PreTest.IsPresentationActive(Resources, oPowerpoint).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreTest.IsPresentationActive(Resources, oPowerpoint)
            End If

            If My.Component.PreTest.TagOk(Resources, oPowerpoint).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreTest.TagOk(Resources, oPowerpoint)
            End If

            ' The literal 7 is passed straight to SlidesOk. Any change here must match what that
            ' helper expects.
            If My.Component.PreTest.SlidesOk(Resources, oPowerpoint, 7).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.PreTest.SlidesOk(Resources, oPowerpoint, 7)
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType]().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4518_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw e
        Finally
            oPowerpoint = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Result is replaced with a fresh instance, so a caller never sees an earlier score. Every
    ''' graded outcome, pass or fail, returns an Ok ReadyState, and Score and Message carry the
    ''' verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim oPowerpoint As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Grades whatever presentation is active, not the one PreTest located by path.
        oPowerpoint = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' Slides.Range covers all slides, so a transition property reads as mixed when slides
            ' differ. The checks run in order: no effect gives A, mixed effects give C, a uniform
            ' effect other than UncoverRight gives D, mixed sounds give F, a uniform sound that is
            ' not a file gives B, and a wrong file name gives E. For example, if slides 1 to 3 use
            ' UncoverRight but slide 4 uses Fade, the effect reads mixed and the answer is C with
            ' score 0.
            If oPowerpoint.Slides.Range.SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectNone Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oPowerpoint.Slides.Range.SlideShowTransition.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectMixed Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oPowerpoint.Slides.Range.SlideShowTransition.EntryEffect <> Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectUncoverRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oPowerpoint.Slides.Range.SlideShowTransition.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundEffectsMixed Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oPowerpoint.Slides.Range.SlideShowTransition.SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' PowerPoint collections are 1-based, so the loop runs from 1 to Slides.Count. The
                ' first slide whose sound name differs from the copied file's destination name,
                ' ignoring case, fails with E. For example, "Ding.WAV" matches "ding.wav", but
                ' "ding2.wav" does not.
                For intCpt As Integer = 1 To oPowerpoint.Slides.Count
                    If oPowerpoint.Slides.Item(intCpt).SlideShowTransition.SoundEffect.Name.ToLower <> Resources.GetStringValue("File_DestinationName_2").ToLower Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Html_Response_E")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If

            ' Score 100 is reached only when no branch above returned, meaning every slide has the
            ' expected effect and the expected sound file.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' This phase's catch blocks write no end trace, unlike the other phases. Wrapping and
            ' tagging otherwise work the same way, using the Test number.
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & [GetType]().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4518_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            Throw e
        Finally
            oPowerpoint = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)

        Try
            ' CommonTasks is called up to three times in this block: once to test for not-Ok, once
            ' to test for None, and once to produce the returned state.
            If My.Component.TestComplete.CommonTasks(Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only a None state closes the files in the working and template folders
                ' before returning. Any other state that is not Ok is returned with those
                ' files left open.
                If My.Component.TestComplete.CommonTasks(Resources).ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    If My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                        Return My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.TestComplete.CommonTasks(Resources)
            End If

            ' Presentation settings are restored while the working file is still open. The working
            ' file is then closed, and its returned state is not checked.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Unlike CloseWorkingFile, a non-Ok result from CloseOtherFiles stops the phase before
            ' the application settings are restored.
            If My.Component.TestComplete.CloseOtherFiles(Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.TestComplete.CloseOtherFiles(Resources)
            End If

            ' Application settings are restored only after the presentation files have been
            ' handled.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Clears any file left open from the working folder or the template folder before the
            ' final quit. A non-Ok result is returned, and in that case the quit below does not
            ' run.
            If My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources).ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
                Return My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType]().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4518_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod().Name)
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Méthodes privées "

    ''' <summary>
    ''' Filled by PreInit and read by Init and TestComplete. It is Nothing on any instance where
    ''' PreInit has not completed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Hides the base Paths member with a typed view of the base field pioPaths, so that
    ''' FullTemplatePath, Item and SourceFilePath are reachable here. The getter's CType throws if
    ''' pioPaths holds an object that is not Component.Paths. The setter writes straight to the base
    ''' field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

End Class
