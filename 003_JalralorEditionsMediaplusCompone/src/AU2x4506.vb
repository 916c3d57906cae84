' Runs one PowerPoint slide-master exercise as a chain of phases. PreInit checks the application
' and saves user settings, Init copies the exercise file and opens it, InitComplete switches to
' slide master view, tags the existing shapes and saves, PreTest checks the working file, Test
' grades the first custom layout of the second design, and TestComplete restores settings and
' closes files. The phases share state through two fields, so they must run in that order:
' pioUserParameters goes from PreInit to Init and TestComplete, and iShapecount goes from
' InitComplete to PreTest. Each phase passes a WindowsApplicationException through unchanged and
' wraps any other exception with its own number from enuExceptionNumber, keeping the original as
' the inner exception.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Puis = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Outils = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Tools
Imports RAppManager = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager
Imports PotApp = Microsoft.Office.Interop.PowerPoint.Application
Imports PotPres = Microsoft.Office.Interop.PowerPoint.Presentation
Imports PotSlides = Microsoft.Office.Interop.PowerPoint.Slides
Imports PotSlide = Microsoft.Office.Interop.PowerPoint.Slide
Imports PotShape = Microsoft.Office.Interop.PowerPoint.Shape
Imports System.IO
Imports PotPlaceHolder = Microsoft.Office.Interop.PowerPoint.Shape
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions

Imports API = System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>Represente l'exercice afin de modifier le masque des diapositives</summary>
Friend Class AU2x4506
    Inherits V1.AssignedUnit.Manager

#Region "constants"
    ''' <summary>Listes des codes d'érreur</summary>
    ''' <remarks>
    ''' Define the main EnuExceptionNumber enumeration for the exceptions.
    ''' values must be between 2030000 and 2039999
    ''' reserved values in 2030001 to 2030999 space 
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>La fonction Preinit renvoie une erreur</summary>
        AU2x4506_PreInit_Error = 2031855
        ''' <summary>La fonction Init renvoie une erreur</summary>
        AU2x4506_Init_Error = 2031856
        ''' <summary>La fonction InitComplete renvoie une erreur</summary>
        AU2x4506_InitComplete_Error = 2031857
        ''' <summary>La fonction PreTest renvoie une erreur</summary>
        AU2x4506_PreTest_Error = 2031858
        ''' <summary>La fonction Test renvoie une erreur</summary>
        AU2x4506_Test_Error = 2031859
        ''' <summary>La fonction TestComplete renvoie une erreur</summary>
        AU2x4506_TestComplete_Error = 2031860

        ''' <summary>
        ''' Raised only by the private PlaceHolder method, and 2031863 is still inside the range
        ''' given in the remarks above.
        ''' </summary>
        AU2x4506_PlaceHolder_Error = 2031863

    End Enum
