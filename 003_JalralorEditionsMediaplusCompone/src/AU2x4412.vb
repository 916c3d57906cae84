' Prepares, grades and cleans up a PowerPoint task through the base manager's phases PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. All phases except Test finish by calling the
' base implementation. PreInit stores application settings in pioUserParameters, and Init and
' TestComplete later use that object to save and restore settings, so PreInit has to run before
' them. Init copies a working file into the destination folder and opens it. InitComplete tags the
' shapes on slide 2 and saves, and Test checks that slide 2 holds exactly one table and that the
' tagged shape is already centred. Every phase rethrows WindowsApplicationException unchanged and
' wraps any other exception with that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports PowerPointInterop = Microsoft.Office.Interop.PowerPoint
Imports OfficeCore = Microsoft.Office.Core
Imports System.Threading

Friend Class AU2x4412
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the settings that PreInit gets from SaveParamApplication. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands it to RestoreParamPresentation
    ''' and RestoreParamApplication. It stays Nothing if PreInit returns before the step that
    ''' captures it.
    ''' </summary>
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Gives one error number per phase, running from 2031826 for PreInit to 2031831 for
    ''' TestComplete. Only exceptions that are not already WindowsApplicationException get one of
    ''' these numbers.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x4412_PreInit_Error = 2031826
        AU2x4412_Init_Error = 2031827
        AU2x4412_InitComplete_Error = 2031828
        AU2x4412_PreTest_Error = 2031829
        AU2x4412_Test_Error = 2031830
        AU2x4412_TestComplete_Error = 2031831
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#Region " Overrides "
    ''' <summary>
    ''' Declared Overloads so this class reads and writes the inherited pioPaths field through its
    ''' own accessor. Code here uses Me.Paths(Me.Resources) as the destination folder and
    ''' Paths.FullTemplatePath(Me.Resources) as the template folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#Region " PreInit "

    ''' <summary>
    ''' Pre-initialisation de la classe.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Trace d'entree.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The steps run in a fixed order, and each check returns its state at once when it is not
        ' Ok. So the template folder is emptied only after the installation check passes, and the
        ' settings are captured last.
        Try
            Dim pioReadyState As AssignedUnit.ReadyState
            pioReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioReadyState
            End If

            ' Empties the template folder before the run. TestComplete later closes the files in
            ' this same path.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            pioReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return pioReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Captured here, before Init opens the working presentation, so that TestComplete can
            ' put the application settings back at the end.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch jalralorException As WindowsApplicationException
            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Remontee de l'erreur vers la couche appelante.
            Throw
        Catch exApplication As Exception
            ' Any exception that is not a WindowsApplicationException is wrapped with the class
            ' name and PreInit's error number, logged through Trace.TraceError, and thrown. A
            ' WindowsApplicationException goes through the bare Throw above, which keeps its stack
            ' trace.
            Dim jalralorAUException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exApplication)
            jalralorAUException.ErrorNumber = enuExceptionNumber.AU2x4412_PreInit_Error

            System.Diagnostics.Trace.TraceError("Error : " & jalralorAUException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw jalralorAUException
        End Try


        ' Trace de sortie.
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Appel du PreInit standard.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Initialisation de la classe.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioFolderInfos As FolderInfos = Nothing
        Dim pioFileInfos As FileInfos = Nothing
        Dim pioDirectoryinfo As FolderInfos = Nothing
        Dim pioPresentation As PowerPointInterop.Presentation = Nothing

        ' Trace d'entree.
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            ' Builds a one-file copy job: File_SourceName_1 in SourceFilePath is copied into the
            ' destination folder under the name File_DestinationName_1.
            pioFolderInfos = New FolderInfos()
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            pioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            FileSystem.FileCopy(pioFolderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copy by an absolute path built from the same destination folder and file
            ' name used for the copy, so Open reaches the file FileCopy just wrote.
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' The window is maximized only when Open returned a presentation object.
            If pioPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PowerPointInterop.PpWindowState.ppWindowMaximized
            End If

            ' Stores presentation settings in pioUserParameters, which PreInit filled.
            ' TestComplete restores them with RestoreParamPresentation before it closes the
            ' working file.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Me.Paths, Me.pioUserParameters)


        Catch jalralorException As WindowsApplicationException
            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            ' Remontee de l'erreur vers la couche appelante.
            Throw
        Catch exeApplication As Exception
            ' Creation de l'erreur
            Dim jalralorAUException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exeApplication)
            jalralorAUException.ErrorNumber = enuExceptionNumber.AU2x4412_Init_Error

            System.Diagnostics.Trace.TraceError("Error : " & jalralorAUException.ToString)

            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            ' Lancement de l'erreur a la couche superieur.
            Throw jalralorAUException

        Finally
            ' Drops the local references whether Init succeeds or throws. Setting a variable to
            ' Nothing does not close the presentation, so it stays open for the later phases.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioDirectoryinfo = Nothing
            pioPresentation = Nothing
        End Try


        ' Trace de sortie.
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' Appel du Init standard.
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' InitComplete de la classe.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Trace d'entree.
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' When no presentation is open, the whole block is skipped and the base InitComplete
            ' still runs.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim pioPresentation As PowerPointInterop.Presentation = Nothing
                pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                My.Component.InitComplete.CommonTasks(pioPresentation)

                ' Shows slide 2 in normal view. Test later inspects this same slide.
                My.Component.InitComplete.ActiveSlide(PowerPointInterop.PpViewType.ppViewNormal, 2, True)


                ' Tags the shapes of slide 2. Test later searches this slide for a shape carrying
                ' the Var_TagName tag.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

                ' Runs the ribbon's FileSave command so the working copy on disk includes the
                ' tagging done just above.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If
        Catch jalralorException As WindowsApplicationException
            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            ' Remontee de l'erreur vers la couche appelante.
            Throw
        Catch exApplication As Exception
            ' Creation de l'erreur.
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exApplication)
            ' The message text is the same as Init's, so only the error number tells the two
            ' phases apart in the logs.
            jalralorException.ErrorNumber = enuExceptionNumber.AU2x4412_InitComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString)

            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            ' Lancement de l'erreur a la couche superieur.
            Throw jalralorException
        End Try


        ' Trace de sortie.
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        ' Appel de InitComplete.
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' PreTest de la classe.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Starts as Nothing and is passed to GetPresentation, then to each later check.
        Dim pioPresentation As PowerPointInterop.Presentation = Nothing
        ' Trace d'entree.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            Dim pioReadyState As AssignedUnit.ReadyState

            ' Each check returns its state at once when it is not Ok. So a later check runs only
            ' when every earlier one passed, and the base PreTest runs only when all five pass.
            pioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Rebuilds the same full path that Init used to open the working copy, from
            ' Me.Paths(Me.Resources) and File_DestinationName_1.
            pioReadyState = My.Component.PreTest.GetPresentation(Resources, pioPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsPresentationActive(Resources, pioPresentation)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.TagOk(Resources, pioPresentation)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.SlidesOk(Resources, pioPresentation, 5) 'Le nombre de slides = 5
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

        Catch jalralorException As WindowsApplicationException
            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            ' Remontee de l'erreur vers la couche appelante.
            Throw
        Catch exception As Exception
            'Creation de l'exception.
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exception)
            jalralorException.ErrorNumber = enuExceptionNumber.AU2x4412_PreTest_Error

            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString)

            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            ' Remontee de l'erreur vers la couche superieur.
            Throw jalralorException

        Finally
            pioPresentation = Nothing
        End Try


        ' Trace de sortie.
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' Appel du PreTest standard.
        Return MyBase.PreTest()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades the active presentation and reports through result, which is replaced with a new
    ''' object at the start. Every graded outcome returns ReadyState Ok. A score of 0 comes with
    ''' Html_Response_A or Html_Response_B, and a score of 100 comes with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Declaration - Instanciation
        Dim pioPresentation As PowerPointInterop.Presentation = Nothing
        Dim pioTagTool As New Tag
        Dim pioShapeState As New Tag.ShapeState
        Dim pioShape As PowerPointInterop.Shape = Nothing
        Dim piFloatLeft1 As Single
        Dim piFloatLeft2 As Single
        Dim piFloatTop1 As Single
        Dim piFloatTop2 As Single
        Dim piTableCount As Integer = 0
        Dim piIndex As Integer

        'Trace d'entree
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        'Initialisation du resultat.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The graded presentation is whichever one is active at this moment, not a reference kept
        ' from an earlier phase.
        pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Slides and Shapes are 1-based, so the loop runs from 1 to Count, and Slides(2) is
            ' the second slide. HasTable returns an MsoTriState, and TriState.True has the same
            ' value as msoTrue, which is -1.
            For piIndex = 1 To pioPresentation.Slides(2).Shapes.Count
                If pioPresentation.Slides(2).Shapes.Item(piIndex).HasTable = TriState.True Then
                    piTableCount += 1
                End If
            Next

            ' Exactly one table is required. For example, zero tables or two tables both give
            ' score 0 with Html_Response_A.
            If piTableCount <> 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Searches slide 2 for the shape tagged with the Var_TagName value. If no such shape
            ' is found, the result is the same as for a wrong table count.
            pioShapeState = pioTagTool.CheckPresentationShape(pioPresentation, 2, Me.Resources.GetStringValue("Var_TagName"), True)
            If pioShapeState.ShapeFound = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The ShapeIndex returned by the search picks the shape whose position is compared
            ' below.
            pioShape = pioPresentation.Slides(2).Shapes.Item(pioShapeState.ShapeIndex)

            'Enregistrement des coordonnees du shape.
            piFloatLeft1 = pioShape.Left
            piFloatTop1 = pioShape.Top

            ' Centres every shape on slide 2 horizontally, with msoTrue as RelativeTo so the slide
            ' is the reference. A shape that was already centred keeps its coordinates. For
            ' example, Left 120 before and 240 after means it was not centred.
            pioPresentation.Slides(2).Shapes.Range.Align(OfficeCore.MsoAlignCmd.msoAlignCenters, OfficeCore.MsoTriState.msoTrue)

            ' Reads the position right after the alignment and before the Undo below reverts it.
            ' So grading leaves the shape positions as they were before the check.
            piFloatLeft2 = pioShape.Left
            piFloatTop2 = pioShape.Top

            ' Annulation de la derniere action.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("Undo")

            'Attende 0.5 seconde que les coordonnes retournent correctement.
            Thread.Sleep(500)

            ' Or evaluates both sides, and the Single values must match exactly. A change in
            ' either Left or Top gives Html_Response_B. The values compared were all read before
            ' the Undo and the pause.
            If piFloatLeft1 <> piFloatLeft2 Or piFloatTop1 <> piFloatTop2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when there is exactly one table, the tagged shape is found, and the
            ' shape did not move during the alignment.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' Remontee de l'erreur vers la couche appelante.
            Throw
        Catch exception As Exception
            'Creation d'une exception.
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exception)
            ' Wrapped with the Test error number and logged before it is thrown to the caller.
            jalralorException.ErrorNumber = enuExceptionNumber.AU2x4412_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString)

            Throw jalralorException

        Finally
            ' Drops the references whether grading returns early, finishes or throws.
            pioPresentation = Nothing
            pioTagTool = Nothing
            pioShapeState = Nothing
            pioShape = Nothing
        End Try

        'Trace de sortie.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        'Retour.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' TestComplete de la classe.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Trace d'entree.
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim pioReadyState As AssignedUnit.ReadyState

            ' Any state from CommonTasks other than Ok ends the phase before any settings are
            ' restored. Only a None state also closes the files in the destination and template
            ' folders first.
            pioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, the files are closed first. A failed close is returned instead of
                ' the None state.
                If pioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pioCloseReadyState As AssignedUnit.ReadyState
                    pioCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If pioCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return pioCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Presentation settings are restored while working file 1 is still open, and
            ' CloseWorkingFile closes it afterwards.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' If closing the other files fails, the phase returns here, so the application
            ' settings and the folder sweep below are not reached.
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Sortie si erreur.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            ' Application settings saved in PreInit are restored only after every
            ' presentation-level step has succeeded.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes anything still open in the destination and template folders, the same pair of
            ' folders handled in the None branch above. A non-Ok state returns before
            ' QuitAppForHiddenPresentation runs.
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Sortie si erreur.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            'Quitter l'application si la presentation est masquee.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch jalralorException As WindowsApplicationException
            ' Trace de sortie.
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            ' Remontee de l'erreur vers la couche appelante.
            Throw
        Catch exApplication As Exception
            'Creation de l'exception.
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exApplication)
            jalralorException.ErrorNumber = enuExceptionNumber.AU2x4412_TestComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & jalralorException.ToString)

            'Renvoie a la couche superieure.
            Throw jalralorException
        End Try

        ' Trace de sortie.
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Appel de TestComplete.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
