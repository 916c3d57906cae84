' Drives one PowerPoint exercise through the plugin's lifecycle overrides, which are called in the
' order PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the
' environment and captures the user's application settings into pioUserParameters. Init copies the
' exercise file into the destination folder, opens it, and records presentation settings in the
' same object. TestComplete later uses that object to restore both sets of settings before closing
' files. PreTest and TestComplete return the first non-Ok ReadyState they meet, while Test grades
' the tagged shape on slide 1 into the Result it is handed. Each phase brackets itself with
' DebutTrace/FinTrace and wraps unexpected exceptions raised inside its Try in a
' WindowsApplicationException carrying that phase's error number.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports MSO = Microsoft.Office.Interop.PowerPoint
Imports [Of] = Microsoft.Office.Core

''' <summary>
''' Call order matters because pioUserParameters is filled in PreInit and then read in Init and
''' TestComplete. Calling either of those without a prior PreInit hands them whatever the field last
''' held, which is Nothing on a fresh instance.
''' </summary>
Friend Class AU2x4310
    Inherits V1.AssignedUnit.Manager

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers attached to the wrapped exception, one per lifecycle phase, so a logged
    ''' failure identifies the phase it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1310_PreInit_Error = 2031550
        AU2x1310_Init_Error = 2031551
        AU2x1310_InitComplete_Error = 2031552
        AU2x1310_PreTest_Error = 2031553
        AU2x1310_Test_Error = 2031554
        AU2x1310_TestComplete_Error = 2031555
    End Enum

#End Region ' Enumerations

#Region "Constructor & Destructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region ' Constructor & Destructor

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with one backed by pioPaths. This class reads it directly
    ''' (SourceFilePath, FullTemplatePath) and also indexed by Me.Resources to get the folder the
    ''' exercise file is copied into.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region   ' Properties

#Region "Shared routines"


#End Region  ' Shared routines