#End Region

    ''' <summary>
    ''' Settings captured at the end of PreInit. SaveParamPresentation and FinalTasks in Init use
    ''' them, and so do both restore calls in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Result of TagDesignSM in InitComplete, handed to TagShapesDesignsOk in PreTest. It stays 0
    ''' if InitComplete found no open presentation.
    ''' </summary>
    Private iShapecount As Integer

#Region "Constructor"

#End Region

#Region "Method"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so this class reads the base field pioPaths as this project's Paths
    ''' type. The setter writes the same field. The CType cast throws InvalidCastException if
    ''' pioPaths holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Any state other than Ok is handed back unchanged so the caller can act on it, and
            ' nothing after this check runs.
            Dim erPreInit As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If erPreInit.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return erPreInit
            End If

            ' The template folder is emptied before the dialog check, so it is cleared even when
            ' PreInit then returns early because a dialog box is still open.
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            erPreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If erPreInit.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return erPreInit
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These settings are stored only if every earlier check returned Ok. Init and
            ' TestComplete use this field, so it stays Nothing if PreInit returned early.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exWindowsApplication As WindowsApplicationException
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch exception As Exception
            ' Only exceptions that are not already WindowsApplicationException reach this point.
            ' They are wrapped with AU2x4506_PreInit_Error, logged through Trace, and the trace
            ' section is closed before rethrowing.
            Dim exWindowsApplicationFinal As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), exception)
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplicationFinal.ToString))
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindowsApplicationFinal
        End Try

        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok, and the base implementation then supplies the
        ' phase's final state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim foFileInfos As FileInfos
        Dim foFolderInfos As FolderInfos
        Dim oldFolderInfos As FolderInfos
        Dim oFilePresentation As PotPres = Nothing

        Try

            ' Builds a one-file copy job: File_SourceName_1 from the source folder is copied as
            ' File_DestinationName_1 into the folder given by Paths(Resources). PreTest rebuilds
            ' this same destination path to find the working file.
            foFolderInfos = New FolderInfos
            foFolderInfos.SourceFolder = Paths.SourceFilePath
            foFolderInfos.DestinationFolder = Paths(Resources)

            foFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foFolderInfos.FileInfosList.Add(foFileInfos)

            Base.Component.FileSystem.FileCopy(foFolderInfos)

            RAppManager.Application.Activate()

            ' The Open arguments are ReadOnly false, Untitled false and WithWindow true. The copy
            ' therefore opens as editable, under its own file name, in a visible window.
            ' GetFullPath normalises the combined folder and file name first.
            oFilePresentation = RAppManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(foFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation, so ActiveWindow here
            ' is the window just opened.
            If Not oFilePresentation Is Nothing Then
                RAppManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Both calls get pioUserParameters as PreInit left it, which is Nothing if PreInit
            ' returned before its last step.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exWindowsApplication As WindowsApplicationException
            Throw

        Catch exception As Exception
            Dim exWindowsApplicationFinal As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), exception)
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_Init_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplicationFinal.ToString))
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindowsApplicationFinal
        Finally
            ' Clearing these locals only drops the managed references. The presentation stays open
            ' in PowerPoint for the later phases.
            foFolderInfos = Nothing
            foFileInfos = Nothing
            oldFolderInfos = Nothing
            oFilePresentation = Nothing
        End Try

        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oTag As New Tools.Tag

        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no open presentation the whole block is skipped: nothing is tagged, the file is
            ' not saved, and iShapecount keeps its previous value.
            If RAppManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(RAppManager.Application.ActivePresentation)
                ' Switches the active window to slide master view, which is the pane view Test
                ' later requires.
                RAppManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")

                ' Designs(2) and CustomLayouts(1) use 1-based COM indexing, so the presentation
                ' needs at least two designs. PreTest checks that count later. The layout tagged
                ' here is the same one Test passes to PlaceHolder, where CheckTag splits its
                ' shapes.
                iShapecount = oTag.TagDesignSM(RAppManager.Application.ActivePresentation, 0)
                oTag.TagDesignLayoutSM(RAppManager.Application.ActivePresentation, 0)
                oTag.TagSlideMasterLayout(RAppManager.Application.ActivePresentation.Designs(2).SlideMaster.CustomLayouts(1))

                ' Saves the tagged presentation through the ribbon command, so the tags are also
                ' in the file on disk.
                RAppManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch exWindowsApplication As WindowsApplicationException
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exception As Exception
            Dim exWindowsApplicationFinal As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exception)
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_InitComplete_Error
            Trace.TraceError("Error : " & exWindowsApplicationFinal.ToString)
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindowsApplicationFinal

        Finally
            oTag = Nothing

        End Try

        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oFilePresentation As PotPres = Nothing

        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim erPreTest As Base.AssignedUnit.ReadyState

            ' Each check returns the first state that is not Ok, and later checks are
            ' skipped. The order decides which message the learner sees.
            erPreTest = My.Component.PreTest.CommonTasks(Resources)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If

            RAppManager.Activate()

            ' The path is built exactly as in Init, from Paths(Resources) and
            ' File_DestinationName_1. The checks after this call use oFilePresentation as it
            ' stands once this call returns.
            erPreTest = My.Component.PreTest.GetPresentation(Resources, oFilePresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If

            erPreTest = My.Component.PreTest.IsPresentationActive(Resources, oFilePresentation)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If

            erPreTest = My.Component.PreTest.TagOk(Resources, oFilePresentation)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If

            ' Expects 5 slides and 2 designs; the second design is the one InitComplete tagged and
            ' Test grades.
            erPreTest = My.Component.PreTest.SlidesOk(Resources, oFilePresentation, 5)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If

            erPreTest = My.Component.PreTest.NumberDesignsOk(Resources, oFilePresentation, 2)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If


            ' Compares against the shape count recorded in InitComplete, which is 0 if that phase
            ' found no presentation.
            erPreTest = My.Component.PreTest.TagShapesDesignsOk(Resources, oFilePresentation, iShapecount)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If

            erPreTest = My.Component.PreTest.TagDesignsLayoutSMOk(Resources, oFilePresentation)
            If erPreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return erPreTest
            End If



        Catch exWindowsApplication As WindowsApplicationException
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exception As Exception
            Dim exWindowsApplicationFinal As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), exception)
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplicationFinal.ToString))
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindowsApplicationFinal

        Finally
            oFilePresentation = Nothing

        End Try

        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' The checks run in a fixed order, and the first failure sets score 0 and a feedback
    ''' message. Every outcome, pass or fail, returns Ok; only exceptions signal a fault.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oFilePresentation As PotPres = Nothing
        ' The counters start at zero and False because PlaceHolder only ever increments them or
        ' sets them to True.
        Dim iErrorHtml As Integer = 0
        Dim iCountNewPlaceHolder As Integer = 0
        Dim bNewObject As Boolean = False
        Dim bNewPicture As Boolean = False
        Dim oPlaceHolder As PotShape = Nothing

        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is created before grading, so every outcome writes its score and message
        ' into a new object.
        result = New Interfaces.AssignedUnit.Result

        ' On sélectionne le fichier 
        oFilePresentation = RAppManager.Application.ActivePresentation

        Try
            ' Grading needs the window in normal view with its active pane showing the slide
            ' master. If either condition fails, the learner gets Html_Response_A, and both Else
            ' branches below do the same thing.
            If RAppManager.Application.ActiveWindow.ViewType = PpViewType.ppViewNormal Then

                If RAppManager.Application.ActiveWindow.ActivePane.ViewType = PpViewType.ppViewSlideMaster Then

                    ' iErrorHtml receives the number of shapes on the graded layout for which
                    ' CheckTag returned False. The other shapes are reported through the ByRef
                    ' arguments.
                    iErrorHtml = PlaceHolder(oFilePresentation.Designs(2).SlideMaster.CustomLayouts(1), bNewObject, iCountNewPlaceHolder, bNewPicture, oPlaceHolder)

                    ' Exactly 16 such shapes are required. Any other count, such as 15 or 17, ends
                    ' grading with Html_Response_B.
                    If iErrorHtml <> 16 Then

                        ' On se trouve sur le mauvais masque
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    Else

                        ' This is checked before the placeholder counts because a picture also
                        ' sets bNewObject. In any other order a picture would produce
                        ' Html_Response_E instead of Html_Response_D.
                        If bNewPicture Then

                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_D")
                            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                        Else

                            ' At this point no new shape was a picture, so a count of zero means
                            ' no shape with CheckTag True was a placeholder.
                            If iCountNewPlaceHolder = 0 Then
                                ' On à supprimé l'espace réservé

                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_C")
                                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                            Else

                                ' Passes only with exactly one new placeholder and no other new
                                ' shape. For example, one placeholder plus a text box gives a
                                ' count of 1 with bNewObject True, which yields Html_Response_E.
                                If iCountNewPlaceHolder > 1 Or bNewObject Then
                                    ' On as trop d'espaces réservés 
                                    result.Score = 0
                                    result.Message = Resources.GetStringValue("Html_Response_E")
                                    Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                                Else

                                    Try
                                        ' Compares only the first N characters of the name, where
                                        ' N is the length of Var_PlaceHolderName, and ignores
                                        ' case. If that value is 10 characters long, a
                                        ' 14-character name passes when its first 10 characters
                                        ' match, whatever follows.
                                        If oPlaceHolder.Name.Substring(0, Resources.GetStringValue("Var_PlaceHolderName").Length).ToLower <> Resources.GetStringValue("Var_PlaceHolderName").ToLower Then
                                            ' On as changer le nom de l'espace réservé
                                            result.Score = 0
                                            result.Message = Resources.GetStringValue("Html_Response_F")
                                            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                                            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                                        End If

                                    Catch exception As ArgumentOutOfRangeException

                                        ' On as changer le nom de l'espace réservé
                                        result.Score = 0
                                        ' Substring throws when the shape name is shorter than
                                        ' Var_PlaceHolderName, for example 6 characters against
                                        ' 10. That case gets the same renamed-placeholder feedback
                                        ' as a mismatch.
                                        result.Message = Resources.GetStringValue("Html_Response_F")
                                        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                                    End Try

                                End If

                            End If

                        End If

                    End If

                    ' Reached only when every check above passed, because each failing branch
                    ' returns before this point.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone

                Else

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            Else

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

        Catch exWindowsApplication As WindowsApplicationException
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exception As Exception
            Dim exWindowsApplicationFinal As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exception)
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_Test_Error
            Trace.TraceError("Error : " & exWindowsApplicationFinal.ToString)
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWindowsApplicationFinal
        Finally
            ' Runs on every exit, including each early Return above, and drops only the managed
            ' references.
            oFilePresentation = Nothing
            oPlaceHolder = Nothing

        End Try

        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim erTestComplete As Base.AssignedUnit.ReadyState

            erTestComplete = My.Component.TestComplete.CommonTasks(Resources)
            ' A ShowDialogAndWaitForManualAction state is returned right away. Any other state
            ' that is not Ok first tries to close files in the exercise folders, and a failure
            ' there replaces the state that is returned.
            If erTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If erTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    ' Uses the same working folder and template folder as the normal close path
                    ' further down.
                    Dim erTestCompleteClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If erTestCompleteClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return erTestCompleteClose
                    End If
                End If
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return erTestComplete
            End If

            ' Presentation settings are restored while the working file is still open, and
            ' application settings only after the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Any non-Ok close state returns at once. If CloseOtherFiles fails,
            ' RestoreParamApplication and the final folder close never run.
            erTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If erTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return erTestComplete
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            erTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If erTestComplete.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return erTestComplete
            End If

            ' This runs last, only after every close step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch exWindowsApplication As WindowsApplicationException
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exception As Exception
            Dim exWindowsApplicationFinal As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exception)
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_TestComplete_Error
            Trace.TraceError("Error : " & exWindowsApplicationFinal.ToString)
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindowsApplicationFinal

        End Try

        Puis.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every close step returned Ok, and the base implementation supplies the
        ' final state.
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Private Methods"


    ' On retourne les ESPACES_RESERV et le nombre d'objet différents de ESPACES_RESERV 
    Private Function PlaceHolder(ByVal oMasterCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, ByRef bNewObject As Boolean, ByRef iCountNewPlaceHolder As Integer, _
                                ByRef bNewPicture As Boolean, Optional ByRef oPlaceHolder As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer
        ' Walks the layout's shapes once, by 1-based index. Shapes for which CheckTag(shape, "")
        ' is False are counted, and that count is returned. The other shapes are sorted: a
        ' placeholder increments iCountNewPlaceHolder and is stored in oPlaceHolder, any other
        ' type sets bNewObject, and a picture also sets bNewPicture. The ByRef outputs are only
        ' raised, never reset, so callers must pass 0 and False. Example: 16 unmatched shapes plus
        ' one placeholder and one picture return 16, with a count of 1 and both flags True.
        Dim oTag As New Tools.Tag
        Dim iCpt As Integer
        Dim iCountTag As Integer = 0

        Puis.TraceHelp.DebutTrace(Me.GetType.ToString, "PlaceHolder")

        Try

            For iCpt = 1 To oMasterCustomLayout.Shapes.Count
                If oTag.CheckTag(oMasterCustomLayout.Shapes.Item(iCpt), "") Then
                    If oMasterCustomLayout.Shapes.Item(iCpt).Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
                        iCountNewPlaceHolder = iCountNewPlaceHolder + 1
                        ' With several new placeholders, the last one in shape order is kept. Test
                        ' rejects that case before it reads the name.
                        oPlaceHolder = oMasterCustomLayout.Shapes.Item(iCpt)
                        Trace.TraceInformation("Retour Nouvel espace réservé : True ")
                    Else
                        bNewObject = True
                        If oMasterCustomLayout.Shapes.Item(iCpt).Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                            Trace.TraceInformation("Retour Nouvelle image : True ")
                            bNewPicture = True
                        End If
                    End If
                Else
                    iCountTag = iCountTag + 1
                End If
            Next iCpt

            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PlaceHolder", "iCountTag")
            ' The trace records the label "iCountTag" rather than the count itself.
            Return iCountTag

        Catch exWindowsApplication As WindowsApplicationException

            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
            Throw

        Catch exception As Exception
            Dim exWindowsApplicationFinal As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction PlaceHolder du point : " & Me.GetType.ToString, exception)
            ' If a shape fails part-way through the loop, the ByRef outputs keep whatever was set
            ' before the failure, and the exception is wrapped with this method's own number.
            exWindowsApplicationFinal.ErrorNumber = enuExceptionNumber.AU2x4506_PlaceHolder_Error
            Trace.TraceError("Error : " & exWindowsApplicationFinal.ToString)
            Puis.TraceHelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
            Throw exWindowsApplicationFinal

        Finally
            oTag = Nothing
        End Try

    End Function

#End Region


End Class
