Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Resources
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

''' <summary>
''' Runs the assessment phases in order: PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete. pioUserParameters is filled in PreInit and read in Init and TestComplete, so
''' if PreInit returns early it stays Nothing for those later phases.
''' </summary>
Friend Class AU2x4514
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables, propriétés et méthodes privées et protégées"

#Region "Attributs"
    ''' <summary>
    ''' Objet paramètres de la présentation pour l'unité affectée
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

#End Region


#Region "Enumerations"

    ''' <summary>
    ''' Enumération des exceptions
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One consecutive code per phase, assigned to ErrorNumber when an unexpected exception
        ''' is wrapped. Each value must stay unique to identify the unit and phase.
        ''' </summary>
        AU2x4514_PreInit_Error = &H1F0141
        AU2x4514_Init_Error = &H1F0142
        AU2x4514_InitComplete_Error = &H1F0143
        AU2x4514_PreTest_Error = &H1F0144
        AU2x4514_Test_Error = &H1F0145
        AU2x4514_TestComplete_Error = &H1F0146
    End Enum

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Chemins utilisés par l'unité affectée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds an incompatible
            ' object.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"


#End Region

#Region "Constructeurs"

#End Region

#End Region

#Region "Variables, propriétés et méthodes publiques et amies"

#Region "Enumerations"


#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Identifiant unique de la classe représentant l'unité affectée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#End Region

#Region "Méthodes publiques et amies"

