Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Assessment step for one PowerPoint exercise. It copies the exercise file into the working
''' folder and opens it, then grades the background colour of slide 1 against the other slides.
''' </summary>
Friend Class AU2x4501
    Inherits AssignedUnit.Manager

#Region "Declarations"

    ' Déclaration de la liste des erreurs remontées par l'icône par exception non intercepté (UnHandle)
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each value is stamped on the WindowsApplicationException that wraps an unexpected
        ''' error in the stage of the same name, so a logged number points to the stage that
        ''' failed. Keep the values distinct.
        ''' </summary>
        AU2x4501_PreInit_Error = 2031763
        AU2x4501_Init_Error = 2031764
        AU2x4501_InitComplete_Error = 2031766
        AU2x4501_PreTest_Error = 2031767
        AU2x4501_Test_Error = 2031768
        AU2x4501_TestComplete_Error = 2031769
    End Enum

    ''' <summary>
    ''' Filled in PreInit, then used to save presentation settings in Init and to restore both
    ''' sets of settings in TestComplete. If PreInit returns before that point, this stays
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Properties"

    ''' <summary>
    ''' Identifiant unique de la classe.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Id de la classe sous la forme d'un GUID</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Propriété permettant de contextualiser les chemins utiles à l'exercice : répertoire de travail élève, 
    ''' répertoire des fichiers sources...
    ''' </summary>
    ''' <value>Rappel: pioPaths est une variable de type "Component.Paths"</value>
    ''' <returns>pioPaths "Component.Paths"</returns>
    ''' <remarks></remarks>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths

        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Première méthode invoqué lors du traitement d'une classe.
    ''' </summary>
    ''' <returns>ReadyState définissant si la pré-initialisation s'est correctement déroulée.
    ''' <para>En cas d'erreur, de problème interdisant le traitement ultérieur de la classe, retourne FALSE.</para></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit below calls FinTrace with the same name, including early returns and both
        ' catch branches, so each DebutTrace is closed. Keep this pairing when adding a
        ' return.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Test le lancement de l'application concerné
            Dim ret_ApplicationInstalled = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A failed check hands its own ReadyState back unchanged and skips MyBase.PreInit,
            ' so the caller sees which condition failed. Nothing is emptied or saved on this
            ' path.
            If ret_ApplicationInstalled.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret_ApplicationInstalled
            End If

            'vidage du répertoire de template Jalralor
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'test la fermeture des fenêtres de controle de l'application concernée
            Dim ret_DialogBox = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' By this point the template folder has already been emptied, even if this check
            ' makes the step stop.
            If ret_DialogBox.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret_DialogBox
            End If

            'Lancement des tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde du/des paramètres
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Errors that are already WindowsApplicationException are rethrown untouched to
            ' keep their own ErrorNumber. Only other exceptions are wrapped with this stage's
            ' number. Every method here follows this rule.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ErrMsg As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ErrMsg.ErrorNumber = enuExceptionNumber.AU2x4501_PreInit_Error
            Trace.TraceError("Error : " & ErrMsg.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ErrMsg
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after every check above passed and the settings
        ' were saved.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Méthode d'initialisation de la classe.
    ''' </summary>
    ''' <returns>ReadyState définissant si la pré-initialisation s'est correctement déroulée.
    ''' <para>En cas d'erreur, de problème interdisant le traitement ultérieur de la classe, retourne FALSE.</para></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Déclaration des variables utilisées
        Dim ObjFolders As Base.Component.FolderInfos
        Dim objFiles As Base.Component.FileInfos
        Dim objListFiles As Base.Component.FolderInfos
        Dim presentie As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'Récupération des fichiers de leurs repertoire source 
            'a leurs repertoire destination
            ObjFolders = New Base.Component.FolderInfos
            ' Files go from the exercise source folder to the learner's working folder.
            ' PreTest later looks for the copy in that same working folder.
            ObjFolders.SourceFolder = Paths.SourceFilePath
            ObjFolders.DestinationFolder = Paths(Resources)

            ' The copy is renamed to File_DestinationName_1. Init opens that name and PreTest
            ' searches for it, so all three uses must read the same resource key.
            objFiles = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))

            ObjFolders.FileInfosList.Add(objFiles)
            ' The copy must finish before the open below, which reads the destination path
            ' rather than the source.
            Base.Component.FileSystem.FileCopy(ObjFolders)

            'Activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture des fichiers
            presentie = My.Component.ApplicationManager.Application.Presentations.Open( _
                Path.GetFullPath(Path.Combine(ObjFolders.DestinationFolder, _
                Resources.GetStringValue("File_DestinationName_1"))), _
                Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The file was opened editable, as a titled file and with a window (ReadOnly and
            ' Untitled false, WithWindow true), so ActiveWindow is expected to be that
            ' presentation's window. It is maximized only when Open returned an object.
            If presentie Is Nothing = False Then _
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            'Sauvegarde des paramètres de presentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Lancement des tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ErrMsg As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ErrMsg.ErrorNumber = enuExceptionNumber.AU2x4501_Init_Error
            Trace.TraceError("Error : " & ErrMsg.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ErrMsg
        Finally
            'Décharge des variables
            ObjFolders = Nothing
            objFiles = Nothing
            objListFiles = Nothing
            presentie = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Méthode invoquée immédiatement après l'Init, permettant d'effectuer un traitement sur la page HTML de la classe.
    ''' </summary>
    ''' <returns>ReadyState définissant si la pré-initialisation s'est correctement déroulée.
    ''' <para>En cas d'erreur, de problème interdisant le traitement ultérieur de la classe, retourne FALSE.</para></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' When no presentation is open this block is skipped and the base result is still
        ' returned.
        Try

            'Si une présentation est ouverte
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                'Lance les tâches communes de l'étape
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                'active la seule et unique slide
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                'Lancement de la commande suivante dans le menu File: "Save"
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ErrMsg As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ErrMsg.ErrorNumber = enuExceptionNumber.AU2x4501_InitComplete_Error
            Trace.TraceError("Error : " & ErrMsg.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ErrMsg
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Méthode exécutée immédiatement avant le test.
    ''' Celle ci permet de s'assurer, avant de lancer le processus de vérification, que les conditions requises sont réunies pour lancer le test.
    ''' </summary>
    ''' <returns>ReadyState définissant si la méthode s'est correctement déroulée.
    ''' <para>En cas d'erreur, de problème interdisant le traitement ultérieur de la classe, retourne FALSE.</para></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Filled by reference in GetPresentation. The checks after it rely on that object,
        ' which is why they run only after GetPresentation reports Ok.
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Lancement des tâches communes
            Dim ret_CommonTask = My.Component.PreTest.CommonTasks(Resources)
            If ret_CommonTask.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret_CommonTask
            End If

            'Active l'application
            My.Component.ApplicationManager.Activate()

            'Récupération de la présentation
            Dim ret_isPresentationExist = My.Component.PreTest.GetPresentation(Resources, objPresentation, _
            Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ret_isPresentationExist.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret_isPresentationExist
            End If

            'Vérifie que la présentation est active
            Dim ret_isPresentationActive = My.Component.PreTest.IsPresentationActive(Resources, objPresentation)
            If ret_isPresentationActive.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret_isPresentationActive
            End If

            'Vérifie le marquage de la présentation
            Dim ret_MarkOk = My.Component.PreTest.TagOk(Resources, objPresentation)
            If ret_MarkOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret_MarkOk
            End If

            'Vérifie que le nombre de slides est acceptable
            Dim ret_SlideOk = My.Component.PreTest.SlidesOk(Resources, objPresentation, 5)
            ' The 5 is passed as given to SlidesOk. Test itself still walks every slide from 2
            ' up to Slides.Count.
            If ret_SlideOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret_SlideOk
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ErrMsg As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            ErrMsg.ErrorNumber = enuExceptionNumber.AU2x4501_PreTest_Error
            Trace.TraceError("Error : " & ErrMsg.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ErrMsg

        Finally

            objPresentation = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Méthode principale de la classe permettant de vérifier si le comportement de l'élève est correct.
    ''' </summary>
    ''' <param name="result">Variable de type "Interfaces.AssignedUnit.Result" dans laquelle sera placé le résultat du test.</param>
    ''' <returns>ReadyState définissant si la Méthode s'est correctement exécutée.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Test reads ActivePresentation rather than looking the file up by path. It relies on
        ' PreTest having confirmed that the working file is the active one.
        Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result object is created before any check, so the ByRef argument is never left
        ' Nothing once this line has run.
        result = New Interfaces.AssignedUnit.Result

        'Récupère la présentation active
        presentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'Contrôle si l'arrière-plan de la slide 1 est un remplissage uni
            If presentation.Slides.Item(1).Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillSolid Then

                'Contrôle si la couleur est la prédéfinie
                If presentation.Slides.Item(1).Background.Fill.ForeColor.RGB.ToString = Resources.GetStringValue("Var_InitialColor") Then

                    ' Order of verdicts: slide 1 solid but still the initial colour gives D,
                    ' slide 1 solid in any colour other than the end colour gives C, and slide
                    ' 1 not solid gives B. Only after that are the other slides checked (A). A
                    ' learner with several faults therefore gets the slide-1 message first.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                    'Contrôle si la couleur est celle voulue
                ElseIf presentation.Slides.Item(1).Background.Fill.ForeColor.RGB.ToString <> Resources.GetStringValue("Var_EndColor") Then

                    ' Colours are compared as the decimal string of ForeColor.RGB, where red
                    ' is the low byte. Pure red is 255 and pure blue is 16711680, so
                    ' Var_InitialColor and Var_EndColor must be stored in this decimal form,
                    ' not as hex.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            End If

            'Contrôle si l'arrière-plan de la slide 1 n'est pas un remplissage uni
            If presentation.Slides.Item(1).Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                ' This is reached only when slide 1 is not solid. A solid slide 1 has either
                ' returned above or carries the end colour, and in that case it falls through
                ' to the slide loop.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle si les autres slides ont été coloriées
            For CompteurSlide As Integer = 2 To presentation.Slides.Count

                'Contrôle le type de remplissage
                If presentation.Slides.Item(CompteurSlide).Background.Fill.Type <> Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                    ' Slides 2 onward must stay solid and keep the initial colour. A change of
                    ' fill type or of colour on any one of them gives the same message A. With
                    ' a single slide the loop runs zero times and the learner passes on slide
                    ' 1 alone.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Contrôle la couleur de remplissage
                If presentation.Slides.Item(CompteurSlide).Background.Fill.ForeColor.RGB.ToString <> Resources.GetStringValue("Var_InitialColor") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Next

            'Réussite du test
            result.Score = 100
            ' Full marks only when slide 1 has the end colour and every other slide is
            ' unchanged.
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ErrMsg As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            ErrMsg.ErrorNumber = enuExceptionNumber.AU2x4501_Test_Error
            Trace.TraceError("Error : " & ErrMsg.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ErrMsg

        Finally

            'Décharge des variables
            presentation = Nothing

        End Try

        ' Reached only on the success path. Every failing verdict returned earlier with its
        ' own response key in the trace.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Dernière méthode invoquée lors du traitement d'une classe.
    ''' </summary>
    ''' <returns>ReadyState définissant si la Méthode s'est correctement exécutée.
    ''' <para>En cas d'erreur, de problème interdisant le traitement ultérieur de la classe, retourne FALSE.</para></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState


        Trace.WriteLine("DEBUT function " + Me.GetType.ToString + ".TestComplete")
        Trace.Indent()

        Try

            'Lancement des tâches communes
            Dim ret_CommonTask = My.Component.TestComplete.CommonTasks(Resources)
            If ret_CommonTask.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For None, the files in the working and template folders are closed
                ' without saving before the state is returned. A failure to close takes
                ' priority and is returned instead. Any other non-Ok state returns at once,
                ' with no file closed and no setting restored.
                If ret_CommonTask.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les fichiers ouverts tout en n'enregistrant pas de document potentiellement modifié.
                    Dim ret_CloseAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ret_CloseAllFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ret_CloseAllFiles
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret_CommonTask
            End If

            'Restaurer ses options
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres Présentations
            Dim ret_CloseAllOtherFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation settings were restored while the working file was still open,
            ' mirroring Init, which saved them after opening it.
            If ret_CloseAllOtherFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret_CloseAllOtherFiles
            End If

            'Restaurer ses options
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme tous les fichiers ouverts
            Dim ret_CloseOk = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Application settings were restored only after the presentations were closed,
            ' mirroring PreInit, which saved them before anything was opened.
            If ret_CloseOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret_CloseOk
            End If

            'Permet de quitter l'application si une invite de message est bloquante pour la fermeture
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim ErrMsg As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            ErrMsg.ErrorNumber = enuExceptionNumber.AU2x4501_TestComplete_Error
            Trace.TraceError("Error : " & ErrMsg.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ErrMsg
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' QuitAppForHiddenPresentation above runs only when every close step reported Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
