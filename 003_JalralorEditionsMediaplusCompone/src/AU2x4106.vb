' Sets up, grades and tears down one PowerPoint exercise as a sequence of phases. PreInit checks
' the application and open dialogs, empties the template folder and saves the application
' settings. Init copies the source presentation into the work folder, opens it maximized and saves
' the presentation settings. InitComplete moves to slide 2 and saves, PreTest checks the working
' presentation, Test scores slide count and slide tags, and TestComplete restores the settings and
' closes files. The settings object in pioUserParameters is created in PreInit and read by Init
' and TestComplete, so PreInit must have completed first.
Imports Jalralor.Editions.Common

Friend Class AU2x4106
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Enumérations"
    ''' <summary>
    ''' One error number per phase, consecutive from PreInit to TestComplete; a phase sets its
    ''' number only when it wraps an exception that is not already a WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4106_PreInit_Error = 2031346
        AU2x4106_Init_Error = 2031347
        AU2x4106_InitComplete_Error = 2031348
        AU2x4106_PreTest_Error = 2031349
        AU2x4106_Test_Error = 2031350
        AU2x4106_TestComplete_Error = 2031351
    End Enum
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, extended by Init's SaveParamPresentation, and
    ''' handed back to the restore calls in TestComplete; it stays Nothing if PreInit returned
    ''' early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private iStartTag As Integer
#End Region

#Region "Propriétés Publiques"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and casts the inherited pioPaths field, so this view and the base
    ''' class share one stored object; the cast throws InvalidCastException if that field holds a
    ''' different Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes Publiques"
    'PREINIT
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every early return and catch below calls FinTrace itself, so each started trace is
        ' closed before control leaves.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oResultState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok installation state is returned as is, before any folder is touched.
            oResultState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResultState
            End If
            ' The template folder is emptied only after the installation check has passed and
            ' before the dialog check.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            oResultState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResultState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Settings are captured only after CommonTasks, and this is the object TestComplete
            ' later restores with RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4106_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when both checks were Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function

    'INIT
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oSourceInfo As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oFileInfo As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oInitFileInfo As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Builds a single-file copy request: from SourceFilePath into the work folder given by
            ' the Paths default indexer, with file names read from resources.
            oSourceInfo = New Client.Plugin.Base.Component.FolderInfos()
            oSourceInfo.SourceFolder = Me.Paths.SourceFilePath
            oSourceInfo.DestinationFolder = Me.Paths(Resources)
            oFileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oSourceInfo.FileInfosList.Add(oFileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oSourceInfo)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy just made, built from the same destination folder and file name, as
            ' read-write, not untitled and with a window.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oSourceInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only if Open returned a presentation.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings go into the same object saved by PreInit, so PreInit must run
            ' first.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4106_Init_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oException
        Finally
            oSourceInfo = Nothing
            oFileInfo = Nothing
            oInitFileInfo = Nothing
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no presentation open, the setup steps and the save are skipped and the base
            ' result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oPres)
                ' Shows slide 2 in normal view, then the FileSave ribbon command writes the
                ' prepared state to the working file.
                Call My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4106_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oResultState As Client.Plugin.Base.AssignedUnit.ReadyState
            oResultState = My.Component.PreTest.CommonTasks(Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResultState
            End If

            My.Component.ApplicationManager.Activate()
            ' The path is the work folder plus the destination file name, the same file Init
            ' opened; oPres is then passed to the checks that follow.
            oResultState = My.Component.PreTest.GetPresentation(Resources, oPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResultState
            End If

            ' Checks run in order and the first non-Ok state is returned, so TagOk runs only on a
            ' presentation found and active.
            oResultState = My.Component.PreTest.IsPresentationActive(Resources, oPres)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResultState
            End If

            oResultState = My.Component.PreTest.TagOk(Resources, oPres)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResultState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4106_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        Finally
            ' Clearing oPres in Finally also runs on early returns and rethrows.
            oPres = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Caller's result is replaced by a new object; every graded outcome returns an Ok state, and
    ''' the grade lives only in Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As Tools.Tag = New Tools.Tag
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read outside the Try block, so a failure here is neither wrapped nor followed by
        ' FinTrace.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Les différents cas sont traités dans l'ordre d'importance
            If oPres.Slides.Count <> 4 Then
                result.Score = 0
                ' The slide count is substituted for #1 in the message; with 5 slides, #1 becomes
                ' 5.
                result.Message = Me.Resources.GetStringValue("Html_Response_A").Replace("#1", oPres.Slides.Count.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or does not short-circuit, so all three CheckTag calls run; slides are indexed from
            ' 1, and a mismatch on any of slides 1 to 3 gives response C.
            If Not oTag.CheckTag(oPres.Slides(1), "JALRALOR1") Or _
                Not oTag.CheckTag(oPres.Slides(2), "JALRALOR2") Or _
                Not oTag.CheckTag(oPres.Slides(3), "JALRALOR3") Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Substring(0, 8) throws ArgumentOutOfRangeException when the Identite tag has
            ' fewer than eight characters; that case is swallowed and grading goes on to the
            ' full score.
            Try
                ' Reached only with exactly four slides and correct tags on 1 to 3; an Identite
                ' value of JALRALOR4 starts with the prefix and scores 0, while Slide-0004 falls
                ' through to full score.
                If oPres.Slides(4).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch Ex As ArgumentOutOfRangeException
            End Try

            'Total des Bons résultats
            result.Score = 100
            ' Full marks need all three earlier checks to pass, in that order of priority.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4106_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        Finally
            oPres = Nothing
            oTag = Nothing
        End Try
        ' The trace for the full-score path is closed with Ok, while the zero-score paths close it
        ' with their response key.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' CommonTasks decides the path: Ok continues the teardown, None tries a close of the
            ' folder files first, and any other state returns at once.
            Dim oResultState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oResultState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On None the files in the work and template folders are closed first;
                    ' if that fails, its state is returned in place of None. Other non-Ok
                    ' states return without closing anything.
                    Dim oCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResultState
            End If

            ' Order matters here: presentation settings are restored, the working file is closed,
            ' other files are closed, then application settings are restored before the folder
            ' files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' The result of CloseWorkingFile is not checked; only CloseOtherFiles and
            ' CloseAllFilesInJalralorFolders can stop this phase early.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' A non-Ok state here returns before the application settings are restored.
            oResultState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResultState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes what remains open in the work folder and the template folder, returning a
            ' non-Ok state before the application is quit.
            oResultState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResultState
            End If
            ' Reached only when every checked teardown step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = enuExceptionNumber.AU2x4106_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after the full teardown has run.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes Privées"

#End Region
End Class
