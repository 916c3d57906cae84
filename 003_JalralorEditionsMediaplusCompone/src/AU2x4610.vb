' Runs one PowerPoint exercise through the manager's lifecycle and scores whether the user turned
' on document encryption. PreInit checks the environment, empties the template folder and captures
' the user's application settings into pioUserParameters. Init copies the exercise file into the
' working folder, opens it maximized and hands the same parameters to the presentation helpers.
' InitComplete saves it, PreTest checks that it is usable, and Test reads the encryption button
' state. TestComplete restores the settings and closes files, so the steps must run in this order.
' Each step rethrows WindowsApplicationException unchanged and wraps any other exception with its
' own number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Office = Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports PluginInterfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.Diagnostics
Imports System.IO

Class AU2x4610
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled only by SaveParamApplication in PreInit, then passed to SaveParamPresentation and
    ''' FinalTasks in Init and to both restore calls in TestComplete. If PreInit has not run, those
    ''' calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Component information"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base paths with a typed view of the base field pioPaths, which the setter also
    ''' writes. The CType throws if pioPaths holds some other type. Callers use it directly for
    ''' SourceFilePath and FullTemplatePath, and with Resources as an argument to get the folder the
    ''' exercise file is copied to.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Component steps"

    ''' <summary>
    ''' Each check that is not Ok is returned at once, which skips MyBase.PreInit. The install check
    ''' comes first, so the template folder is emptied only when the application is present.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim roReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return roReadyState
            End If
            ' Runs before the dialog check, so the template folder is already empty even when that
            ' check then returns a non-Ok state.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            roReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return roReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' This is the only place pioUserParameters is assigned; later steps depend on it.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim loException As New WindowsApplicationException _
                    ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loException.ErrorNumber = enuExceptionNumber.AU2x4610_PreInit_Error
            Trace.TraceError("Error : " & loException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw loException
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok, and the base result then becomes this step's
        ' result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim roFolderInfos As FolderInfos
        Dim roFileInfos As FileInfos
        Dim roRootFolderInfos As FolderInfos
        Dim loNewPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString, "Init")

        Try
            roFolderInfos = New FolderInfos
            ' One source folder, one destination folder and a single file pair are queued, so
            ' FileCopy copies just one file.
            roFolderInfos.SourceFolder = Paths.SourceFilePath
            roFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The destination name key File_DestinationName_1 is read again for the Open path and
            ' in PreTest, so both steps find the same copied file.
            roFileInfos = New FileInfos( _
                    Me.Resources.GetStringValue("File_SourceName_1"), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))
            roFolderInfos.FileInfosList.Add(roFileInfos)

            FileSystem.FileCopy(roFolderInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' GetFullPath makes the combined path absolute. By the Presentations.Open argument
            ' order, the file opens writable (ReadOnly false), under its own name (Untitled false)
            ' and in a visible window (WithWindow true).
            loNewPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                        System.IO.Path.GetFullPath(IO.Path.Combine(roFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), _
                        Microsoft.Office.Core.MsoTriState.msoFalse, _
                        Microsoft.Office.Core.MsoTriState.msoFalse, _
                        Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The maximize is skipped when Open returns Nothing. Otherwise it applies to
            ' ActiveWindow, which is taken to be the window just opened.
            If Not loNewPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Runs after the file is open, so the presentation-level settings saved here are those
            ' in effect with the exercise file loaded.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim loException As WindowsApplicationException = _
                    New WindowsApplicationException _
                    ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loException.ErrorNumber = enuExceptionNumber.AU2x4610_Init_Error
            Trace.TraceError("Error : " & loException.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw loException

        Finally
            ' These run on success and on failure alike. They only drop the local references,
            ' including the COM presentation, and do not close the file.
            roFolderInfos = Nothing
            roFileInfos = Nothing
            roRootFolderInfos = Nothing
            loNewPresentation = Nothing

        End Try
        FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' When no presentation is open, the tasks and the save are both skipped and the base result is
    ''' still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                ' Runs the ribbon's FileSave command on the active presentation, so the copy on
                ' disk matches the state left by CommonTasks.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch We As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim loException As New WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loException.ErrorNumber = enuExceptionNumber.AU2x4610_InitComplete_Error
            Trace.TraceError("Error : " & loException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loException

        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok state is returned. The presentation
    ''' variable is filled through GetPresentation, then checked for being active, for its tag and
    ''' for its slides.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim roPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim roReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If

            ' The lookup path is built from the same folder and File_DestinationName_1 key as the
            ' Open call in Init.
            My.Component.ApplicationManager.Activate()
            roReadyState = My.Component.PreTest.GetPresentation(Me.Resources, roPresentation, System.IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If

            roReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, roPresentation)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If

            roReadyState = My.Component.PreTest.TagOk(Me.Resources, roPresentation)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If


            ' The literal 4 is fixed for this unit and passed to SlidesOk as its third argument.
            roReadyState = My.Component.PreTest.SlidesOk(Me.Resources, roPresentation, 4)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If

        Catch We As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim loException As New WindowsApplicationException _
                    ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loException.ErrorNumber = enuExceptionNumber.AU2x4610_PreTest_Error
            Trace.TraceError("Error : " & loException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw loException

        Finally
            roPresentation = Nothing

        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced with a new object, so whatever the caller passed in is discarded.
    ''' The outcome is only the score, either 0 or 100, and both branches return Ok rather than
    ''' MyBase.Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As PluginInterfaces.AssignedUnit.Result) As ReadyState
        DebutTrace(Me.GetType.ToString, "Test")
        result = New PluginInterfaces.AssignedUnit.Result
        Try

            ' GetPressedMso reports whether the FileDocumentEncrypt ribbon toggle is pressed. When
            ' it is not, the score is 0 and the message comes from the Html_Response_A resource.
            ' Otherwise the score is 100 with the shared well-done text.
            If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileDocumentEncrypt") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch We As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim loException As New WindowsApplicationException _
                    ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            loException.ErrorNumber = enuExceptionNumber.AU2x4610_Test_Error
            Trace.TraceError("Error : " & loException.ToString)
            ' Unlike the other steps, FinTrace is not called on this path before the throw.
            Throw loException

        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup runs in this order: presentation settings are restored while the working file is
    ''' still open, then working file 1 is closed. Then other files are closed, application settings
    ''' are restored, all files in the working and template folders are closed, and finally the
    ''' application is quit for a hidden presentation. Any non-Ok state stops the sequence there.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim roReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, the files in the working and template folders are closed
                ' first. If that fails, its state is returned instead of the one from
                ' CommonTasks.
                If roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim roCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not roCloseReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return roCloseReadyState
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If

            ' Uses the parameters captured in PreInit and saved in Init, so this must come before
            ' the working file is closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            roReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If

            ' Application settings are restored only after CloseOtherFiles returned Ok. A failure
            ' there leaves them as the exercise set them.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            roReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If Not roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If
            ' Reached only when every close step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch We As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim loException As New WindowsApplicationException _
                    ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loException.ErrorNumber = enuExceptionNumber.AU2x4610_TestComplete_Error
            Trace.TraceError("Error : " & loException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loException

        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

    ''' <summary>
    ''' One wrapper error number per lifecycle step, with consecutive values in call order from
    ''' PreInit to TestComplete. Each is set only on exceptions that were not already
    ''' WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4610_PreInit_Error = 2032043
        AU2x4610_Init_Error = 2032044
        AU2x4610_InitComplete_Error = 2032045
        AU2x4610_PreTest_Error = 2032046
        AU2x4610_Test_Error = 2032047
        AU2x4610_TestComplete_Error = 2032048
    End Enum

End Class
