' Runs one PowerPoint exercise through its lifecycle: setting up, preparing the student file,
' checking the student's work, grading it and cleaning up. PreInit checks that PowerPoint is
' installed, empties the template folder and saves the user's settings. Init copies the source
' file into the destination folder and opens it. InitComplete tags the slide master and saves the
' file. PreTest checks that the same file is open and ready, Test grades it, and TestComplete
' restores the saved settings and closes PowerPoint. The fields carry the saved settings and the
' master shape count from earlier phases to later ones, so the phases must run in this order.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports ComPreInit = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreInit
Imports ComInit = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.Init
Imports ComInitComplete = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.InitComplete
Imports ComPreTest = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest
Imports ComTestComplete = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.TestComplete
Imports ApplicationManager = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager


''' <summary>
''' Overrides the base manager's phase methods. Every phase logs with DebutTrace on entry and calls
''' FinTrace exactly once before any return or throw. Any failure that is not already a
''' WindowsApplicationException is wrapped in one with a phase-specific error number.
''' </summary>
Friend Class AU2x4505
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Declarations"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete restores from it. If PreInit has not run, those calls receive
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Set in InitComplete from TagDesignSM and passed to CheckDesignSM in Test. If InitComplete
    ''' found no open presentation, it stays at its default of 0.
    ''' </summary>
    Private iShapecount As Integer


#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' This unit reports the all-empty Guid instead of a distinct identifier.
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Wraps the base field pioPaths with a cast to the PowerPoint Paths type. Paths(Resources)
    ''' yields the student folder, and FullTemplatePath(Resources) yields the template folder.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Enum"
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Later members count up by one from this value: Init_Error is 2031840, InitComplete_Error
        ''' 2031841, PreTest_Error 2031842, Test_Error 2031843 and TestComplete_Error 2031844.
        ''' </summary>
        AU2x4505_PreInit_Error = 2031839
        AU2x4505_Init_Error
        AU2x4505_InitComplete_Error
        AU2x4505_PreTest_Error
        AU2x4505_Test_Error
        AU2x4505_TestComplete_Error
    End Enum
#End Region