#Region "Private variables"

    ''' <summary>
    ''' Settings snapshot taken by SaveParamApplication in PreInit, passed to SaveParamPresentation
    ''' and FinalTasks in Init, and read back in TestComplete by the two Restore calls.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region ' Private variables

#Region "Overridable property"

#End Region ' Overridable property

#Region "Overridable Methods"

    ''' <summary>
    ''' Checks run in sequence and stop at the first non-Ok ReadyState, which is returned unchanged.
    ''' MyBase.PreInit is consulted only when every check passes.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim loResult As ReadyState

            ' Off PowerPoint
            loResult = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Checking the installation before emptying the template folder means a missing
            ' application leaves the folder untouched.
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loResult
            End If

            ' Empty template folder
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            ' Dialog Box Closed
            loResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' An early return here skips CommonTasks and SaveParamApplication, so
            ' pioUserParameters keeps its previous value.
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loResult
            End If

            ' Common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Save App Param
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own number, so it is rethrown as
            ' is with its stack. Any other exception is wrapped below with this phase's number and
            ' logged before being thrown.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            Dim loException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)

            loException.ErrorNumber = enuExceptionNumber.AU2x1310_PreInit_Error

            Trace.TraceError("Error : " + loException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies File_SourceName_1 from the source folder to the destination folder under the name
    ''' File_DestinationName_1, then opens that copy. The presentation settings are saved before
    ''' FinalTasks modifies the configuration, so TestComplete has the originals to restore. For
    ''' example, with destination folder D and name N, the file opened is the full path of D
    ''' combined with N.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim loFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim loFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim loResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim moPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            loFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Paths(Me.Resources)

            loFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
            Me.Resources.GetStringValue("File_SourceName_1"), _
            Me.Resources.GetStringValue("File_DestinationName_1"))

            ' The list holds this single pair, so it is the only file handed to FileCopy.
            loFolderInfos.FileInfosList.Add(loFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            ' Show application before opening user file, otherwise busy dialog box hanged
            My.Component.ApplicationManager.Application.Activate()

            ' Open file
            moPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                              Path.GetFullPath( _
                              Path.Combine(loFolderInfos.DestinationFolder, _
                              Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Maximizing goes through ActiveWindow, so it is skipped when Open returned Nothing;
            ' the save and final tasks below still run.
            If moPresentation IsNot Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSO.PpWindowState.ppWindowMaximized

            End If

            ' To save the initial configuration
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Modify the configuration
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception

            Dim loException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

            loException.ErrorNumber = enuExceptionNumber.AU2x1310_Init_Error

            Trace.TraceError("Error : " + loException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loException
        Finally


            ' Only local references are cleared; the opened presentation stays open in PowerPoint
            ' for the later phases.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loResult = Nothing
            moPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Acts on the active presentation only when at least one presentation is open. With none open
    ''' it does nothing and falls through to MyBase.InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' The steps run in order: common tasks, normal view on slide 1, untagging shapes on
            ' slide 1, then a save through the FileSave ribbon command so the prepared state is
            ' written to the copy.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim ActivePresentation As PPT.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' Common tasks
                My.Component.InitComplete.CommonTasks(ActivePresentation)

                ' To assign an Active slide and redisplay the slide
                My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)

                ' Untag calculated values
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' save the file
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim loException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

            loException.ErrorNumber = enuExceptionNumber.AU2x1310_InitComplete_Error

            Trace.TraceError("Error : " + loException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Chains five checks in a fixed order and returns the first non-Ok ReadyState: common tasks,
    ''' locating the working copy by its full path, whether it is active, its tags, and whether
    ''' slides were added or deleted. Reaching the end means all five passed, and MyBase.PreTest
    ''' supplies the result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim moPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim loResult As ReadyState

            ' Common tasks
            loResult = My.Component.PreTest.CommonTasks(Me.Resources)
            ' CommonTasks runs before the application is activated, so a non-Ok result here
            ' returns without touching PowerPoint.
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResult
            End If

            ' PowerPoint actif
            My.Component.ApplicationManager.Activate()

            ' Get current presentation
            loResult = My.Component.PreTest.GetPresentation(Me.Resources, moPresentation, Path.GetFullPath(Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' moPresentation enters GetPresentation as Nothing, and the following checks receive
            ' whatever the variable holds after this call.
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResult
            End If

            ' Is presentation active
            loResult = My.Component.PreTest.IsPresentationActive(Me.Resources, moPresentation)
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResult
            End If

            '     Is tag OK
            loResult = My.Component.PreTest.TagOk(Me.Resources, moPresentation)
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResult

            End If


            '     Has the user added or deleted slides?
            loResult = My.Component.PreTest.SlidesOk(Me.Resources, moPresentation, 4)
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception

            Dim loException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)

            loException.ErrorNumber = enuExceptionNumber.AU2x1310_PreTest_Error

            Trace.TraceError("Error : " + loException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loException

        Finally

            moPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades slide 1: CheckPresentationShape finds the shape tagged by Var_TagRectangle, and the
    ''' branches below are tried in order, with the first match setting Score and Message. Every
    ''' graded outcome, pass or fail, returns an Ok ReadyState, so the grade travels only in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim moPresentation As PPT.Presentation = Nothing

        Dim loShapeState As Tools.Tag.ShapeState

        'Instanciation d'un objet tool tag
        Dim toolTag As New Tools.Tag()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a fresh Result before any check, so the caller never keeps a
        ' previous grade.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        moPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Dim ShapeIndex As Integer

        Try

            loShapeState = toolTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)

            ' ShapeIndex is the tagged shape's position within slide 1's Shapes and is used below
            ' to read its 3D settings.
            ShapeIndex = loShapeState.ShapeIndex

            ' less shape in slide
            If (loShapeState.LessShape = True) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Warning shape in slide has a level
            ElseIf loShapeState.ShapeLevel > 0 Then
                ' A shape with a level is rejected before its 3D settings are read, so
                ' Html_Response_Z wins even when the camera and lighting are correct.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' If perspective change
            ElseIf moPresentation.Slides(1).Shapes(ShapeIndex).ThreeD.PresetCamera <> [Of].MsoPresetCamera.msoCameraPerspectiveFront Or moPresentation.Slides(1).Shapes(ShapeIndex).ThreeD.PresetLighting <> [Of].MsoLightRigType.msoLightRigSoft Then
                ' Or does not short-circuit, so both camera and lighting are read, and a mismatch
                ' in either one fails. Example: a front perspective camera with a non-soft light
                ' rig lands here with Html_Response_B and score 0.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' Everything OK
            Else
                ' Reached only when the shape exists, has no level, and uses a front perspective
                ' camera with soft lighting. This path leaves the Try and returns Ok at the end.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception

            Dim loException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)

            loException.ErrorNumber = enuExceptionNumber.AU2x1310_Test_Error

            Trace.TraceError("Error : " + loException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loException

        Finally

            moPresentation = Nothing
            loShapeState = Nothing
            toolTag = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores and closes in a set order. Presentation settings are restored while the working
    ''' file is still open, and then that file is closed. Next come the other files, the application
    ''' settings, the open files in both working folders, and finally QuitAppForHiddenPresentation.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim loResult As ReadyState

            ' Common tasks
            loResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On None, files in both folders are closed first because PowerPoint may
                ' hold one locked. If that close fails, its state is returned instead of
                ' None.
                If loResult.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Close all file in jalralor folder because one of them locked by ppt
                    Dim loResult2 As ReadyState
                    ' Both the destination folder and the template folder are passed, the same
                    ' pair used on the normal path below.
                    loResult2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If loResult2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loResult2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loResult
            End If

            ' Restauration de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers : 
            loResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here leaves the application settings unrestored and the working folders
            ' unprocessed.
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loResult
            End If

            ' Restauration de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Close all file in jalralor folder
            loResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loResult
            End If

            ' Reached only when every earlier step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim loException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)

            loException.ErrorNumber = enuExceptionNumber.AU2x1310_TestComplete_Error

            Trace.TraceError("Error : " + loException.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region ' Overridable Methods

End Class