#Region "Méthodes de l'unité"

    ''' <summary>
    ''' Prépare le système avant le déroulement de l'unité
    ''' </summary>
    ''' <returns>Etat de préparation du système</returns>
    ''' <remarks>
    ''' Les vérifications nécessaires à faire avant le déroulement de l'unité sont ajoutées ici
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Debut
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérifie si les produits nécessaires au déroulement de l'unité sont installés
            Dim oReadyStat As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips emptying the template folder and saving the application
            ' settings.
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return oReadyStat
            End If

            '*Création des dossiers de travail jalralor et template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérifie si une boite de dialogue est ouverte
            oReadyStat = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                ' At this point the template folder has already been emptied, but the settings
                ' have not been saved yet.
                Return oReadyStat
            End If

            'Vérifie si l'application peut être lancée (les fichiers sont fermés ; écran de bienvenue mis à part, etc ...)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde les paramètres de la présentation
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' Component exceptions already carry their own number and are rethrown as they
            ' are. Only other exceptions are wrapped with this phase's code.
            Throw

        Catch ex As Exception
            'Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4514_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", e.ToString))

            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw e
        End Try

        'Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base implementation runs only after every local step succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise le système pour la réalisation de l'unité
    ''' </summary>
    ''' <returns>Etat de préparation du système</returns>
    ''' <remarks>
    ''' Les opérations nécessaires à faire pour initialiser le système sont placées ici
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfo As FileInfos
        Dim oFilesListToLock As FolderInfos
        Dim oTempListOfFilesLocked As FolderInfos
        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            '1ERE ETAPE : COPIE DES FICHIERS DE L'UNITE DANS EDITIONS JALRALOR
            'Copie du fichier *.pps contenant l'unité
            oFilesListToLock = New FolderInfos
            oFilesListToLock.SourceFolder = Paths.SourceFilePath
            oFilesListToLock.DestinationFolder = Paths(Resources)

            ' The destination name must match the one used to open the file here and to locate
            ' it again in PreTest.
            oFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFilesListToLock.FileInfosList.Add(oFileInfo)

            'Copie/renomme le fichier de travail
            FileSystem.FileCopy(oFilesListToLock)

            '2NDE ETAPE : INITIALISATION DE L'APPLICATION ET DES FICHIERS JALRALOR
            My.Component.ApplicationManager.Application.Activate()

            '*Ouvre le fichier jalralor
            Presentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFilesListToLock.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The arguments are ReadOnly false, Untitled false and WithWindow true. The file
            ' opens editable, under its own name and in a window, so the FileSave issued in
            ' InitComplete writes back to this same file.
            If Presentation IsNot Nothing Then
                ' Maximizes only when Open returned a presentation, and acts on whichever
                ' window is active at that moment.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '3EME ETAPE : INITIALISATION ET NETTOYAGE
            'Paramètre la présentation pour l'unité affectée
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Equivalent à Renommer le fichier JALRALOR actif, effacer les commentaires, finaliser la présentation pour le bon déroulement, etc
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException
            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As Exception
            'Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4514_Init_Error
            Trace.TraceError(String.Concat("Error : ", e.ToString))

            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw e

        Finally
            'Libération de la mémoire
            oFileInfo = Nothing
            ' Clears the local references only. The presentation stays open for the next
            ' phases.
            oFilesListToLock = Nothing
            oTempListOfFilesLocked = Nothing
            Presentation = Nothing
        End Try

        'Fin
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Finalise la phase d'initialisation et prépare le système pour terminer l'unité quelle que soit la suite
    ''' </summary>
    ''' <returns>Etat de préparation du système</returns>
    ''' <remarks>
    ''' Les autres opérations nécessaires à faire pour finaliser la phase d'initialisation et sauvegarder
    ''' le document (au cas ou le candidat décide de ne pas le sauvegarder) sont placées ici
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Debut
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no presentation open, nothing is tagged or saved, but the base InitComplete
            ' is still called.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                'Déroulement de tâches communes aux unités
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                '*Affiche uniquement la première diapositive en mode normal
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                '*Identification des shapes
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                'Sauvegarde le fichier actif
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Exceptions.WindowsApplicationException
            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch ex As Exception
            'Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4514_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)

            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw e
        End Try

        'Fin
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Prépare le système avant le passage du test
    ''' </summary>
    ''' <returns>Etat de préparation du système</returns>
    ''' <remarks>
    ''' Les vérifications nécessaires à faire pour préparer le système pour la mesure sont placées ici
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim PresentationAInspecter As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '1ERE ETAPE
            '*Vérifie s'il a pu y avoir une erreur à l'exécution
            Dim oReadyStat As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyStat
            End If

            '2EME ETAPE : Active l'application
            My.Component.ApplicationManager.Activate()

            '3EME ETAPE
            '*Récupération des références nécessaires au déroulement du test
            oReadyStat = My.Component.PreTest.GetPresentation(Resources, PresentationAInspecter, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' PresentationAInspecter is filled by reference here, and the next three checks
            ' depend on it. Each failing check returns its own state before the later checks
            ' run.
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyStat
            End If

            '4EME ETAPE
            '*Vérifie si la présentation ciblée est active
            oReadyStat = My.Component.PreTest.IsPresentationActive(Resources, PresentationAInspecter)
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyStat
            End If

            '5EME ETAPE
            '*Vérifie que les objets de la diapositive concernée par l'unité affectée peuvent être retrouvés via les tags
            oReadyStat = My.Component.PreTest.TagOk(Resources, PresentationAInspecter)
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return oReadyStat
            End If

            '6EME ETAPE
            '*Vérifie le nombre de diapositives que contient la présentation
            oReadyStat = My.Component.PreTest.SlidesOk(Resources, PresentationAInspecter, 7)
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'Fin
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return oReadyStat
            End If

        Catch ex As Exceptions.WindowsApplicationException
            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As Exception
            'Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4514_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", e.ToString))

            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw e

        Finally
            ' Runs on each early return too. Only the local reference is cleared.
            PresentationAInspecter = Nothing
        End Try

        'Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test du travail produit par le candidat
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>Etat de préparation du système</returns>
    ''' <remarks>
    ''' Les différents tests sont placés ici
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        ' TitleIndex keeps this value unless the title shape is found.
        Const cShapeIndexNotFound As Integer = 0

        Dim PresentationAVerifier As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim Tag As Tag = New Tag()
        Dim ResultShape As Tag.ShapeState = New Tag.ShapeState()

        Dim TitleIndex As Integer = cShapeIndexNotFound
        Dim i As Integer
        Dim icTitleText As Integer = 0
        Dim msSubtitleText As String = ""
        Dim icSubtitleText As Integer = 0
        Dim msButtonText As String = ""
        Dim icActionButtonText As Integer = 0

        'Debut
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Récupère le travail effectué par le candidat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'La présentation active au moment du lancement du test
        PresentationAVerifier = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Règles de score pour la SAS 4513, unité 4514, ajout de titre
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' D'abord, l'objet titre est-il présent ?
            If PresentationAVerifier.SlideShowSettings.ShowWithAnimation = MsoTriState.msoFalse Then
                ' A failed rule is a grading result, not an error. The score is set to 0, the
                ' message key is traced, and Ok is returned so the caller continues normally.
                ' The first failing rule in the order below decides the message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' Only slide 1 is searched. Its shape index is kept for the animation check on the
            ' title further down.
            ResultShape = Tag.CheckPresentationShape(PresentationAVerifier, 1, Resources.GetStringValue("Var_TagTitle"), False)
            If ResultShape.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                TitleIndex = ResultShape.ShapeIndex
            End If

            ' et maintenant l'objet sous-titre ?
            If Tag.CheckPresentationShape(PresentationAVerifier, 1, Resources.GetStringValue("Var_TagSubtitle"), False).ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' le bouton a-t-il été ajouté ?
            ResultShape = Tag.CheckPresentationShape(PresentationAVerifier, 1, Resources.GetStringValue("Var_TagActionButton"), True)
            ' Only the button lookup passes True as the last argument, and only its ShapeLevel
            ' is checked next.
            If ResultShape.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' le bouton ajouté l'a-t-il été à un niveau acceptable dans la séquence ?
            If ResultShape.ShapeLevel > 0 Then
                ' Any level above 0 fails with response Z, even though the button was found.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_Z")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
            ' Deuxième série de règles de score pour cette même SAS.
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
            ' Identification des shapes de manière plus certaine
            ' Dans le cas d'une animation multiple, récupérer celui qui est "titre" et celui qui est "sous-titre"
            For i = 1 To PresentationAVerifier.Slides(1).TimeLine.MainSequence.Count
                ' An entry whose Identite tag matches none of the three resource values is
                ' skipped. If the main sequence is empty, the loop does not run and
                ' icActionButtonText stays 0, which leads to response D below.
                Dim idString As String = PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).Shape.Tags("Identite")
                ' If/ElseIf counts each entry under one tag only. msSubtitleText keeps the
                ' trimmed name of the last title-tagged entry and msButtonText that of the
                ' last subtitle-tagged entry.
                If idString = Resources.GetStringValue("Var_TagTitle") Then
                    ' Présence d'un titre
                    icTitleText = icTitleText + 1

                    If PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).DisplayName IsNot Nothing Then
                        ' supprimer des éventuels espaces qui traînent
                        msSubtitleText = (PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).DisplayName).Trim()
                    End If
                ElseIf idString = Resources.GetStringValue("Var_TagSubtitle") Then
                    ' Présence d'un sous-titre
                    icSubtitleText = icSubtitleText + 1

                    ' supprimer des éventuels espaces qui traînent
                    msButtonText = (PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).DisplayName).Trim()

                ElseIf idString = Resources.GetStringValue("Var_TagActionButton") Then
                    ' Présence d'un bouton
                    icActionButtonText = i
                End If
            Next i

            ' On vérifie que l'unité affectée SAS est bien réalisée
            If icActionButtonText = 0 Then
                ' icActionButtonText holds the position of the last button-tagged entry, so 0
                ' means no main-sequence effect targets the button, even though the shape
                ' itself was found above.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' l'affectation des shapes a failli
            If icTitleText = 0 Then
                ' Exactly one title effect is required: none gives E and two or more gives F.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            If icTitleText <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' Vérifications avec l'animation
            ' 1. Vérifications pour le titre
            ' 1.1 l'animation, entrée + machine à écrire
            ' Si le nom du shape est vide alors le titre n'a pas été clique sur le titre et on affiche une erreur
            If msSubtitleText = "" Then
                ' A title effect whose trimmed name is blank gets the same message B as a
                ' missing title shape.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' TitleIndex comes from the tag lookup above and is never 0 here, because a
            ' missing title already returned response B.
            With PresentationAVerifier.Slides(1).Shapes(TitleIndex).AnimationSettings
                ' All six settings must match at once, and the entry effect must equal ppEffectBoxIn (3074)
                ' exactly. And does not short-circuit, so SoundEffect is read even when an
                ' earlier condition already fails.
                If Not ((.EntryEffect = Microsoft.Office.Interop.PowerPoint.PpEntryEffect.ppEffectBoxIn) And _
                   (.TextLevelEffect = Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels) And _
                   (.AnimateTextInReverse = MsoTriState.msoFalse) And _
                   (.TextUnitEffect = Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph) And _
                   (.SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone) And _
                   (.AfterEffect = Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                    Return New ReadyState(ReadyState.enuReadyState.Ok)
                End If
            End With

            ' 1.2 Le nombre d'animations
            ' La séquence contient : lire mp3, Entrée + machine à écrire, mp3 sous-titre, Entrée + machine à écrire
            If icSubtitleText = 0 Then
                ' The order of these three tests decides which message is shown. For example,
                ' three subtitle effects with a non-blank last name give I, while a blank last
                ' name gives C whatever the count is.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            ElseIf msButtonText = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            ElseIf icSubtitleText <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            End If

            ' on s'occupe plus particulièrement aux deux actions sub1 et sub2 :
            If PresentationAVerifier.Slides(1).TimeLine.MainSequence.Count <> 4 Then
                ' At least four entries are already required by the loop above: exactly one
                ' tagged title, exactly two tagged subtitle and at least one tagged button.
                ' Requiring exactly four therefore means the sequence holds only those
                ' entries, and the positional check below can index 1 to 4 without going out
                ' of range.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_M")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_M")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                ' The earlier check guarantees icSubtitleText is 2 on entry here, so the first
                ' entry whose trimmed name equals Var_SubtitleText takes the first branch and
                ' sets the counter to 1, and every later match takes the second branch. With
                ' matches at positions 3 and 4, entry 3 must be Wave (else J) and entry 4 must
                ' be Fly (else K). This name comparison is case-sensitive, unlike the
                ' positional check below.
                For i = 1 To PresentationAVerifier.Slides(1).TimeLine.MainSequence.Count
                    If PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).DisplayName.Trim = _
                            Resources.GetStringValue("Var_SubtitleText") Then
                        If icSubtitleText <> 1 Then
                            ' cas du premier sous-titre
                            If PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).EffectType <> Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_J")
                                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_J")
                                Return New ReadyState(ReadyState.enuReadyState.Ok)
                            End If
                            ' From here on the counter only selects the branch and no longer
                            ' counts subtitle effects.
                            icSubtitleText = 1
                        Else
                            ' cas du deuxième sous-titre
                            If PresentationAVerifier.Slides(1).TimeLine.MainSequence(i).EffectType <> Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly Then
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_K")
                                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_K")
                                Return New ReadyState(ReadyState.enuReadyState.Ok)
                            End If
                        End If
                    End If

                Next i
            End If

            ' Verifions maintenant que l'unité est bien réalisée
            If (PresentationAVerifier.Slides(1).TimeLine.MainSequence(1).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_FileSound").Trim.ToLower) Or _
                (PresentationAVerifier.Slides(1).TimeLine.MainSequence(2).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_TitleText").Trim.ToLower) Or _
                (PresentationAVerifier.Slides(1).TimeLine.MainSequence(3).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_SubtitleText").Trim.ToLower) Or _
                (PresentationAVerifier.Slides(1).TimeLine.MainSequence(4).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_SubtitleText").Trim.ToLower) _
                Then
                ' une des séquences a failli
                result.Score = 0
                ' Reached when any of positions 1 to 4, trimmed and lowercased, differs from
                ' Var_FileSound, Var_TitleText, Var_SubtitleText and Var_SubtitleText
                ' respectively. Or does not short-circuit, so all four names are read every
                ' time.
                result.Message = Resources.GetStringValue("Html_Response_L")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_L")
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                ' This is the only path that sets 100. Every failing rule sets 0, so there is
                ' no partial score.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As Exceptions.WindowsApplicationException
            ' Rethrown unchanged so the ErrorNumber set by the component is kept. Other
            ' exceptions are wrapped with the Test error number.
            Throw

        Catch ex As Exception
            'Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString()), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4514_Test_Error
            Trace.TraceError(String.Concat("Error : ", e.ToString))

            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw e
        Finally
            ' Runs on every path, including each early Return above, and only clears the local
            ' references.
            PresentationAVerifier = Nothing
            Tag = Nothing
            ResultShape = Nothing
        End Try

        'Fin
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        ' cas idéal
        Return New ReadyState(ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Finalise la phase du test et prépare le système pour terminer l'unité quelle que soit la suite
    ''' </summary>
    ''' <returns>Etat de préparation du système</returns>
    ''' <remarks>
    ''' Les autres opérations nécessaires à faire pour finaliser la phase d'inititalisation sont placées ici
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Debut
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            '1ERE ETAPE
            '*Vérifie s'il a pu y avoir une erreur à l'exécution
            Dim oReadyStat As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok state ends this phase. Only the None state also closes the files in
            ' the working and template folders first.
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                'S'il y a eu une erreur pendant l'unité affectée, ferme les fichiers et désactive les forcecloses
                If oReadyStat.ReadyState = ReadyState.enuReadyState.None Then
                    Dim oCloseReadyStat As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        ' When closing the files fails, its state is returned instead of the
                        ' original error state.
                        Return oCloseReadyStat
                    End If
                End If

                'On a terminé la fonction car il y a eu une erreur lors de l'exécution
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyStat
            End If

            '2EME ETAPE
            '*Restaure les paramètres de la présentation de l'unité affectée
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '*Ferme le fichier JALRALOR
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            '4EME ETAPE
            '*Fermeture de toutes les présentations (powerpoint) ouvertes (en dehors des  présentations d'Jalralor)
            oReadyStat = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before the application settings are restored and before
            ' the folder files are closed.
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyStat
            End If

            '5EME ETAPE
            '*Restaure les paramètres de l'application pour un bon fonctionnement de l'Editor
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '6EME ETAPE
            '*Ferme tous les fichiers ouverts dans les dossiers working et templates de Editions JALRALOR (notamment l'Editor si ouvert)
            oReadyStat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure here returns before the application is quit.
            If oReadyStat.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return oReadyStat
            End If

            ' Reached only when every earlier step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Exceptions.WindowsApplicationException
            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As Exception
            'Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4514_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", e.ToString))

            'Fin
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw e
        End Try

        'Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete runs only on full success.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Gestion des évènements"

#End Region

End Class
