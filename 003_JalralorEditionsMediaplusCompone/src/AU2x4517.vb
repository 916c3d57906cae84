Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Grades one exercise through the Manager steps PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. pioUserParameters carries settings from PreInit to TestComplete, so one
''' instance must run all the steps.
''' </summary>
Class AU2x4517

    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' One code per step and helper, so the number on a wrapped error tells which method
    ''' wrapped it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4517_PreInit_Error = 2031968
        AU2x4517_Init_Error = 2031969
        AU2x4517_InitComplete_Error = 2031970
        AU2x4517_PreTest_Error = 2031971
        AU2x4517_Test_Error = 2031972
        AU2x4517_TestComplete_Error = 2031973
        AU2x4517_CheckAnimObject_Error = 2031974
        AU2x4517_RecupTimeAnimObject_Error = 2031975

    End Enum
#Region "Variables & Properties"



    'Propriétés privées contenant les diffèrents objets nécessaires à l'exercice.
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so a call made through a Manager reference reaches the
    ''' base Paths, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    '----------------------------------------------------------------------
    ' Prépare l'environnement pour l'exercice 
    '----------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification de l'installation de PowerPoint
            PreInit = My.Component.PreInit.isApplicationInstalled(Resources)

            'Si PowerPoint est installé 
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' The non-Ok state is returned as is, and nothing below runs: the template
                ' folder is not emptied and the user parameters are not saved.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            'Suppression des fichiers du répertoire contenant les exercices (JalralorRefPath)
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérification que toutes les boites de dialogue soient fermées ( DialogBox permet de connaitre le nom des boites de dialogue à surveiller )
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)

            'Si toutes les boites de dialogues ouvertes par le logiciel sont fermées 
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These parameters are used in Init and restored in TestComplete; if PreInit stops
            ' early this field stays Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Gestion de la fin de l'étape 
        Catch ex As WindowsApplicationException

            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown unchanged so an error number set deeper is kept; only other exceptions
            ' get this class's code.
            Throw
        Catch ex As Exception

            ' The original exception becomes the inner exception, and the error number records
            ' the failing step.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_PreInit_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (wex)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On success the base result is returned, not the Ok state held in PreInit.
        Return MyBase.PreInit

    End Function

    '----------------------------------------------------------------------
    ' Initialisation de l'exercice 
    '----------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim destinationFolders As FolderInfos
        Dim sourceFileGuid As FolderInfos
        Dim fileInfos As FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            destinationFolders = New FolderInfos
            destinationFolders.SourceFolder = Paths.SourceFilePath
            ' The folder and the File_DestinationName_1 name used here must match the path
            ' PreTest rebuilds, or PreTest will not find the copied file.
            destinationFolders.DestinationFolder = Paths(Resources)

            'Création de l'objet contenant les noms de fichiers. 
            fileInfos = New FileInfos(DirectCast(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), _
                                       DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))

            'Assignation du fichier à la l'objet contenant les chemins et noms de fichiers. 
            destinationFolders.FileInfosList.Add(fileInfos)

            'Copy des exercices dans le répertoire de modification, JalralorUserPath
            FileSystem.FileCopy(destinationFolders)

            My.Component.ApplicationManager.Application.Activate()

            'Ouverture UNIQUE de la présentation de la leçon 3
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(destinationFolders.DestinationFolder, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), , , True)

            'Sélection de la fenêtre à utiliser pour l'horloge (voir gestion multiclient)
            If oPresentation IsNot Nothing Then
                ' Open was called with WithWindow set to True, so the presentation has a
                ' window that ActiveWindow can reach here.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde les paramètres de la présentation avant le traitement de l'application (dans le cas ou on n'ouvre la présentation que maintenant)
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

            'Gestion de la fin de l'étape 
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Trace l'erreur
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_Init_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (wex)
        Finally
            'Libération des ressources
            destinationFolders = Nothing
            fileInfos = Nothing
            sourceFileGuid = Nothing

            'Libération de l'objet
            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    '----------------------------------------------------------------------
    ' Post initialisation de l'exercice 
    '----------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no presentation open this step is skipped without error and still returns
            ' the base result.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Tâches communes de l'étape 4 : Désactiver l'affichage pendant diaporama , renommer le slide 1
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                'Tâches spécifiques à cette étape : sélectionne le slide 1 à fixer
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
                'Tag l'objet à rendre dynamique
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' Saves the active presentation so the tags written just before are in the
                ' file on disk.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Trace l'erreur
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_InitComplete_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (wex)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    '----------------------------------------------------------------------
    ' Prépare l'environnement pour le controle d'exercice 
    '----------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Each check runs only if the previous one returned Ok; the first non-Ok
            ' state is returned to the caller as is.
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Fait passer Powerpoint au premier plan
            My.Component.ApplicationManager.Activate()

            ' GetPresentation fills oPresentation by reference, and the checks after it work
            ' on that object.
            PreTest = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)

            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.TagOk(Resources, oPresentation)

            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.SlidesOk(Resources, oPresentation, 7)

            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Trace l'erreur
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_PreTest_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (wex)
        Finally
            'Libération des ressources
            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function


    '----------------------------------------------------------------------
    ' Contrôle l'exercice 
    '----------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Définition & initialisation des variables
        Dim bBruskOk As Boolean, bWaveOk As Boolean, bTitleOk As Boolean, bButtonOk As Boolean
        ' Delays start at 0, which is also the expected value for the title and the button, so
        ' an effect whose delay is never read still passes the delay check.
        Dim iTimeTitle As Single = 0, iTimeBrusk As Single = 0, iTimeButton As Single = 0, iTimeWave As Single = 0
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing, oTag As New Tools.Tag, oShapeState As New Tools.Tag.ShapeState
        Dim iTitleShape As Integer = 0, iSubtitleShape As Integer = 0, iIndexBrusque As Integer = 0, iIndexWave As Integer = 0

        bBruskOk = True : bWaveOk = True : bTitleOk = True : bButtonOk = True

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned before any check, so the caller gets a fresh object even
        ' when a check returns early.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read before the Try, so a failure here reaches the caller without the
        ' AU2x4517_Test_Error wrapping. Every check below works on whatever presentation is
        ' active at this moment.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'S'il n'y a pas de transition (fondu )
            If oPresentation.SlideShowSettings.ShowWithAnimation = Microsoft.Office.Core.MsoTriState.msoFalse Then
                ' Checked first, so with slide-show animations turned off Html_Response_I
                ' takes precedence over every other message.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Extraction (si existe ) du ShapeState du Titre
            oShapeState = oTag.CheckPresentationShape(oPresentation, 1, DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagTitle"), False)
            'Erreur si l'étudiant no traité pas le titre
            If Not oShapeState.ShapeFound Then
                ' Html_Response_E is also given when the title text is empty, so both faults
                ' show the same message.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Récupération de l'index du titre
            iTitleShape = oShapeState.ShapeIndex

            'Extraction (si existant) du ShapeState du Sous-titre
            oShapeState = oTag.CheckPresentationShape(oPresentation, 1, DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagSubtitle"), False)
            'Erreur si l'étudiant n'a pas traité le sous-titre
            If Not oShapeState.ShapeFound Then
                ' Html_Response_F is also given when the subtitle text is empty.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Récupération de l'index du sous-titre
            iSubtitleShape = oShapeState.ShapeIndex

            'Extraction (si existant) du ShapeState du bouton
            oShapeState = oTag.CheckPresentationShape(oPresentation, 1, DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagActionButton"), True)
            'Erreur si l'étudiant n'a pas traité le bouton
            If Not oShapeState.ShapeFound Then
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Erreur si l'étudiant a créé un groupe
            If oShapeState.ShapeLevel > 0 Then
                ' Only the button's ShapeLevel is tested; the title and subtitle are not
                ' checked for grouping.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Erreur si le nombre d'animation n'est pas de 4
            If oPresentation.Slides(1).TimeLine.MainSequence.Count <> 4 Then
                ' Exactly four main-sequence effects are expected: the title, the Fly and Wave
                ' effects on the subtitle, and the action button. Counting first means the
                ' later loops only ever run over those four entries.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si le titre du document est vide
            If oPresentation.Slides(1).Shapes(iTitleShape).TextFrame.TextRange.Text = "" Then
                ' Shapes are reached by the indexes from the tag lookups, so those indexes
                ' must refer to slide 1, the slide the lookups were given.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Si le sous-titre du document est vide
            If oPresentation.Slides(1).Shapes(iSubtitleShape).TextFrame.TextRange.Text = "" Then
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle si les deux effets sont présents et si il y a un déclenchement automatique pour les deux
            If Not CheckAnimObject(oPresentation, iTitleShape, iSubtitleShape, iIndexBrusque, iIndexWave) Then
                ' CheckAnimObject also returns False when the title's animation settings
                ' differ, when the subtitle carries any effect other than Fly or Wave, or when
                ' the button has no effect, so this message covers more than the two subtitle
                ' effects.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Controle si les trois objets Texte sont présents et si il y a un déclenchement automatique pour les trois
            Call RecupTimeAnimObject(oPresentation, bTitleOk, bBruskOk, bWaveOk, bButtonOk, iTimeTitle, iTimeBrusk, iTimeWave, iTimeButton)
            ' These flags start True and RecupTimeAnimObject only ever sets them to False, so
            ' an element with no matching effect in the main sequence keeps its flag True and
            ' its delay at 0.
            If bTitleOk = False Or bBruskOk = False Or bWaveOk = False Or bButtonOk = False Then
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Si le délai de chevauchement n'est pas le bon
            If iTimeTitle <> 0 Or iTimeBrusk <> 0.5 Or iTimeWave <> 1 Or iTimeButton <> 0 Then
                ' Passes only with exact values: title 0, Fly effect 0.5 s, Wave effect 1 s,
                ' button 0. Single equality holds here because 0.5 and 1 are exact in binary;
                ' a delay of 0.49 or 0.6 gives Html_Response_D.
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si tout est OK on valide
            result.Score = 100
            ' The score is only ever 0 or 100; there is no partial credit.
            result.Message = Resources.HtmlWellDone

            'Gestion de la fin de l'étape 
        Catch ex As WindowsApplicationException
            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_Test_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (wex)
        Finally
            'Libération des ressources
            oPresentation = Nothing
            oTag = Nothing
            oShapeState = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test reports Ok on every graded outcome; pass or fail is carried only by
        ' result.Score and result.Message.
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    '----------------------------------------------------------------------
    ' Post traitement du controle d'exercice 
    '----------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            TestComplete = My.Component.TestComplete.CommonTasks(Resources)

            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'Traitement spécifique de restauration/fermeture en cas d'erreur
                If TestComplete.ReadyState = ReadyState.EnuReadyState.None Then
                    'Vérification que seul le fichier créé inialement dans Jalralor AU est ouvert dans Powerpoint

                    Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' On None, files left open in the exercise folders are closed first; if
                    ' that cleanup is not Ok its state is returned instead of the original
                    ' failure.
                    If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                ' For any non-Ok state nothing is restored and the working file stays open.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

            'Restaure les paramètres de la présentation avant le traitement de l'application (dans le cas ou on n'ouvre la présentation que maintenant)
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermer le fichier ouvert d'index 1
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres fichiers actifs
            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the other files is not Ok, the application settings are left
            ' unrestored and the folder cleanup does not run.
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

            'S'il n'y a pas de fichiers ouverts, on ferme la présentation
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Gestion de la fin de l'étape 
        Catch ex As WindowsApplicationException
            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_TestComplete_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            'Trace l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (wex)
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "Private Custom Methods"

    ''' <summary>
    ''' Returns True only when the title's animation settings match and slide 1's main sequence
    ''' holds a Fly and a Wave effect on the subtitle plus an effect on the action button.
    ''' iIndexBrusque and iIndexWave receive the positions of those two subtitle effects.
    ''' </summary>
    Private Function CheckAnimObject(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumTitle As Integer, ByVal iNumSubtitle As Integer, _
                                     ByRef iIndexBrusque As Integer, ByRef iIndexWave As Integer) As Boolean


        Dim bBrusk As Boolean = False, bWave As Boolean = False, bButton As Boolean = False, i As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckAnimObject")

        Try

            'Stockage de la description de l'animation du titre
            With oPresentation.Slides(1).Shapes(iNumTitle).AnimationSettings

                ' All six settings of the title's animation must match at once: horizontal
                ' comb entry, all text levels, not reversed, by paragraph, no sound, no after
                ' effect. One mismatch fails the whole check.
                If .EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectCombHorizontal And _
                .TextLevelEffect = Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels And _
                .AnimateTextInReverse = Microsoft.Office.Core.MsoTriState.msoFalse And _
                .TextUnitEffect = Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph And _
                .SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone And _
                .AfterEffect = Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing Then
                    'OK
                Else
                    'Il y a une erreur dans la description de la 1ère animation
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                    Return False
                End If
            End With

            'Vérification de la présence et du déclenchement des animations du TEXTE & du SOUS-TEXTE
            For i = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count

                'Test de l'identité de l'objet
                If oPresentation.Slides(1).TimeLine.MainSequence(i).Shape.Tags("Identite") = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagActionButton") Then
                    ' The button is matched by its Identite tag and the subtitle below by the
                    ' effect's display name; the two tests are independent, so one effect can
                    ' set bButton and still be examined as a subtitle effect.
                    bButton = True
                End If

                'Test de l'identité de l'objet
                If oPresentation.Slides(1).TimeLine.MainSequence(i).DisplayName.ToLower.Trim = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_SubtitleText").ToLower.Trim Then
                    'Vérifie si l'effet correspond au SOUS-TEXTE (EffectBrusque ou EffectWave)
                    Select Case oPresentation.Slides(1).TimeLine.MainSequence(i).EffectType

                        ' Only these two effect types are allowed on the subtitle, and any
                        ' other type returns False at once. Two Fly effects and no Wave still
                        ' end False, because bWave stays False.
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                            'Si c'est Brusque, indexe l'index et dit que bBrusk est OK
                            iIndexBrusque = i
                            ' The loop does not stop at the first match, so iIndexBrusque ends
                            ' with the index of the last Fly effect found.
                            bBrusk = True
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                            'Si c'est Wave, indexe l'index et dit que bWave est OK
                            iIndexWave = i
                            bWave = True
                        Case Else
                            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                            Return False
                    End Select

                End If

            Next i

            'Si il n'y a pas les deux effets SOUS-TEXTE & les trois effets ou si un seul Timing est trouvé ailleurs que sur les deux effets du Sous-Texte, retourne une erreur
            If bBrusk = False Or bWave = False Or bButton = False Then
                ' The title's presence in the main sequence is not required here; the title is
                ' judged only through its AnimationSettings above.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "True")

            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            'Trace l'erreur
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_CheckAnimObject_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw (wex)

        End Try

    End Function

    'Fonction RecupTimeAnimObject permettant de Vérifier si : 
    'Il y a un triggertype auto sur les deux objets
    'Le type d'effet sur les deux objets
    'Récupère les temps de chevauchement entre l'animation courante et précédente
    Private Sub RecupTimeAnimObject(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef bAutoTitle As Boolean, ByRef bAutoBrusque As Boolean, ByRef bAutoWave As Boolean, ByRef bAutoButton As Boolean,
                                    ByRef iDelayTitle As Single, ByRef iDelayBrusque As Single, ByRef iDelayWave As Single, ByRef iDelayButton As Single)

        ' Flags are only ever set to False here, so the caller must set them True beforehand.
        ' A delay is written only when its trigger is accepted.
        TraceHelp.DebutTrace(Me.GetType.ToString, "RecupTimeAnimObject")

        Dim i As Integer, sTexte As String

        Try

            'Récupère les temps de chevauchement entre l'animation courante et précédente pour l'objet TEXT & SOUS-TEXT
            For i = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count

                'Gestion des animations présentes et du type des animations selon la leçon
                sTexte = oPresentation.Slides(1).TimeLine.MainSequence(i).Shape.Tags("Identite")
                ' An effect whose shape carries none of the three tags is skipped without
                ' touching any flag or delay.
                If sTexte = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagTitle") Then
                    ' The title must start With Previous; any other trigger clears the flag
                    ' and its delay is never read, so it stays at its incoming value.
                    If oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious Then
                        bAutoTitle = False
                    Else
                        ' If several With Previous effects carry this tag, each one overwrites
                        ' the delay, so the last one in the sequence is the one graded.
                        iDelayTitle = oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerDelayTime
                    End If
                ElseIf sTexte = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagSubtitle") Then
                    ' Here the subtitle effects are found by the Identite tag and the effect
                    ' type, not by display name as in CheckAnimObject. Effect types other than
                    ' Fly and Wave fall through with no change to any flag.
                    Select Case oPresentation.Slides(1).TimeLine.MainSequence(i).EffectType
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly
                            If oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious Then
                                bAutoBrusque = False
                            Else
                                iDelayBrusque = oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerDelayTime
                            End If
                        Case Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave
                            If oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious Then
                                bAutoWave = False
                            Else
                                iDelayWave = oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerDelayTime
                            End If
                    End Select
                ElseIf sTexte = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_TagActionButton") Then
                    ' The button alone accepts either With Previous or After Previous; On
                    ' Click or any other trigger clears bAutoButton.
                    If oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerWithPrevious And oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerType <> Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerAfterPrevious Then
                        bAutoButton = False
                    Else
                        iDelayButton = oPresentation.Slides(1).TimeLine.MainSequence(i).Timing.TriggerDelayTime
                    End If
                End If

            Next i

            TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject", "OK")

            'Gestion de la fin de l'étape 
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x4517_RecupTimeAnimObject_Error

            'Trace l'erreur
            Trace.TraceError("Error : " & wex.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw (wex)
        End Try

    End Sub

#End Region

End Class
