''' <summary>
''' Exercise unit for a presentation task. The platform is expected to call PreInit, Init,
''' InitComplete, PreTest, Test and TestComplete in that order. Each phase writes a start and end
''' trace. Any error that is not a WindowsApplicationException is wrapped with that phase's number
''' from enuExceptionNumber.
''' </summary>
Friend Class AU2x4407
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Numéros des erreurs de l'unité
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' There is one number per phase, and each catch block sets only its own. Keep the values
        ''' consecutive and unique so a logged number points to exactly one phase.
        ''' </summary>
        AU2x4407_PreInit_Error = 2031751
        AU2x4407_Init_Error = 2031752
        AU2x4407_InitComplete_Error = 2031753
        AU2x4407_PreTest_Error = 2031754
        AU2x4407_Test_Error = 2031755
        AU2x4407_TestComplete_Error = 2031756
    End Enum

    ''' <summary>
    ''' This is filled only at the end of PreInit, then read by Init and TestComplete. If PreInit
    ''' returns early, it stays Nothing for the later phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " ManagerCrée par l'utilisation du wizard "
    ''' <summary>
    ''' Acces au Guid de l'unit dans la methode du manager.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    ''' <summary>
    ''' Acces au Paths de l'unit dans la methode du manager.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws if pioPaths holds something other than Component.Paths. Because of
            ' Shadows, callers typed as the base class reach the base member instead.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' Methode PreInit permettant de recupérer les preRequis.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        ' The installation check must come first. The template folder is emptied only when the
        ' application is installed, and before the dialog check.
        Try
            'Vérification de l'installation de l'application
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' An early return here skips the template cleanup, the common tasks and the parameter
            ' save.
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return objReadyState
            End If

            'Vider le répertore template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérification que l'utilisateur a fermé la boite de dialogue
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return objReadyState
            End If

            'Taches communes du PreInit de l'unité
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarder les paramettres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch udtExc As Common.Exceptions.WindowsApplicationException
            ' The exception is rethrown unchanged so that the ErrorNumber set where it was raised
            ' is kept.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Gestion de l'erreur 
            Dim udtExc As New Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
               Me.GetType().ToString(), e)
            udtExc.ErrorNumber = enuExceptionNumber.AU2x4407_PreInit_Error
            'Tracer l'erreur 
            Trace.TraceError("Error : " & udtExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw udtExc
        End Try
        ' The base PreInit is reached only when every check above returned Yes.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        'Appeler la methode mere
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Methode Init permettant d'initialiser une unité.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim objFiles As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim objFilesSup As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim objFolderRepListd As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'Copie d'un fichier du répertoire d'JALRALOR vers le répertoire de l'utilisateur
            objFiles = New Client.Plugin.Base.Component.FolderInfos
            objFiles.SourceFolder = Paths.SourceFilePath
            objFiles.DestinationFolder = Paths(Resources)
            ' The same File_DestinationName_1 key builds the open path below and the path in
            ' PreTest. Changing one without the others breaks the lookup.
            objFolderRepListd = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFiles.FileInfosList.Add(objFolderRepListd)
            ' The copy must finish before Presentations.Open, which reads the destination copy
            ' rather than the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFiles)

            'Mise au premier plan de l'application 
            My.Component.ApplicationManager.Application.Activate()

            'Ouvrir la présentation
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(objFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            'maximiser la presentation
            If Not objPresentation Is Nothing Then
                ' ActiveWindow is used only after Open returned a presentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'envoyer les paramétres de l'application 
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'Taches finales de l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch udtExc As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch e As Exception
            ' Gestion de l'erreur 
            Dim udtExc As New Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
               Me.GetType().ToString(), e)
            udtExc.ErrorNumber = enuExceptionNumber.AU2x4407_Init_Error
            'Tracer l'erreur 
            Trace.TraceError("Error : " & udtExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw udtExc
        Finally
            ' Only the local references are cleared. The opened presentation stays open in the
            ' application for the learner.
            objFiles = Nothing
            objFolderRepListd = Nothing
            objFilesSup = Nothing
            objPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        'Appeler la methode mere
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Methode InitComplete permettant de réaliser des taches post initialisation (facultatif).
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' With no open presentation, the tagging and the save are skipped without error, and
            ' the base InitComplete still runs.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                'Ajouter la definition des balises appropriée 
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                ' The ribbon FileSave command saves the active presentation, so the tags just
                ' added are written to the working file.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch udtExc As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch e As Exception
            ' Gestion de l'erreur 
            Dim udtExc As New Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
               Me.GetType().ToString(), e)
            udtExc.ErrorNumber = enuExceptionNumber.AU2x4407_InitComplete_Error
            'Tracer l'erreur 
            Trace.TraceError("Error : " & udtExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw udtExc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        'Appeler la methode mere
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Methode PreTest permettant de renseigner des pre-requis pour le test.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' The checks run as a chain. The first state that is not Yes is returned as is, and
            ' the later checks and the base PreTest are skipped.
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            'Activation de PowerPoint 
            My.Component.ApplicationManager.Activate()

            ' The later checks receive objPresentation as it stands after this call. The path must
            ' match the file opened in Init.
            objReadyState = My.Component.PreTest.GetPresentation(Resources, objPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            'Vérifier que la présentation est bien active
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, objPresentation)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            'Vérifier la présence de la balise de début
            objReadyState = My.Component.PreTest.TagOk(Resources, objPresentation)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            'Vérifier l'affichage d'au moins 5 slides
            objReadyState = My.Component.PreTest.SlidesOk(Resources, objPresentation, 5)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

        Catch udtExc As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch e As Exception
            ' Gestion de l'erreur 
            Dim udtExc As New Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré-test de la classe : " & _
               Me.GetType().ToString(), e)
            udtExc.ErrorNumber = enuExceptionNumber.AU2x4407_PreTest_Error
            'Tracer l'erreur 
            Trace.TraceError("Error : " & udtExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw udtExc
        Finally
            objPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        'Appeler la methode mere
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Methode Test permettant de réaliser le test de l'unité.
    ''' </summary>
    ''' <param name="result">result est un paramątre qui représente le score et le message à renvoyer au site.</param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' blnContainsSound is the flag for a matching bitmap object on the first slide.
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objCurrentSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim blnContainsSound As Boolean = False
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        'Instancier le result 
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        'Récupérer l'instance du docment et application ouvert 
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' Only failures from here on are wrapped with AU2x4407_Test_Error. The ActivePresentation
        ' read above sits outside this block.
        Try
            'Itérer sur toutes les formes de la première slide et vérifier les bitmaps
            objCurrentSlide = objPresentation.Slides.Item(1)
            ' Shapes is 1-based, so the loop runs from 1 to Count inclusive. With zero shapes the
            ' loop is skipped and the score is 0.
            For lngCpt As Integer = 1 To objCurrentSlide.Shapes.Count
                'Test all bitmap on slide
                If objCurrentSlide.Shapes.Item(lngCpt).Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject Then
                    ' The first shape whose ProgID equals the resource value is enough, so the
                    ' loop stops there.
                    If objCurrentSlide.Shapes.Item(lngCpt).OLEFormat.ProgID = Resources.GetStringValue("Var_BitmapProgId") Then
                        blnContainsSound = True
                        Exit For
                    End If
                End If
            Next

            ' Scoring is all or nothing: 0 or 100. A missing bitmap still returns Yes, because a
            ' wrong answer is a result, not an error state.
            If Not blnContainsSound Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch udtExc As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch e As Exception
            ' Gestion de l'erreur 
            Dim udtExc As New Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase du test de la classe : " & _
               Me.GetType().ToString(), e)
            udtExc.ErrorNumber = enuExceptionNumber.AU2x4407_Test_Error
            'Tracer l'erreur 
            Trace.TraceError("Error : " & udtExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw udtExc
        Finally
            objPresentation = Nothing
        End Try
        ' The trace label tells the two outcomes apart: "Ok" for a score of 100, "Html_Response_A"
        ' for a score of 0.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Methode TestComplete permettant de réaliser des taches post-test.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            ' Only a None state triggers closing the folder files before returning. Any other state
            ' that is not Ok is returned with nothing closed. In both cases the user's settings
            ' are not restored.
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If the close fails, its state is returned in place of the None.
                    Dim objReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not objReadyStateClose.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return objReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

            'replacer les paramettres others et presentation 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

            'replacer les paramettres application 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            'Fermer tous les documents JalralorFolder ainsi que template 
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure here returns before QuitAppForHiddenPresentation, so the application is
            ' left running.
            If Not objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

            'quitter l'app si présentation invisible 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch udtExc As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch e As Exception
            ' Gestion de l'erreur 
            Dim udtExc As New Common.Exceptions.WindowsApplicationException( _
               "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
               Me.GetType().ToString(), e)
            udtExc.ErrorNumber = enuExceptionNumber.AU2x4407_TestComplete_Error
            'Tracer l'erreur 
            Trace.TraceError("Error : " & udtExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw udtExc
        End Try
        ' The base TestComplete runs only after every restore and close step returned Yes.
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        'Appeler la methode mere
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
