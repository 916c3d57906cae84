' Grades one PowerPoint exercise through the lifecycle phases the base Manager drives: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the client and captures user
' settings into pioUserParameters. Init copies the exercise file into the working folder and opens
' it, and InitComplete tags slide 1 and saves. PreTest verifies the opened presentation, Test
' scores the tagged shape's rotation, and TestComplete restores the saved settings and closes the
' files. Each phase returns early with any non-Ok ReadyState from a helper, and wraps unexpected
' exceptions in a WindowsApplicationException carrying that phase's error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.PowerPoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.PowerPoint.My.Component
Imports Microsoft.Office.Core


''' <summary>
''' Overrides each lifecycle phase of the V1 AssignedUnit.Manager. Every override that completes
''' normally ends with the base implementation's ReadyState, except Test, which returns a new
''' ReadyState.
''' </summary>
Friend Class AU2x4315
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase builds when it wraps an
    ''' unexpected exception, with one member per phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1315_PreInit_Error = 2031599
        AU2x1315_Init_Error = 2031600
        AU2x1315_InitComplete_Error = 2031601
        AU2x1315_PreTest_Error = 2031602
        AU2x1315_Test_Error = 2031603
        AU2x1315_TestComplete_Error = 2031604
    End Enum

    ''' <summary>
    ''' User settings captured by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands them to
    ''' RestoreParamPresentation and RestoreParamApplication, so they stay unset if PreInit returned
    ''' early or threw before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Component.Paths type, stored in pioPaths. The indexed form
    ''' Paths(Resources) gives the working folder that Init copies into and that PreTest and
    ''' TestComplete read back.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks run in order and stop at the first non-Ok state, which is returned as is without
    ''' calling MyBase.PreInit. The template folder is emptied only once the application is known to
    ''' be installed, and the user settings are saved last.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim iocState As ReadyState

            'on vérifie que l'application est installé sur le client
            iocState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iocState
            End If

            'on vide le dossier des templates
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Runs after the template folder has been emptied, so a non-Ok result here leaves that
            ' folder empty and pioUserParameters unset.
            iocState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iocState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Must run on every successful PreInit, since Init and TestComplete read
            ' pioUserParameters.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch iocApplicationException As WindowsApplicationException
            ' Exceptions already of the application type pass through unchanged and keep their own
            ' error number; anything else is wrapped below with the PreInit code.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch iocException As Exception
            Dim iocApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), iocException)
            iocApplicationException.ErrorNumber = enuExceptionNumber.AU2x1315_PreInit_Error
            Trace.TraceError("Error : " + iocApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw iocApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise source file into the working folder under its destination name, opens
    ''' that copy in PowerPoint, then records presentation settings and runs final setup. The file
    ''' named by File_SourceName_1 goes from Paths.SourceFilePath to Paths(Resources) as
    ''' File_DestinationName_1, and the opened path is the full path of that folder combined with
    ''' that destination name.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iocFileInfos As FileInfos
        Dim iocFolderInfos As FolderInfos
        Dim iocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            iocFolderInfos = New FolderInfos
            iocFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            iocFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            iocFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            iocFolderInfos.FileInfosList.Add(iocFileInfos)

            ' Only the one exercise file is queued in the folder list before the copy.
            FileSystem.FileCopy(iocFolderInfos)

            'i18 : open the file; luckily work well with french or english version
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy with ReadOnly and Untitled both msoFalse, so the FileSave run later
            ' in InitComplete writes back to this same working file.
            iocPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                IO.Path.GetFullPath(IO.Path.Combine(iocFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse)

            ' The active window is maximized only when Open returned a presentation.
            If Not iocPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Both calls reuse the settings object PreInit filled, and SaveParamPresentation runs
            ' before FinalTasks.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch iocApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch iocException As Exception
            Dim iocApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), iocException)
            iocApplicationException.ErrorNumber = enuExceptionNumber.AU2x1315_Init_Error
            Trace.TraceError("Error : " + iocApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw iocApplicationException
        Finally
            iocFolderInfos = Nothing
            iocFileInfos = Nothing
            iocFolderInfos = Nothing
            iocPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Returns the base state untouched when no presentation is open. Otherwise it runs common
    ''' tasks on the active presentation, shows slide 1 in Normal view and tags the shapes of slide
    ''' 1. It then runs the built-in FileSave command so the tags are stored in the working file
    ''' before the test phases read it.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks( _
                    My.Component.ApplicationManager.Application.ActivePresentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch iocApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch iocException As Exception
            Dim iocApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), iocException)
            iocApplicationException.ErrorNumber = enuExceptionNumber.AU2x1315_InitComplete_Error
            Trace.TraceError("Error : " + iocApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw iocApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, in order, the common preconditions, that the working copy can be found, that it is
    ''' active, that its tag is present and that its slide count is right. The first non-Ok state is
    ''' returned without calling MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim iocState As ReadyState

            iocState = My.Component.PreTest.CommonTasks(Me.Resources)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocState
            End If

            'recupere la presentation
            My.Component.ApplicationManager.Activate()

            ' This path must match the one Init built from Paths(Resources) and
            ' File_DestinationName_1, or the working copy will not be the file checked.
            iocState = My.Component.PreTest.GetPresentation(Me.Resources, iocPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocState
            End If

            'verifie si la presentation est active
            iocState = My.Component.PreTest.IsPresentationActive(Me.Resources, iocPresentation)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocState
            End If

            'verifie si le tag existe
            iocState = My.Component.PreTest.TagOk(Me.Resources, iocPresentation)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocState
            End If

            'verifie le nombre de slides
            iocState = My.Component.PreTest.SlidesOk(Me.Resources, iocPresentation, 4)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocState
            End If


        Catch iocApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch iocException As Exception
            Dim iocApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), iocException)
            iocApplicationException.ErrorNumber = enuExceptionNumber.AU2x1315_PreTest_Error
            Trace.TraceError("Error : " + iocApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw iocApplicationException
        Finally
            iocPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the shape found on slide 1 by the Var_TagWordArt tag value. The answer earns 100 only
    ''' when that shape exists at level 0, has no 3-D rotation on any axis and has a flat Rotation
    ''' of exactly 15. Every other case scores 0, with the message chosen by the first failing
    ''' check. For example, RotationX 10 with Rotation 15 gives Html_Response_B, while no 3-D
    ''' rotation with Rotation 30 gives Html_Response_D.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iocShapeState As Tools.Tag.ShapeState

        Dim oTag As New Tools.Tag

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' A new Result is assigned to the ByRef parameter before any check, so the caller receives
        ' a fresh object on the early returns too.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Test reads the application's active presentation directly rather than the one PreTest
        ' located, so it grades whichever presentation is active.
        iocPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Dim shapeId As Integer
        Try
            ' check if shape pres
            iocShapeState = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagWordArt"), True)

            ' A set LessShape flag ends grading with score 0 and Html_Response_A before any shape
            ' index is read.
            If iocShapeState.LessShape Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                'sortie du processus
                Return New ReadyState

            End If

            ' shape not in the tag layer
            If iocShapeState.ShapeLevel > 0 Then
                ' A ShapeLevel above 0 fails with Html_Response_Z; only level 0 goes on to the
                ' rotation checks.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_Z")
                Return New ReadyState
            End If

            ' ShapeIndex is the 1-based index into slide 1's Shapes collection for every rotation
            ' read below.
            shapeId = iocShapeState.ShapeIndex

            ' Runs before the flat-rotation checks, so any non-zero 3-D axis fails with
            ' Html_Response_B even when Rotation is 15. The conditions are joined with Or rather
            ' than OrElse, so all three axes are read each time.
            If iocPresentation.Slides.Item(1).Shapes.Item(shapeId).ThreeD.RotationX <> 0 Or _
                iocPresentation.Slides.Item(1).Shapes.Item(shapeId).ThreeD.RotationY <> 0 Or _
                iocPresentation.Slides.Item(1).Shapes.Item(shapeId).ThreeD.RotationZ <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState
            End If

            ' Rotation 0 gets its own message, Html_Response_C. Any other value but 15, such as
            ' 14.5 or 345, falls through to Html_Response_D below.
            If iocPresentation.Slides.Item(1).Shapes.Item(shapeId).Rotation = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState
            End If

            If iocPresentation.Slides.Item(1).Shapes.Item(shapeId).Rotation <> 15 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New ReadyState
            End If

            ' Reached only when every check passed. The failure messages come from resource keys,
            ' while the success message is the HtmlWellDone property.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch iocApplicationException As WindowsApplicationException
            Throw
        Catch iocException As Exception
            Dim iocApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), iocException)
            iocApplicationException.ErrorNumber = enuExceptionNumber.AU2x1315_Test_Error
            Trace.TraceError("Error : " + iocApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw iocApplicationException
        Finally
            iocPresentation = Nothing
            iocShapeState = Nothing
            oTag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path and each failed check all return a new default ReadyState, so the grade
        ' is carried by result.Score, not by the state.
        Return New ReadyState
    End Function

    ''' <summary>
    ''' When CommonTasks is not Ok, its state is returned; for None only, files in the working and
    ''' template folders are closed first, and a failing close state is returned instead. On Ok,
    ''' settings are restored and files closed in a fixed order, returning at the first failing
    ''' close step. PowerPoint is then quit for a hidden presentation and the base state returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim iocState As ReadyState

            iocState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If iocState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' For None, a non-Ok close result replaces the original state; a successful
                    ' close still returns the None state.
                    Dim iocCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If iocCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return iocCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return iocState
            Else
                'dans tous les cas on remet la presentation dans son etat initial
                My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

                'on verifie que la presentation est fermée
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                ' Presentation settings are restored and the working file closed before other
                ' files are closed. Application settings are restored only after CloseOtherFiles
                ' succeeds, so an early return here leaves them unrestored.
                iocState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return iocState
                End If

                'on restaure les parametres de l'application
                My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

                ' Closes files in the same working and template folders that PreInit emptied and
                ' Init copied into.
                iocState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                If iocState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return iocState
                End If

                ' Last step, reached only when every close step above returned Ok.
                My.Component.TestComplete.QuitAppForHiddenPresentation()

            End If

        Catch iocApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch iocException As Exception
            Dim iocApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), iocException)
            iocApplicationException.ErrorNumber = enuExceptionNumber.AU2x1315_TestComplete_Error
            Trace.TraceError("Error : " + iocApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw iocApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