#Region "methods"
#Region "PreInit"
    ''' <summary>
    ''' Returns the first non-Ok state from the installation check or the dialog-box check. If both
    ''' pass, it runs the common tasks, stores the user settings and returns whatever the base
    ''' PreInit returns.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'debut de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        'traitement erreur
        Try

            'campus
            Dim currentstate As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state is handed back to the caller instead of thrown, so the caller decides
            ' whether to retry. The template folder is left untouched in that case.
            currentstate = ComPreInit.isApplicationInstalled(Resources)
            If currentstate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentstate
            End If
            ' The template folder is emptied before the dialog-box check. If that check then
            ' fails, the folder stays empty on return.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))
            currentstate = ComPreInit.IsDialogBoxClosed(Resources)
            If currentstate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentstate
            End If
            'taches communes
            ComPreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'sauvegarde des paramétres de l'utilisateur
            pioUserParameters = ComPreInit.SaveParamApplication(Resources)

        Catch errMp As Common.Exceptions.WindowsApplicationException
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the program's own type pass through unchanged, keeping their
            ' original error number.
            Throw
        Catch err As Exception
            ' Any other failure is wrapped with the class name, and the original exception is kept
            ' as the inner exception.
            Dim errGen As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, err)
            errGen.ErrorNumber = enuExceptionNumber.AU2x4505_PreInit_Error

            Trace.TraceError("Error : " & errGen.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw errGen
            'blocs fermant
        End Try
        'fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, the base class decides the final state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the file named File_SourceName_1 from the source folder into the student folder under
    ''' the name File_DestinationName_1. It opens that copy and saves the presentation settings
    ''' before running the final tasks. The copy must finish before Open, because Open reads from
    ''' the destination path.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        '1. objets
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFolderInfosFinale As Client.Plugin.Base.Component.FolderInfos
        Dim pioPresent As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        'traitement erreur
        Try

            '2. creation des dossiers de l'eleve
            'a. creation de l'objet FolderInfos
            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            'b. affecter valeur a la propriete SourceFolder
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            'c. affecter valeur a la propriete DestinationFolder
            pioFolderInfos.DestinationFolder = Paths(Resources)
            'creation de l'objet fileinfos
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'ajout de l'objet file info a la collection FileInfosList
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            'methode de copy
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)
            'affiche la fenetre
            ApplicationManager.Application.Activate()
            ' The three flags are ReadOnly false, Untitled false and WithWindow true, so the
            ' student gets an editable, visible window on the copied file. GetFullPath turns the
            ' combined path into an absolute one.
            pioPresent = ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If Not pioPresent Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            'sauvegarde parametres utilisateurs
            ComInit.SaveParamPresentation(pioUserParameters)
            'taches finales
            ComInit.FinalTasks(Resources, Paths, pioUserParameters)


        Catch errMp As Common.Exceptions.WindowsApplicationException
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch err As Exception
            Dim errGen As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, err)
            errGen.ErrorNumber = enuExceptionNumber.AU2x4505_Init_Error

            Trace.TraceError("Error : " & errGen.ToString)
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw errGen
            'blocs fermant
        Finally
            'vider les objets
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
            pioFolderInfosFinale = Nothing
            pioPresent = Nothing
        End Try
        'fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init supplies the result. The Finally block above has already cleared the local
        ' references.
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Tags the slide master of the active presentation and its layouts, then saves, so the marks
    ''' are in the file that PreTest reopens by path. If no presentation is open, nothing is tagged
    ''' or saved and iShapecount keeps its old value.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioTag As New AssignedUnits.Tools.Tag
        'debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'traitement erreur
        Try

            ' Guards every ActivePresentation access below, which would fail with no presentation
            ' open.
            If ApplicationManager.Application.Presentations.Count > 0 Then
                ComInitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)

                'passage de powerpoint en mode design
                ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")

                ' Switching to slide master view first means the tagging works on the master. The
                ' returned count is kept for the shape check in Test.
                iShapecount = pioTag.TagDesignSM(ApplicationManager.Application.ActivePresentation, 0)

                ' Design index 0 is passed here, the same index used by TagDesignSM and later by
                ' CheckDesignSM in Test.
                pioTag.TagDesignLayoutSM(ApplicationManager.Application.ActivePresentation, 0)

                ' Saving through the ribbon command writes the tags to disk in the active
                ' presentation.
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch errMp As Common.Exceptions.WindowsApplicationException
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch err As Exception
            Dim errGen As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, err)
            errGen.ErrorNumber = enuExceptionNumber.AU2x4505_InitComplete_Error

            System.Diagnostics.Trace.TraceError("Error : " & errGen.ToString)
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw errGen
            'blocs fermant
        Finally
            'vider les objets
            pioTag = Nothing
        End Try
        'fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs five checks in a fixed order: common tasks, finding the presentation, whether it is
    ''' active, tags, and slides. The first non-Ok state is returned and later checks are skipped.
    ''' When all pass, the base PreTest supplies the result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        'debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        'traitement erreur
        Dim pioPresent As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Try

            'test de la presence de la boite de dialogue
            Dim isPreTestDone As Client.Plugin.Base.AssignedUnit.ReadyState
            isPreTestDone = ComPreTest.CommonTasks(Resources)
            If isPreTestDone.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isPreTestDone
            End If
            ' Brings PowerPoint forward before the presentation is looked up by the path Init
            ' opened it from.
            ApplicationManager.Activate()
            'recuperation de la presentation en cours
            isPreTestDone = ComPreTest.GetPresentation(Resources, pioPresent, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If isPreTestDone.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isPreTestDone
            End If

            'test si la presentation est bien active
            isPreTestDone = ComPreTest.IsPresentationActive(Resources, pioPresent)
            If isPreTestDone.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isPreTestDone
            End If
            'test si le tag est présent ou abscent (selon les réponses)
            isPreTestDone = ComPreTest.TagOk(Resources, pioPresent)
            If isPreTestDone.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isPreTestDone
            End If
            ' The fixed value 5 is passed to SlidesOk as is.
            isPreTestDone = ComPreTest.SlidesOk(Resources, pioPresent, 5)
            If isPreTestDone.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isPreTestDone
            End If


        Catch errMp As Common.Exceptions.WindowsApplicationException
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch err As Exception
            Dim errGen As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, err)
            errGen.ErrorNumber = enuExceptionNumber.AU2x4505_PreTest_Error

            Trace.TraceError("Error : " & errGen.ToString)
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw errGen
            'blocs fermant
        Finally

            pioPresent = Nothing

        End Try
        'fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the active presentation. Every outcome returns Ok, and the grade is carried only in
    ''' result. The design count must be exactly 2, and the two design names must match Var_Master1
    ''' and Var_Master2 ignoring case. The master shape check must pass. The first design must count
    ''' 2 with the flag unset, and the second must count 11. Otherwise the score is 0 with message
    ''' A, B, C, D or E. For example, counts of 2 and 11 score 100, first-design counts of 11 or 3
    ''' give C or D, and a second-design count of 10 gives E.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioPresent As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim pioDesign1 As Microsoft.Office.Interop.PowerPoint.Design = Nothing
        Dim pioDesign2 As Microsoft.Office.Interop.PowerPoint.Design = Nothing
        Dim pioTag As New AssignedUnits.Tools.Tag
        Dim nombreFond As Integer = 0
        Dim isMargedClip As Boolean = False
        'debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This line runs before the Try, so a failure here is not wrapped or traced by the
        ' handlers below.
        pioPresent = ApplicationManager.Application.ActivePresentation
        'traitement erreur
        Try

            'nombre de fond
            If pioPresent.Designs.Count > 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed check is a completed test, not an error state, so Ok is returned with
                ' score 0.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            ElseIf pioPresent.Designs.Count < 2 Then
                'pas de fond
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            Else
                'MFC
                'mais pas si automatique
                If pioPresent.Designs.Item(1).Name.ToLower = Resources.GetStringValue("Var_Master1").ToLower And pioPresent.Designs.Item(2).Name.ToLower = Resources.GetStringValue("Var_Master2").ToLower Then
                    ' These are reached only when the count is exactly 2, so items 1 and 2 both
                    ' exist for the comparisons above.
                    pioDesign1 = pioPresent.Designs.Item(1)
                    pioDesign2 = pioPresent.Designs.Item(2)
                Else
                    'Marge automatique
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
            End If

            'test si le tag existe mais que le shape appraissent
            If Not pioTag.CheckDesignSM(pioPresent, iShapecount, 0).SlideMasterOk Then
                'pas de fond
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'test si marge automatique est activé
            nombreFond = pioTag.CountTaginCustomLayout(pioDesign1, isMargedClip)
            ' The call above sets isMargedClip, and the flag is checked before the count, so it
            ' takes priority over message C or D.
            If isMargedClip Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            ElseIf nombreFond = 11 Then
                'le tag est trouvés
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            ElseIf nombreFond <> 2 Then
                'le tag est trouvé
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The flag is passed as False here, and only the count of the second design is judged.
            nombreFond = pioTag.CountTaginCustomLayout(pioDesign2, False)
            If nombreFond <> 11 Then
                'mauvais fond
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            Else
                'bon travail
                result.Score = 100
                ' Reached only when both design counts match, 2 and 11. Execution then falls
                ' through to the Ok return after the Try.
                result.Message = Resources.HtmlWellDone
            End If

        Catch errMp As Common.Exceptions.WindowsApplicationException
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch err As Exception
            Dim errGen As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, err)
            errGen.ErrorNumber = enuExceptionNumber.AU2x4505_Test_Error

            System.Diagnostics.Trace.TraceError("Error : " & errGen.ToString)
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw errGen
            'blocs fermant
        Finally
            'vider les objets
            pioPresent = Nothing
            pioTag = Nothing
            pioDesign1 = Nothing
            pioDesign2 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test builds its own Ok state instead of calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up in a fixed order: first the presentation settings, then the working file, then
    ''' other open files, then the application settings, then any files still open in the program's
    ''' folders, and finally PowerPoint itself. Any non-Ok state from a checked step is returned at
    ''' once, and the steps after it are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim isReady As Client.Plugin.Base.AssignedUnit.ReadyState
        'debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        'traitement erreur
        Try
            'test si une dialog box est ouverte
            isReady = ComTestComplete.CommonTasks(Resources)
            ' An empty Then branch means that only a non-Ok state leaves early, and Ok continues
            ' with the cleanup.
            If isReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
            Else
                If isReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    ' On None the Jalralor folders are closed; this call's state is returned
                    ' only when it is not Ok, else the None is, without restoring settings
                    ' or quitting PowerPoint.
                    Dim isCloseReady As Client.Plugin.Base.AssignedUnit.ReadyState = ComTestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If isCloseReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return isCloseReady
                    End If
                End If
                ' Any state other than Ok or None is returned without closing files.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isReady
            End If

            'restauration des paramétres utilisateurs
            ComTestComplete.RestoreParamPresentation(pioUserParameters)
            'fermeture de la presentation
            ComTestComplete.CloseWorkingFile(Resources, 1)
            'fermeture des pressentations ouverte dans powerpoint
            isReady = ComTestComplete.CloseOtherFiles(Resources)
            ' The presentation settings were restored before the working file was closed, while
            ' that file was still open. Only this close of the other files is checked; the
            ' working-file close returns nothing to test.
            If isReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isReady
            End If

            'restauration des paramétres utilisateurs
            ComTestComplete.RestoreParamApplication(pioUserParameters)
            'fermeture de toutes les presentations ouverte dans les repertoires jalralor
            isReady = ComTestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The application settings are restored before the folder cleanup and before quitting.
            ' A non-Ok state here leaves PowerPoint running.
            If isReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isReady
            End If

            'fermeture de l'application power point on utilise cette methode car powerpoint ne peut etre fermé par l'IE
            ComTestComplete.QuitAppForHiddenPresentation()

        Catch errMp As Common.Exceptions.WindowsApplicationException
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch err As Exception
            Dim errGen As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, err)
            errGen.ErrorNumber = enuExceptionNumber.AU2x4505_TestComplete_Error

            Trace.TraceError("Error : " & errGen.ToString)
            'ajout entree trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw errGen
            'blocs fermant
        End Try
        'fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' When every step succeeds, the base TestComplete supplies the final state.
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

End Class
