' Runs one PowerPoint exercise through the base manager's phases. PreInit checks the application
' and saves its settings. Init copies and opens the exercise file and saves the presentation
' settings. InitComplete turns snap-to-grid on and saves the file, PreTest checks the opened file,
' and Test scores whether snap-to-grid was turned off. TestComplete restores the settings and
' closes files, using pioUserParameters, which PreInit and Init fill, so the phases must run in
' that order on one instance.
#Region "Imports"

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

#End Region

''' <summary>
''' Each phase override returns the first non-Ok ReadyState from its own checks, and returns the
''' base class result only when every check passed.
''' </summary>
Friend Class AU2x4303
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Class Member Declarations"

    '--- Declaration --- '
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Typed view of the base class field pioPaths. The getter casts on every read, so if pioPaths
    ''' holds an object of another type, every use of Paths fails with an InvalidCastException.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Exception Numbers"

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase. Only the first value is
    ''' explicit, so the rest count up by one: PreInit 2031483, Init 2031484, InitComplete 2031485,
    ''' PreTest 2031486, Test 2031487, TestComplete 2031488. Inserting a member in the middle shifts
    ''' every later number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x1303_PreInit_Error = 2031483
        AU2x1303_Init_Error
        AU2x1303_InitComplete_Error
        AU2x1303_PreTest_Error
        AU2x1303_Test_Error
        AU2x1303_TestComplete_Error
    End Enum

#End Region

#Region "Methods: Status Controls: Pre Initialization "

    '----------------------------------------------------------------------------------------
    ' Method   : PreInit
    ' Purpose  : Do all those important operations just before the initialisation phase.
    '------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below calls FinTrace first, so each DebutTrace is paired with exactly
        ' one closing trace, even on early returns and rethrows.
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try


            ' Stops before touching the file system if this check fails, and passes the returned
            ' state straight back so the caller sees the exact reason.
            Dim objReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Delete the content inside the folder Template
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Runs after the template folder has been emptied, so a failure here still leaves that
            ' folder cleared when the state is returned.
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Insertions 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save Param Screen and View 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with a bare
            ' Throw. This keeps their own error number and stack trace and avoids wrapping them a
            ' second time.
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with this phase's number (2031483 here) and logged
            ' through Trace.TraceError. The same two-branch pattern repeats in every phase below.
            Dim wex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x1303_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok. At this point pioUserParameters holds the
        ' application settings that TestComplete later restores.
        Return MyBase.PreInit
    End Function

#End Region

#Region "Methods: Status Controls: Initializiation "

    Public Overrides Function Init() As ReadyState

        Dim objFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objFoldersInfosDB As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'copy file
            objFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Copies File_SourceName_1 from the source folder into the working folder given by
            ' Paths(Resources), under the name File_DestinationName_1. PreTest later looks for the
            ' file at that same combined path.
            objFoldersInfos.SourceFolder = Paths.SourceFilePath
            objFoldersInfos.DestinationFolder = Paths(Resources)
            objFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFoldersInfos.FileInfosList.Add(objFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFoldersInfos)
            My.Component.ApplicationManager.Application.Activate()

            ' Open the PowerPoint presentation
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Maximize the presentation Window
            If Not objPresentation Is Nothing Then
                ' The maximize step acts on the application's ActiveWindow, not on
                ' objPresentation's own window. It therefore relies on the file opened just above
                ' being the active one, which the Activate call before the open helps ensure.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '--- Save Parameters for Presentation ---'
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ' Runs after SaveParamPresentation, so pioUserParameters already carries both the
            ' application and the presentation settings when it is passed on here.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x1303_Init_Error
            Trace.TraceError("Error : " & wex.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            ' Only the local references are dropped; the presentation itself stays open. The later
            ' phases find it again through ActivePresentation or PreTest.GetPresentation.
            objFoldersInfos = Nothing
            objFileInfos = Nothing
            objFoldersInfosDB = Nothing
            objPresentation = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#Region "Methods: Status Controls: Initializiation Complete "

    Public Overrides Function InitComplete() As ReadyState

        Dim objTag As New Tag

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Everything inside is skipped when no presentation is open, and the phase then returns
        ' the base result without raising an error.
        Try

            'Modification ---'
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Set the reference to the active Presentation Object
                Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
                objPresentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(objPresentation)
                'setting the view the Slide normal on the screen
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                ' After the shapes are tagged, snap-to-grid is forced on and the file is saved
                ' through the FileSave ribbon command. This creates the starting state that the
                ' user is expected to undo, and PreTest.TagOk later checks the tags set here.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                'activate the SnapToGrid
                My.Component.ApplicationManager.Application.ActivePresentation.SnapToGrid = MsoTriState.msoTrue
                'Enregistre automatique
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x1303_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        Finally
            objTag = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Methods: Status Controls: PreTest "

    Public Overrides Function PreTest() As ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Checks run in a fixed order, and the first non-Ok state is returned at once. Later
            ' checks therefore assume the earlier ones passed: for example, TagOk and SlidesOk
            ' only make sense once GetPresentation has found the file.
            Dim objReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Activation of the application Windows
            My.Component.ApplicationManager.Activate()

            ' objPresentation starts as Nothing here and is only handed on to the later checks, so
            ' those checks depend on GetPresentation setting it to the copy made in Init at the
            ' working folder plus File_DestinationName_1.
            objReadyState = My.Component.PreTest.GetPresentation(Resources, objPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test if the PowerPoint presentation is active.
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, objPresentation)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test the tags of the shapes
            objReadyState = My.Component.PreTest.TagOk(Resources, objPresentation)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test the slides of the presentation
            objReadyState = My.Component.PreTest.SlidesOk(Resources, objPresentation, 4)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x1303_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        Finally
            objPresentation = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "Methods: Status Controls: Test "

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced on every call, so any object the caller passed in is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This read sits outside the Try, so an exception raised here reaches the caller as it is,
        ' without the Test error number and without a closing trace.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Test if SnapToGrid is not active
            If (objPresentation.SnapToGrid = True) Then
                ' SnapToGrid is an MsoTriState, and VB converts True to -1, so only msoTrue (-1)
                ' matches. That value means the setting forced on in InitComplete was left on: the
                ' score is 0 with the Html_Response_A message. The returned state is still Ok,
                ' because a wrong answer is reported through result, not through ReadyState.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Any other SnapToGrid value, for example msoFalse (0), falls through to here and
            ' scores 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x1303_Test_Error
            Trace.TraceError("Error : " & wex.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        Finally
            objPresentation = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Methods: Status Controls: Test Complete"

    Public Overrides Function TestComplete() As ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' CommonTasks runs before any restore step, so a non-Ok result here skips every
            ' restore and close step that follows.
            Dim objReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' On None the working and template folders are still closed. A failure
                ' there wins; otherwise the original None state is returned. On any non-Ok
                ' state the settings saved in pioUserParameters are not restored by this
                ' method.
                If (objReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim objReadyStateFolders As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (objReadyStateFolders.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyStateFolders
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            '---Resume originals parameters of the Presentation 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '---Close working file---'
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '---Close Various presentation (no save) opened by the student---'
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure while closing other files returns before RestoreParamApplication, which
            ' leaves the application settings unrestored.
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            '--- Resume originals parameters of the application ---'
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '--- Close all files in the working folder and Template folder ---'
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This close step runs after RestoreParamApplication, so the application settings are
            ' already restored if this check fails and returns early.
            If (objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Reached only after every earlier close step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Exceptions.WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x1303_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Methods: Default "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

End Class
