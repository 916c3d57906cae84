#Region " Imports "

Imports Jalralor.Editions.Common
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

#End Region

''' -----------------------------------------------------------------------------
''' Project		: Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits
''' Class		: AU2x4307
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Assigned Unit Triangle
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class AU2x4307
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by SaveParamPresentation's partner SaveParamApplication at the end of PreInit. It
    ''' is reused by Init and by the restore calls in TestComplete. It stays Nothing if PreInit
    ''' returns early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Index of the tagged triangle on slide 1, set in InitComplete. Test reads Shapes(nI)
    ''' directly, so InitComplete must have run with a presentation open; otherwise nI keeps its
    ''' default of 0.
    ''' </summary>
    Private nI As Integer
    ''' <summary>
    ''' Baseline of Adjustments(1) for the triangle, set in InitComplete and compared exactly in
    ''' Test.
    ''' </summary>
    Private fAdjustment As Double

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Gets the Guid of the assigned unit
    ''' </summary>
    ''' <value></value>
    ''' <returns>The guid of the assigned unit</returns> 
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Overloads Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds another type than
            ' Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' The six numbers are consecutive and follow the phase order: PreInit, Init, InitComplete,
    ''' PreTest, Test, TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1307_PreInit_Error = 2031515
        AU2x1307_Init_Error = 2031516
        AU2x1307_InitComplete_Error = 2031517
        AU2x1307_PreTest_Error = 2031518
        AU2x1307_Test_Error = 2031519
        AU2x1307_TestComplete_Error = 2031520
    End Enum

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Pre-Init of Component : Execution of specific tasks before initializing  
    '''     the component
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oReadyState As ReadyState

            'test if the application is installed
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' The install check runs before the template folder is emptied, so nothing is
            ' deleted when the application is missing.
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'deleting all files of template folder : case when precedent user ended quitly incorrectly
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Test if local folder exist and if intl dialog boxes are closed
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Launching the common unit tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Save user registry and local .ini parameters
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException

            ' WindowsApplicationException is caught before Exception, so an error already
            ' wrapped lower down is rethrown as is and not wrapped twice.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            '#Important# no work done, so only throw exception.
            'Thus, try..catch block permits to fill the trace file for parent functions
            Throw

        Catch ex As Exception

            'Creation of an customized Exception
            Dim ex2 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The error number tells which phase failed. There is one enum value per phase.
            ex2.ErrorNumber = [enuExceptionNumber].AU2x1307_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only when all unit-specific checks passed.
        Return MyBase.PreInit()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Init of the component 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos, oFolderInfos2 As Client.Plugin.Base.Component.FolderInfos
        Dim oPptPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Copy the files according the setting SourceFiles section of resource file
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Copy the file from template folder to working folder
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                      Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Open, which reads the file from the destination
            ' folder.
            Call Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'open presentation
            My.Component.ApplicationManager.Application.Activate()
            ' The arguments are ReadOnly, Untitled and WithWindow. The file opens editable,
            ' under its own path and in a window, so the later FileSave writes back to the
            ' working copy.
            oPptPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Screen resolution
            If Not oPptPresentation Is Nothing Then
                ' ActiveWindow is touched only when Open returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'save user registry parameters
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'Common final tasks
            My.Component.Init.FinalTasks(Me.Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            '#Important# no work done, so only throw exception.
            'Thus, try..catch block permits to fill the trace file for parent functions
            Throw

        Catch ex As Exception

            'Creation of an customized Exception
            Dim ex2 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = [enuExceptionNumber].AU2x1307_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2

        Finally

            'Ces instructions sont necessaires pour eviter de sauvegarder ces variables lors du bilan (desactiver le rapport d'erreur pour la classe generique de l'unite assignee)
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos2 = Nothing
            oPptPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Init Complete of the component : execution of specific tasks directly  
    '''     in the application on the active file that may use the Registry or some 
    '''     .ini files parameters.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oTag As New Tag
        Dim oShapeState As Tag.ShapeState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' if one presentation minimum is open 
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' define the opened presentation as the active presentation
                Dim oPptPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' execute between other things conversion from normal to graphics heavy
                My.Component.InitComplete.CommonTasks(oPptPresentation)

                ' make active the shapes tagged of the opened presentation
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

                ' tag shapes of the presentation
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                'Use class TAG
                oShapeState = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, _
                                                    1, _
                                                    Resources.GetStringValue("Var_TagTriangle"), False)

                'Stores in memory the shape index
                nI = oShapeState.ShapeIndex
                ' The adjustment value is read once, after the shapes are tagged, and kept as
                ' the baseline for Test. Test gives Html_Response_F when the triangle's first
                ' adjustment still equals this value, so the learner must change it.
                fAdjustment = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(nI).Adjustments(1)

                'Enregistrement de l'objet dans la GIS a la fin de l'init
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If


        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            '#Important# no work done, so only throw exception.
            'Thus, try..catch block permits to fill the trace file for parent functions
            Throw

        Catch ex As Exception

            'Creation of an customized Exception
            Dim ex2 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = [enuExceptionNumber].AU2x1307_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2

        Finally

            'Ces instructions sont necessaires pour eviter de sauvegarder ces variables lors du bilan (desactiver le rapport d'erreur pour la classe generique de l'unite assignee)
            oTag = Nothing
            oShapeState = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Pre-Test of the component : in order to reduce the odds of a runtime  
    '''     error during the next test phase, some checks are made prior the test  
    '''     phase.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Test if local folder exist and if intl dialog boxes are closed
            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' Each failed pre-test check returns its own state at once, so later checks
                ' assume the earlier ones passed.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check that the main window of the Graphic Integration Software (PowerPoint) 
            ' is visible. So in order to restore the window if necessary.
            My.Component.ApplicationManager.Activate()
            ' This path must stay identical to the one Init opened, WorkingFilePath plus
            ' File_DestinationName_1, or the presentation is not found.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' check if the active presentation of PowerPoint is the assigned presentation.
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'is the presentation tagged ?
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'are the slides of the presentation present ?
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            '#Important# no work done, so only throw exception.
            'Thus, try..catch block permits to fill the trace file for parent functions
            Throw

        Catch ex As Exception

            'Creation of an customized Exception
            Dim ex2 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = [enuExceptionNumber].AU2x1307_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2

        Finally

            'Ces instructions sont necessaires pour eviter de sauvegarder ces variables lors du bilan (desactiver le rapport d'erreur pour la classe generique de l'unite assignee)
            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Test of the Assigned unit : execute the test for checking if the answer  
    '''     is good and then give a score and a corresponding message response.
    ''' </summary>
    ''' <remarks>
    ''' </remarks> 
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Dim dHeight, dWidth, dLeft, dTop As Double
        Dim oPresentation As Presentation = Nothing
        Dim oCommon As New Tools.Common
        'set objects
        Dim oShapeState As Tag.ShapeState
        Dim oTag As New Tag

        'Display the start of the function in the logfile if traces are activated
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Initialization of the return value
        result = New Result

        ' define variables of the method
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Use class TAG
            oShapeState = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, _
                                                1, _
                                                Resources.GetStringValue("Var_TagTriangle"), True)

            'condition that verifies if there are enough shapes
            If oShapeState.LessShape Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer is a graded result, not a failure, so the ready state is
                ' still Ok.
                Return New ReadyState(ReadyState.enuReadyState.Ok)

                'condition that verifies if there is no more than 1 shape
            ElseIf oShapeState.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_Z")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' In order to test the height and the width, transform the values of the registry with this function
            dHeight = Convert.ToDouble(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_HeightTriangle")))
            dWidth = Convert.ToDouble(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_WidthTriangle")))
            dLeft = Convert.ToDouble(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_LeftTriangle")))
            dTop = Convert.ToDouble(oCommon.convertDecimalSeparator(Me.Resources.GetStringValue("Var_TopTriangle")))


            ' Test if the width and the height of the shape are the correct values. Round values
            If (Math.Round(oPresentation.Slides(1).Shapes(nI).Width, 3) <> dWidth Or _
                Math.Round(oPresentation.Slides(1).Shapes(nI).Height, 3) <> dHeight) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.enuReadyState.Ok)

                'Test left and top
            ElseIf (Math.Round(oPresentation.Slides(1).Shapes(nI).Top, 3) <> dTop Or _
                Math.Round(oPresentation.Slides(1).Shapes(nI).Left, 3) <> dLeft) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            'Test if the shape is rotated, of an other type than autoshape or other autoshape than triangle
            If oPresentation.Slides(1).Shapes(nI).Rotation <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            ElseIf oPresentation.Slides(1).Shapes(nI).Type <> MsoShapeType.msoAutoShape Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            ElseIf oPresentation.Slides(1).Shapes(nI).AutoShapeType <> MsoAutoShapeType.msoShapeIsoscelesTriangle Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            'test if the shape have been modify on this slide.
            If oPresentation.Slides(1).Shapes(nI).Adjustments(1) = fAdjustment Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' This is reached only when every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException

            '#Important# no work done, so only throw exception
            '# Important# Trace.TraceError doesn't record the trace file

            Throw

        Catch ex As Exception

            'Creation of an customized Exception
            Dim ex2 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = [enuExceptionNumber].AU2x1307_Test_Error
            ' Unexpected errors are logged with the Test error number before being rethrown.
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2

        Finally

            'Ces instructions sont necessaires pour eviter de sauvegarder ces variables lors du bilan (desactiver le rapport d'erreur pour la classe generique de l'unite assignee)
            oPresentation = Nothing
            oCommon = Nothing
            oShapeState = Nothing
            oTag = Nothing

        End Try

        'Display the end of the function in the tracefile if traces are activated
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Both a pass and a fail return Ok; the grade is carried only in result.
        Return New ReadyState(ReadyState.enuReadyState.Ok)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	TestComplete of the component : This phase permits to retore the initial status of application
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Conunon tasks performs in resources and path directories in order to clean this folders
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks reports NotOK, the folder cleanup is tried. Its state is
            ' returned only if the cleanup itself fails, otherwise the original state is.
            ' Either way, the restore steps below are skipped.
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                If oReadyState.ReadyState = ReadyState.enuReadyState.None Then
                    Dim oReadyState2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyState2.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restore user registry parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close the working file 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close all other files
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restore user registry and local .ini parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Final tests
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Quit Powerpoint
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            '#Important# no work done, so only throw exception.
            'Thus, try..catch block permits to fill the trace file for parent functions
            Throw

        Catch ex As Exception

            'Creation of an customized Exception
            Dim ex2 As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = [enuExceptionNumber].AU2x1307_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

End Class
