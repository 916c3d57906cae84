Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component


Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports PP = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Player plug-in for one PowerPoint exercise, driven phase by phase: PreInit, Init,
''' InitComplete, PreTest, Test, TestComplete. Every phase closes its trace before each return
''' or throw.
''' </summary>
Friend Class AU2x4504
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declarations "

    ''' <summary>
    ''' Constantes propres à la classe
    ''' </summary>
    ''' <remarks>Les exceptions de type ApplicationException possèdent toutes comme numéro : 2xxxxxx où xxxxxx représente
    ''' le numéro donné à l'exception
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One consecutive number per player phase, each used only by that phase's generic
        ''' catch block. Per the remarks, the number follows the 2xxxxxx pattern.
        ''' </summary>
        AU2x4504_PreInit_Error = 2031807
        ''' <summary>
        ''' Number for Init failures.
        ''' </summary>
        AU2x4504_Init_Error = 2031808
        ''' <summary>
        ''' Number for InitComplete failures.
        ''' </summary>
        AU2x4504_InitComplete_Error = 2031809
        ''' <summary>
        ''' Number for PreTest failures.
        ''' </summary>
        AU2x4504_PreTest_Error = 2031810
        ''' <summary>
        ''' Number for Test failures.
        ''' </summary>
        AU2x4504_Test_Error = 2031811
        ''' <summary>
        ''' Number for TestComplete failures.
        ''' </summary>
        AU2x4504_TestComplete_Error = 2031812
    End Enum

#Region "Ressources propres à la classe & Component"

    ''' <summary>
    ''' Informations des paramètres utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

#End Region

#End Region

#Region " Methodes "

#Region " Méthodes liées d'accès "

    ''' <summary>
    ''' GUID de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Guid is returned without being derived from anything in this class.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Récupère le template des paths spécifiques à la classe et ne pouvant être récupéré par les ressources
    ''' </summary>
    ''' <remarks>Utilisé en interne dans la classe</remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType raises InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths. Because the property is Shadows, code calling through the base
            ' type gets the base property, not this one.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' The value is stored in the base field, so base members reading pioPaths see the
            ' same object.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes liées aux événements du Player "

    ''' <summary>
    ''' Ensemble des traitements à exécuter avant l'initialisation
    ''' </summary>
    ''' <remarks>Cette méthode est exécutée pour toutes les classes de l'ua avant l'appel de la méthode Init</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        '---------------------------------------------------------
        ' Début du traitement
        '---------------------------------------------------------
        ' Trace
        ' Constante propre à la classe.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' PreInit order: PowerPoint installed, template folder emptied, dialog box closed,
        ' common application tasks, user settings saved. Any non-Ok check returns its state
        ' at once, so later steps, including saving pioUserParameters, do not run.
        Try

            '---------------------------------------------------------
            ' On vérifie que Powerpoint est installé
            '---------------------------------------------------------
            Dim prs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here leaves the template folder untouched.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '---------------------------------------------------------
                ' Trace
                '---------------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' The state is handed back unchanged so the player sees why it is not ready;
                ' the base PreInit is not called on this path.
                Return prs
            End If

            '---------------------------------------------------------
            ' On prépare l'environnement pour l'exo en effaçant (dans le dossier personnel de l'utilisateur) tous les fichiers ou dossiers créés par JALRALOR
            '---------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))


            '---------------------------------------------------------
            ' On s'assure que la boite de dialogue a été fermée par l'utilisateur
            '---------------------------------------------------------

            ' Constante propre à la classe.
            prs = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' When this check fails, the template folder has already been emptied, and the
            ' user settings are not yet saved.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '---------------------------------------------------------
                ' Trace
                '---------------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returned before common tasks and the settings save.
                Return prs
            End If

            '---------------------------------------------------------
            ' Appel des propriétés par defaut(ApplicationManager, ...)
            '---------------------------------------------------------
            ' Create Marshall
            ' Active l'application
            ' Kill des Process de l'application
            ' Rend  visible l'application
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '---------------------------------------------------------
            ' Sauvegarde les parametres utilisateurs
            '---------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch err As WindowsApplicationException
            ' Trace
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown with its stack intact, so an error
            ' already numbered elsewhere is not wrapped a second time.
            Throw
        Catch ex As Exception
            '---------------------------------------------------------
            ' ex : Exception provoquée par une erreur de programmation
            ' exAr : AssignedUnits.ReadyState
            ' Throw New WindowsApplicationException
            ' Constante propre à la classe.
            ' Trace
            '---------------------------------------------------------
            Dim exAr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                            Me.GetType.ToString, ex)
            ' Each phase sets its own number from enuExceptionNumber, so the number alone
            ' tells which phase failed.
            exAr.ErrorNumber = enuExceptionNumber.AU2x4504_PreInit_Error
            ' Logged before the trace is closed and the wrapper thrown.
            Trace.TraceError("Error : " & exAr.ToString)
            ' The trace is closed on every exit path, including this one.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' The original exception travels as the inner exception; the wrapper only adds the
            ' class name and the phase number.
            Throw exAr
        End Try

        '---------------------------------------------------------
        ' Trace
        '---------------------------------------------------------
        ' Constante propre à la classe.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after every check passed and the user settings were
        ' saved.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Traitement de l'AU après le Preinit et Avant le Pretest
    ''' </summary>
    ''' <remarks>Fonction qui va traiter le transfert des données
    '''          (copie de dossier, copier/coller de fichier,
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        '---------------------------------------------------------
        ' Début du traitement
        '---------------------------------------------------------
        ' Constante propre à la classe.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '---------------------------------------------------------
        ' Déclaration des variables
        '---------------------------------------------------------
        Dim prsSourceFolder As Client.Plugin.Base.Component.FolderInfos
        ' Cleared in Finally together with the other locals.
        Dim prsDestinationFolder As Client.Plugin.Base.Component.FolderInfos
        Dim prsFileInfosList As Client.Plugin.Base.Component.FileInfos
        ' Filled only by Open below; Nothing until then.
        Dim prsPresentation As PP.Presentation = Nothing

        ' Init copies the practice file into the destination folder, then opens the copy
        ' read-write with a window. The source file is never opened. Presentation parameters
        ' are saved only after the copy is open.
        Try

#Region " Traitements "

            '---------------------------------------------------------
            ' Traitement
            '---------------------------------------------------------
            ' Initialise l'objet folderInfos nécessaire pour la copie/coller
            prsSourceFolder = New Client.Plugin.Base.Component.FolderInfos
            '- source
            prsSourceFolder.SourceFolder = Paths.SourceFilePath
            '- destination
            prsSourceFolder.DestinationFolder = Paths(Resources)

            '---------------------------------------------------------
            ' Initialise l'objet FileInfos nécessaire pour la copie/coller
            '---------------------------------------------------------
            ' Met en place le nom du fichier source
            prsFileInfosList = New Client.Plugin.Base.Component.FileInfos( _
                                    Resources.GetStringValue("File_SourceName_1"), _
                                    Resources.GetStringValue("File_DestinationName_1"))
            ' One source/destination pair is copied. File_DestinationName_1 must stay the name
            ' Init opens below and the name PreTest rebuilds its path from, or PreTest will
            ' not find the copied file.
            prsSourceFolder.FileInfosList.Add(prsFileInfosList)

            '---------------------------------------------------------
            ' Copie du ou des dossiers complet(s) de nos fichiers
            '---------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.FileCopy(prsSourceFolder)

            '---------------------------------------------------------
            ' Ouvre l'application
            '---------------------------------------------------------
            ' Active l'application pour palier à un bug de .net qui ne peut
            ' sélectionner un onglet tant que l'application n'est pas active
            My.Component.ApplicationManager.Application.Activate()

            ' Ouvre le classeur en faisant attention, en lecture-écriture
            ' Parametres
            '   readonly : false
            '   untitled : false
            '   withwindow : true
            prsPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                FileName:=Path.GetFullPath(Path.Combine(prsSourceFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                        ReadOnly:=Microsoft.Office.Core.MsoTriState.msoFalse, _
                        Untitled:=Microsoft.Office.Core.MsoTriState.msoFalse, _
                        WithWindow:=Microsoft.Office.Core.MsoTriState.msoTrue)

            '---------------------------------------------------------
            ' Maximise la fenêtre active
            '---------------------------------------------------------
            If Not prsPresentation Is Nothing Then
                ' ActiveWindow is used rather than the presentation's own window, so this
                ' maximizes whichever PowerPoint window is active at this point. Nothing is
                ' maximized if Open returned Nothing.
                With My.Component.ApplicationManager.Application.ActiveWindow
                    ' The maximized state applies to the active window only.
                    .WindowState = PP.PpWindowState.ppWindowMaximized
                End With
            End If

            '---------------------------------------------------------
            ' Récupère les paramètres for the training
            '---------------------------------------------------------
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '---------------------------------------------------------
            ' On appelle les actions réalisées par défaut ( Postest )
            '---------------------------------------------------------
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

#End Region

#Region " Exceptions "
            '---------------------------------------------------------
            ' Exceptions
            '---------------------------------------------------------
        Catch err As WindowsApplicationException
            ' Trace
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Already-numbered exceptions pass through unchanged; the Finally block still
            ' clears the locals.
            Throw
        Catch ex As Exception
            '---------------------------------------------------------
            ' ex : Exception provoquée par une erreur de programmation
            ' exAr : AssignedUnits.ReadyState
            ' Throw New WindowsApplicationException
            ' Constante propre à la classe.
            ' Trace
            '---------------------------------------------------------
            Dim exAr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType.ToString, ex)
            ' Marks failures in copying, opening, maximizing or the final Init tasks.
            exAr.ErrorNumber = enuExceptionNumber.AU2x4504_Init_Error
            ' Logged before the trace is closed and the wrapper thrown.
            Trace.TraceError("Error : " & exAr.ToString)
            ' The trace is closed on every exit path, including this one.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' The Finally block runs before this exception leaves Init.
            Throw exAr
#End Region

        Finally

#Region " LIBERATION DES ESPACES MEMOIRES "

            '---------------------------------------------------------
            ' libere l'espace memoire
            '---------------------------------------------------------
            prsSourceFolder = Nothing
            ' Cleared only as a local reference.
            prsFileInfosList = Nothing
            ' Cleared only as a local reference.
            prsDestinationFolder = Nothing
            ' Clearing these locals does not close the presentation; it stays open in
            ' PowerPoint for InitComplete, PreTest and Test.
            prsPresentation = Nothing

#End Region

        End Try

        '---------------------------------------------------------
        ' Trace
        '---------------------------------------------------------
        ' Constante propre à la classe.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when the copy, open and final tasks all completed without an exception.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Traitement de l'AU après l'exécution complete de toutes
    ''' Les initialisations de toutes les AUs
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '---------------------------------------------------------
        ' Début du traitement
        '---------------------------------------------------------
        ' Trace
        ' Constante propre à la classe.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' With no presentation open, the save and view steps are skipped entirely and only the
        ' base InitComplete runs.
        Try

            '---------------------------------------------------------
            ' Branche sur le traitement de cette AU si une présentation est ouverte
            '---------------------------------------------------------
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                '---------------------------------------------------------
                ' Sauvegarde la présentation active
                '---------------------------------------------------------
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                '---------------------------------------------------------
                ' Place le(s) slides sur la vue Normale
                '---------------------------------------------------------
                My.Component.InitComplete.ActiveSlide(PP.PpViewType.ppViewNormal, 1, True)

                '---------------------------------------------------------
                ' Enregistre la (ou les) présentation(s)
                '---------------------------------------------------------
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

            '---------------------------------------------------------
            ' Exception
            '---------------------------------------------------------
        Catch err As WindowsApplicationException
            ' Trace
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' Rethrown as is; a failure in the save or view step stops InitComplete here.
            Throw
        Catch ex As Exception
            '---------------------------------------------------------
            ' ex : Exception provoquée par une erreur de programmation
            ' exAr : AssignedUnits.ReadyState
            ' Throw New WindowsApplicationException
            ' Constante propre à la classe.
            ' Trace
            '---------------------------------------------------------
            Dim exAr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType.ToString, ex)
            ' The message text is the same as in Init, so only this number tells the two
            ' phases apart.
            exAr.ErrorNumber = enuExceptionNumber.AU2x4504_InitComplete_Error
            ' Logged before the trace is closed and the wrapper thrown.
            Trace.TraceError("Error : " & exAr.ToString)

            '---------------------------------------------------------
            ' Trace
            ' Constante propre à la classe.
            '---------------------------------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' The base InitComplete is not called when this phase fails.
            Throw exAr

        End Try

        '---------------------------------------------------------
        ' Trace
        ' Constante propre à la classe.
        '---------------------------------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Called whether or not a presentation was open.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Traitement de l'AU avant le Test
    ''' </summary>
    ''' <remarks>
    ''' Vérifications intermédiaires à mettre en place
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        '---------------------------------------------------------
        ' Déclaration des variables
        '---------------------------------------------------------
        Dim prsPresentation As PP.Presentation = Nothing

        '---------------------------------------------------------
        ' Début du traitement
        '---------------------------------------------------------
        ' Constante propre à la classe.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Each check runs only if the previous one returned Ok; the first non-Ok state
        ' is returned as is and the remaining checks are skipped.
        Try

#Region " Test intermediaire "
            'Les traitements à effectuer avant la documentation
            'seront à placer dans cette région.

            '----------------------------------------------------
            ' Test Générique
            ' Si error => renvoie le message et sort
            ' Revoi d'un message si pas OK
            '----------------------------------------------------
            Dim prs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Common-task state checked before anything in PowerPoint is touched.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Sort : Erreur Bloquant
                '----------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '----------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' A blocking state from the common checks stops PreTest before the application
                ' is activated.
                Return prs
                '----------------------------------------------------
            End If

            '----------------------------------------------------
            ' Active l'application
            '----------------------------------------------------
            My.Component.ApplicationManager.Activate()

            '---------------------------------------------------------
            ' On récupère la présentation à travailler
            '---------------------------------------------------------
            prs = My.Component.PreTest.GetPresentation(Resources, prsPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built exactly as in Init: destination folder plus
            ' File_DestinationName_1, made absolute with GetFullPath. Both places must change
            ' together.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '----------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '----------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' The lookup result decides whether the active and tag checks run.
                Return prs
            End If

            '----------------------------------------------------
            ' Vérifie que la présentation est active
            '----------------------------------------------------
            prs = My.Component.PreTest.IsPresentationActive(Resources, prsPresentation)
            ' The presentation found by path must also be the active one before its tag and
            ' slides are checked.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '----------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '----------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Returned as is when the presentation is not active.
                Return prs
            End If

            '----------------------------------------------------
            ' Vérifie la présence du Tag
            '----------------------------------------------------
            prs = My.Component.PreTest.TagOk(Resources, prsPresentation)
            ' The tag check runs only on a presentation already found and active.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '----------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '----------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Returned as is when the tag check fails.
                Return prs
            End If

            '----------------------------------------------------
            ' Vérifie si le nombre de slides est égal  a 5
            '----------------------------------------------------
            prs = My.Component.PreTest.SlidesOk(Resources, prsPresentation, 5)
            ' 5 is the expected slide count of the practice file; if that file changes, this
            ' value must change with it.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '----------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '----------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Returned as is when the slide count differs from 5.
                Return prs
            End If

#End Region

#Region " Exceptions "
            '----------------------------------------------------
            ' Exceptions
            '----------------------------------------------------
        Catch err As WindowsApplicationException
            ' Trace
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' Rethrown unchanged; the Finally block still clears prsPresentation.
            Throw
        Catch ex As Exception
            '---------------------------------------------------------
            ' ex : Exception provoquée par une erreur de programmation
            ' ar : AssignedUnits.ReadyState
            ' Throw New WindowsApplicationException
            ' Constante propre à la classe.
            ' Trace
            '---------------------------------------------------------
            Dim exAr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                            Me.GetType.ToString, ex)
            ' Marks failures raised by the checks or by activating the application.
            exAr.ErrorNumber = enuExceptionNumber.AU2x4504_PreTest_Error
            ' Logged before the trace is closed and the wrapper thrown.
            Trace.TraceError("Error : " & exAr.ToString)

            '----------------------------------------------------
            ' Trace
            ' Constante propre à la classe.
            '----------------------------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' The wrapper carries the PreTest number and the original exception as its inner
            ' exception.
            Throw exAr

#End Region

        Finally

#Region " LIBERATION DES ESPACES MEMOIRES "

            '---------------------------------------------------------
            ' Libère l'espace memoire
            '---------------------------------------------------------
            prsPresentation = Nothing

#End Region

        End Try

        '----------------------------------------------------
        ' Trace
        ' Constante propre à la classe.
        '----------------------------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Traitement de l'AU pour la validation du résultat
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        '---------------------------------------------------------
        ' Déclaration des variables
        '---------------------------------------------------------
        Dim str As String = ""

        '----------------------------------------------------
        ' Trace
        '----------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Nouvel objet Resultat (score + message) issue de l'intéface Resultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Scoring rule: Slide or Thumbnails view scores 0 with Html_Response_A. Slide Master
        ' and Master Thumbnails views both score 100. Every other view scores 0 with
        ' Html_Response_B, which names that view. A wrong view is a graded answer, not an
        ' error, so every branch returns Ok.
        Try
            'Test du mode d'affichage de la fenetre active
            'Si le mode n'est pas le bon, on renvoie un message à l'utilisateur
            'puis on sort, avec résultat OK.
            '----------------------------------------------------
            If (My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide) _
                Or (My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewThumbnails) Then
                ' Score 0 with Ok: the learner is told the view is wrong, and the exercise
                ' continues normally.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Constante propre à la classe.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Returns before the well-done message can be set.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                '----------------------------------------------------
                'Si le mode d'affichage n'est pas celui attendu, on renvoie
                'le nom du mode d'affichage courant
                '----------------------------------------------------
                If Not (My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideMaster) _
                         And Not (My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewMasterThumbnails) Then
                    ' Only views other than the four handled above reach this Select; each
                    ' listed view maps to its own resource key.
                    Select Case My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType
                        ' Handout Master is not one of the two master views that score 100.
                        Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster
                            ' Handout Master view is named by Var_View6.
                            str = Resources.GetStringValue("Var_View6")

                        ' Notes Master is not one of the two master views that score 100.
                        Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesMaster
                            ' Notes Master view is named by Var_View7.
                            str = Resources.GetStringValue("Var_View7")

                        ' Notes Page is a scored-0 view, named in the message.
                        Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesPage
                            ' Notes Page view is named by Var_View3.
                            str = Resources.GetStringValue("Var_View3")

                        ' Outline is a separate case from the Slide and Thumbnails views
                        ' handled above.
                        Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline
                            ' Outline view is named by its own resource key.
                            str = Resources.GetStringValue("Var_ViewOutline")


                        ' Slide Sorter scores 0 like every other listed view.
                        Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter
                            ' Slide Sorter view is named by Var_View2.
                            str = Resources.GetStringValue("Var_View2")


                        ' Print preview scores 0 like every other listed view.
                        Case Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview
                            ' Print preview is named by its own resource key.
                            str = Resources.GetStringValue("Var_PrintPreview")

                        ' A view not listed leaves the name empty, so "#1" is replaced by
                        ' nothing and the message shows no view name.
                        Case Else
                            ' The empty name still yields an Ok state with score 0.
                            str = ""
                    End Select
                    ' Every view reaching this point scores 0, named or not.
                    result.Score = 0
                    ' String.Replace swaps every "#1" in Html_Response_B for the view name.
                    ' Example: Slide Sorter puts the Var_View2 text in place of each "#1", and
                    ' the score stays 0.
                    result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", str)
                    ' Constante propre à la classe.
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    ' Returns before the score can be raised to 100.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            End If


            ' This is reached only when the active pane shows Slide Master or Master
            ' Thumbnails; every other view returned earlier.
            result.Score = 100
            ' HtmlWellDone is the message shown with the full score.
            result.Message = Resources.HtmlWellDone
            '----------------------------------------------------
            ' Exceptions
            '----------------------------------------------------
        Catch err As WindowsApplicationException
            ' Trace
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' A WindowsApplicationException from Test leaves result created but with no score
            ' or message set.
            Throw
        Catch ex As Exception
            '---------------------------------------------------------
            ' ex : Exception provoquée par une erreur de programmation
            ' exAr : AssignedUnits.ReadyState
            ' Throw New WindowsApplicationException
            ' Constante propre à la classe.
            ' Trace
            '---------------------------------------------------------
            Dim exAr As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ' Number used only for failures while reading the view or building the message.
            exAr.ErrorNumber = enuExceptionNumber.AU2x4504_Test_Error
            ' Logged before the trace is closed and the wrapper thrown.
            Trace.TraceError("Error : " & exAr.ToString)
            ' Trace 
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' On any other failure, result keeps its new empty state; the wrapper carries the
            ' Test number.
            Throw exAr

        End Try

        '----------------------------------------------------
        ' Trace
        '----------------------------------------------------
        ' Constante propre à la classe.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test returns its own Ok state and does not call the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Traitement de l'AU après le Test
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '---------------------------------------------------------
        ' Début du traitement
        '---------------------------------------------------------
        ' Constante propre à la classe.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Teardown order matters: presentation settings are restored while the working file is
        ' still open. Other files are closed before the user's application settings are
        ' restored. The folders are cleaned last, then PowerPoint is quit if needed.
        Try

            '---------------------------------------------------------
            ' Executes Common Tasks
            '---------------------------------------------------------
            Dim prs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than Ok stops teardown here, before settings are restored.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state gets cleanup: files in the destination and template
                ' folders are closed before returning. If that close fails, its own state is
                ' returned in place of None. Any other non-Ok state returns with
                ' nothing closed and no user settings restored.
                If prs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Si Hors procedure on veut la fermer tous les Fichiers
                    Dim prsARCloseAllFilesInJalralorFolders As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    ' Cleanup failure is reported in place of the None state.
                    If prsARCloseAllFilesInJalralorFolders.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        '---------------------------------------------------------
                        ' Trace
                        ' Constante propre à la classe.
                        '---------------------------------------------------------
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' The cleanup failure replaces the None state in what the player
                        ' receives.
                        Return prsARCloseAllFilesInJalralorFolders
                    End If
                End If

                '---------------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '---------------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' A non-Ok state other than None, or None after a successful
                ' cleanup, is returned here.
                Return prs

            End If

            '---------------------------------------------------------
            ' Restore les parametres de base pour le training
            '---------------------------------------------------------
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '---------------------------------------------------------
            ' Ferme toutes les Présentations à travailler
            '---------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '---------------------------------------------------------
            ' Ferme les autres presentations, si any
            '---------------------------------------------------------
            prs = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other presentations cannot be closed, this returns before the user's
            ' application settings are restored and before the folders are cleaned.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '---------------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '---------------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The user's application settings stay unrestored when this returns.
                Return prs
            End If

            '---------------------------------------------------------
            ' Restore les parametres de base de l'utilisateur
            '---------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '---------------------------------------------------------
            ' Supprime tous les fichiers se trouvant dans le dossier Jalralor
            '---------------------------------------------------------
            prs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            ' The same folder cleanup the None path uses; a failure here returns before
            ' QuitAppForHiddenPresentation runs.
            If prs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '---------------------------------------------------------
                ' Trace
                ' Constante propre à la classe.
                '---------------------------------------------------------
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' PreferPowerPoint stays running when this returns, as the quit step is
                ' skipped.
                Return prs
            End If
            '---------------------------------------------------------
            ' Ferme l'appli si besoin
            '---------------------------------------------------------
            My.Component.TestComplete.QuitAppForHiddenPresentation()

#Region "Exceptions"
            '---------------------------------------------------------
            ' Exceptions ( WindowsApplicationException )
            '---------------------------------------------------------
        Catch err As WindowsApplicationException
            ' Trace
            ' Constante propre à la classe.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' Rethrown unchanged, so the remaining teardown steps after the failing one do not
            ' run.
            Throw
        Catch ex As Exception
            '---------------------------------------------------------
            ' ex : Exception provoquée par une erreur de programmation
            ' ar : AssignedUnits.ReadyState
            ' Throw New WindowsApplicationException
            ' Constante propre à la classe.
            ' Trace
            '---------------------------------------------------------
            Dim exAr As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                            Me.GetType.ToString, ex)
            ' Identifies a failure anywhere in teardown, including restore, close and quit
            ' steps.
            exAr.ErrorNumber = enuExceptionNumber.AU2x4504_TestComplete_Error
            ' Logged before the trace is closed and the wrapper thrown.
            Trace.TraceError("Error : " & exAr.ToString)
            '---------------------------------------------------------
            ' Trace
            ' Constante propre à la classe.
            '---------------------------------------------------------
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' Teardown stops at the step that failed; later restores and closes are skipped.
            Throw exAr

#End Region

        End Try

        '---------------------------------------------------------
        ' Renvoi OK
        '---------------------------------------------------------
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only after the folders were cleaned and the quit step ran.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
