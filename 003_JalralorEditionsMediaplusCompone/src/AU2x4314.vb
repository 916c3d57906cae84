' Drives one PowerPoint exercise through the host's lifecycle: PreInit checks readiness and saves
' application settings, Init copies the exercise file into the working folder and opens it, and
' InitComplete marks a tagged rectangle and saves. PreTest checks the learner's presentation, Test
' grades it, and TestComplete restores settings and closes files. The pioUserParameters field is
' filled in PreInit and used by Init and TestComplete, so PreInit must finish first. Each phase
' traces its start and end, rethrows WindowsApplicationException unchanged, and wraps any other
' exception with that phase's number from enuExceptionNumber.
#Region "Imports"

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Microsoft.Office.Core

#End Region

''' <summary>
''' One assigned unit built on the base Manager; the host calls its overrides in lifecycle order,
''' and the only state they share is the saved user parameters plus the inherited Paths and
''' Resources.
''' </summary>
Friend Class AU2x4314
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Attributes"

    ''' <summary>
    ''' User parameters to save for application level.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
#End Region

#Region "Constants"

    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException when a phase fails with some
    ''' other exception type; there is one value per phase, running upward from 2031593 in call
    ''' order.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        'Gestion des erreurs dans l'UA
        AU2x1314_PreInit_Error = 2031593
        AU2x1314_Init_Error = 2031594
        AU2x1314_InitComplete_Error = 2031595
        AU2x1314_PreTest_Error = 2031596
        AU2x1314_Test_Error = 2031597
        AU2x1314_TestComplete_Error = 2031598


    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Declarations of paths variables.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            ' Shadows hides the base member of the same name, so code that holds this object as
            ' the base type sees the base property, not this one.
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

#Region "Overridable Methods"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    '''Enables to check elements nedeed to initialize the assigned unit and to check pre-requisites.
    ''' </summary>
    ''' <returns>An intance of readystate object.</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The checks run in a fixed order and stop at the first non-Ok state, so the template
        ' folder is emptied and settings saved only when the application is installed and no
        ' dialog box is open.
        Try

            'Traitements spécifiques:

            Dim objRS As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Returning here skips MyBase.PreInit, so the base preparation runs only when every
            ' check here passes.
            objRS = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return objRS

            End If

            'Nettoyage du dossier template 
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            objRS = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return objRS

            End If

            ' CommonTasks receives the process name as well as Resources, and it runs only after
            ' the dialog-box check passes.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, _
                                             Resources)

            ' This is the only place pioUserParameters is assigned; if PreInit returns early or
            ' throws, Init and TestComplete get whatever the field already holds.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex1 As WindowsApplicationException
            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A bare Throw keeps the original stack trace and the error number already set by the
            ' code that raised it.
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped so the host always gets a WindowsApplicationException,
            ' with the original kept as the inner exception.
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU2x1314_PreInit_Error

            Trace.TraceError("Error : " & ex1.ToString)

            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Throw ex1 starts a new stack trace, but the original trace survives in the inner
            ' exception.
            Throw ex1

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Traitements standards:
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Method used to paste file(s) in the working directory or in template directory, to initialize applications, to open, create or paste documents, to change or create COM objects, etc...  
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objFoldersInfos1 As Client.Plugin.Base.Component.FolderInfos
        Dim objOfficePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The source file is copied from the unit's source folder into the working folder under
        ' its destination name, and that copy is what the learner edits and what PreTest later
        ' locates.
        Try

            'Traitements dans Init

            'déclaration d'un objet de type FolderInfos
            objFoldersInfos = New Client.Plugin.Base.Component.FolderInfos

            'le dossier source est le dossier Source de l'unité d'activité
            objFoldersInfos.SourceFolder = Paths.SourceFilePath

            'le dossier destination est le dossier Template de la synthèse
            objFoldersInfos.DestinationFolder = Paths(Resources)

            'déclaration d'un objet de type FileInfos
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            'ajouter le fichier à la liste de fichiers FileList de l'objet FoldersInfos
            objFoldersInfos.FileInfosList.Add(objFileInfos)

            'on appel la méthode FileCopy
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFoldersInfos)

            'Active l'application
            My.Component.ApplicationManager.Application.Activate()

            ' Presentations.Open is called with ReadOnly false, Untitled false and WithWindow
            ' true, so the copy opens as an editable, titled file in a visible window; the path is
            ' rebuilt from the same folder and resource name used for the copy.
            objOfficePresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFoldersInfos.DestinationFolder, _
                                                                      Resources.GetStringValue("File_DestinationName_1"))), _
                                            MsoTriState.msoFalse, _
                                            MsoTriState.msoFalse, _
                                            MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation; either way the
            ' method goes on to the parameter steps.
            If Not objOfficePresentation Is Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            End If

            'Traitements spécifiques:

            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' FinalTasks receives the parameters captured in PreInit, so Init depends on PreInit
            ' having run.
            My.Component.Init.FinalTasks(Resources, _
                                         Paths, _
                                         pioUserParameters)

        Catch ex As WindowsApplicationException
            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            ' Init has its own error number, but the same wrapping pattern as the other phases.
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU2x1314_Init_Error

            Trace.TraceError("Error : " & ex1.ToString)

            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw ex1

        Finally

            'Traitements libération de la mémoire

            objFoldersInfos = Nothing
            ' The Finally block runs on success and on both rethrow paths, releasing the local
            ' references, including the COM presentation.
            objFileInfos = Nothing
            objFoldersInfos1 = Nothing
            objOfficePresentation = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Traitements standards:
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Method used to trace the AssignedUnit end initialization.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim intRectangle As Integer
        Dim objTag As New Tag
        Dim objTagSc As Tag.ShapeState

        ' intRectangle receives the tagged shape's index on slide 1 and is used below to index
        ' that slide's Shapes collection.
        intRectangle = 0

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        'Traitements spécifiques:
        Try

            ' With no open presentation every step is skipped and control falls straight through
            ' to the base InitComplete.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' The tagged rectangle is looked up on slide 1 with the last argument False; Test
                ' repeats the lookup with True.
                objTagSc = objTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagRectangle"), False)
                intRectangle = objTagSc.ShapeIndex

                ' Setting TintAndShade to 0.01 and then saving writes this value into the working
                ' file; Test compares the square's TintAndShade with 0.01 after rounding to two
                ' places.
                My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(intRectangle).Fill.ForeColor.TintAndShade = 0.01

                ' The ribbon's FileSave command is run through CommandBars.ExecuteMso, so the save
                ' acts on the active presentation.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex1 As WindowsApplicationException
            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU2x1314_InitComplete_Error

            Trace.TraceError("Error : " & ex1.ToString)

            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ex1

        Finally
            objTag = Nothing
            objTagSc = Nothing
        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Traitements standards:
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' This method is called when learner ask to test his production.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Traitements spécifiques:
        Try

            Dim objRS As Client.Plugin.Base.AssignedUnit.ReadyState

            'Common tasks
            objRS = My.Component.PreTest.CommonTasks(Resources)
            ' Like PreInit, each check returns its own non-Ok state at once, and later checks rely
            ' on earlier ones, so GetPresentation must set objPresentation before the active, tag
            ' and slide checks use it.
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objRS
            End If

            ' The application is activated before the presentation lookup, which finds the file by
            ' the same full path that Init opened.
            My.Component.ApplicationManager.Activate()

            'Récupération de la présentation
            objRS = My.Component.PreTest.GetPresentation(Resources, _
                                                         objPresentation, _
                                                         System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), _
                                                         Resources.GetStringValue("File_DestinationName_1"))))
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objRS
            End If

            'Check if presentation is activating
            objRS = My.Component.PreTest.IsPresentationActive(Resources, _
                                                              objPresentation)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objRS
            End If

            'Check if Tag exists
            objRS = My.Component.PreTest.TagOk(Resources, _
                                               objPresentation)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objRS
            End If

            ' SlidesOk receives the presentation and the literal 4; a non-Ok result stops PreTest
            ' before MyBase.PreTest runs.
            objRS = My.Component.PreTest.SlidesOk(Resources, _
                                                  objPresentation, _
                                                  4)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objRS
            End If

        Catch ex1 As WindowsApplicationException
            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU2x1314_PreTest_Error

            Trace.TraceError("Error : " & ex1.ToString)

            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ex1

        Finally
            ' Only the local reference is cleared; the presentation stays open for Test to read
            ' through ActivePresentation.
            objPresentation = Nothing
        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Traitements standards:
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    '''Method used to check and mark objectives of AssignedUnit operation.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objTag As New Tag
        Dim objTagSc As Tag.ShapeState
        Dim objTagSq As Tag.ShapeState

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'on initialise l'objet Result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Traitements spécifiques:
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' Test reads ActivePresentation, not the path PreTest checked, so it grades whichever
        ' presentation is active when it runs.
        Try

            'Récupération du tag Rectangle

            objTagSc = objTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)
            ' Both tagged shapes are looked up on slide 1 with the last argument True before any
            ' grading rule is applied.
            objTagSq = objTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare"), True)

            ' Rules are applied in order and the first match wins: a missing shape gives response
            ' A, a ShapeLevel above zero gives Z, a wrong tint gives B, and otherwise the score is
            ' 100. Every graded outcome still returns an Ok state, so the score carries the
            ' result, not the state.
            If objTagSc.LessShape Or objTagSq.LessShape Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            If objTagSc.ShapeLevel > 0 Or objTagSq.ShapeLevel > 0 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' The square's tint is rounded to two places first, so a stored value near 0.0100
            ' rounds to 0.01 and passes, while 0.02, or 0 when no tint was set, fails with
            ' response B.
            If Math.Round(objPresentation.Slides(1).Shapes(objTagSq.ShapeIndex).Fill.ForeColor.TintAndShade, 2) <> 0.01 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' Full marks need both shapes present, both ShapeLevel values at zero and the square's
            ' tint matching the value InitComplete wrote.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU2x1314_Test_Error

            Trace.TraceError("Error : " & ex1.ToString)

            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw ex1

        Finally

            ' Clearing these references leaves the presentation open; TestComplete closes the
            ' files.
            objPresentation = Nothing
            objTag = Nothing
            objTagSc = Nothing
            objTagSq = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        'Traitements standards:
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' This method is called once the test of the AssignedUnit is achieved.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        'Traitements spécifiques:
        Try

            Dim objRS As Client.Plugin.Base.AssignedUnit.ReadyState

            ' When CommonTasks is not Ok, the method returns before any settings are restored, so
            ' the saved parameters are not applied on that path.
            objRS = My.Component.TestComplete.CommonTasks(Resources)

            If Not objRS.ReadyState = enuReadyState.Ok Then

                ' On a None state every file in the working and template folders is closed
                ' before the original state is returned. If that cleanup itself fails, its
                ' state is returned instead.
                If objRS.ReadyState = enuReadyState.None Then

                    Dim obj As Client.Plugin.Base.AssignedUnit.ReadyState

                    obj = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not obj.ReadyState = enuReadyState.Ok Then

                        'Fin Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return obj

                    End If

                End If

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return objRS

            End If

            ' Presentation-level settings are restored while the working file is still open, and
            ' only then is it closed; application-level settings follow after the other files are
            ' closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close working file.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            objRS = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return objRS

            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The working and template folders are swept a second time here on the normal path; a
            ' non-Ok result returns before QuitAppForHiddenPresentation runs.
            objRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not objRS.ReadyState = enuReadyState.Ok Then

                'Fin Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return objRS

            End If

            ' This is the last cleanup step and runs only when every close and restore above
            ' succeeded.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex1 As WindowsApplicationException
            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw
        Catch ex As Exception
            ' The testcomplete wrapper, like every other phase's, carries its own enum number so
            ' the failing phase can be told from the error number alone.
            Dim ex1 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex1.ErrorNumber = enuExceptionNumber.AU2x1314_TestComplete_Error

            Trace.TraceError("Error : " & ex1.ToString)

            'Fin Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw ex1

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Traitements standards:
        Return MyBase.TestComplete

    End Function

#End Region



End Class
