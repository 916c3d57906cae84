Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Drives one exercise through PreInit, Init, InitComplete, PreTest, Test and TestComplete.
''' Each phase returns the first non-Ok ready state it meets, and the settings saved in PreInit
''' and Init are restored in TestComplete.
''' </summary>
Class AU2x4109
    Inherits V1.AssignedUnit.Manager

#Region "Declaration des enumerations"

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with one of these numbers, so a logged
    ''' ErrorNumber identifies which method of this unit failed. The values are consecutive, one
    ''' per method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4109_PreInit_Error = 2031385
        AU2x4109_Init_Error = 2031386
        AU2x4109_InitComplete_Error = 2031387
        AU2x4109_PreTest_Error = 2031388
        AU2x4109_Test_Error = 2031389
        AU2x4109_TestComplete_Error = 2031390
        AU2x4109_CountPar_Error = 2031391
    End Enum

#End Region

#Region "Declaration des variables"

    'Declaration de la zone de variables locale

    Private pioUserParameters As Tools.UserParameters

    Private iStartTag As Integer

#End Region

#Region "GUID"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            '**************************************************************************
            'Description      :  Retourne le GUID spécifique de l'AU
            'Arguments        :
            'SousFonctions    :
            'Date de creation : 18/07/07
            'Date de revision :  /  /
            'Version          : 1.0
            'Remarque         :
            '***************************************************************************

        End Get
    End Property

#End Region

#Region "Propriétés protégées"

    ''' <summary>
    ''' Shadows hides the base member of the same name, and reads and writes go straight to
    ''' pioPaths. Paths(Resources) elsewhere applies the default member of the returned
    ''' Component.Paths.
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

#Region "ReadyState PreInit() As ReadyState"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        '**********************************************************************
        'Description      : Renvoie le statut de préparation du test, de la version
        '                   requise de l'application, de la version actuellement
        '                   installée, de l'état de la boite de dialogue lancée 
        '                   par le PlugIn.
        'Arguments        : 
        'SousFonctions    : 
        'Date de creation : 18/07/07
        'Date de revision : /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        Dim objReadyState As AssignedUnit.ReadyState

        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' The first catch rethrows a WindowsApplicationException unchanged so its number
        ' survives. Any other exception is wrapped with this phase's number and kept as the
        ' inner exception. The same pattern repeats in every phase.
        Try

            'Vérification de l'installation de la version
            'de powerpoint requise
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' An early return here leaves the template folder untouched and pioUserParameters
            ' unset, since both steps come later.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

            'Vidage du dossier Browse
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérification de l'état de la boite de dialogue
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' Checked after the template folder has been emptied, so a not-Ok state here still
            ' leaves it empty.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

            'Effectue un minimum de taches pour 
            'l'ensemble des AU
            'Vérification des process PowerPoint ouverts
            'Arret es process PowerPoint trouvés
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde de certains parametres de powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch objException As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            'Renvoie d'une exception
            Throw
        Catch objException As Exception
            'Encapsulation dans une exception windows application
            Dim objException_WindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), objException)
            'Affectation du numéro d'erreur
            objException_WindowsApplication.ErrorNumber = enuExceptionNumber.AU2x4109_PreInit_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & objException_WindowsApplication.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            'Renvoi d'une exception windows application
            Throw objException_WindowsApplication
        End Try

        'Trace de la sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' PreInit is the only place in this class that assigns pioUserParameters. Init and
        ' TestComplete read it later, so PreInit must get this far before those phases run.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "ReadyState Init() As ReadyState"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        '**********************************************************************
        'Description      : Ouvre les fichiers sources ainsi que le fichier destination.
        '                   Desactive les animations de la présentation
        'Arguments        : 
        'SousFonctions    : 
        'Date de creation : 18/07/07
        'Date de revision : /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        'Déclaration des variables locales.
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oTempFoldersInfos As FolderInfos
        Dim oPrsActive As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Files are copied and opened before SaveParamPresentation and FinalTasks run, so both
        ' run with the copy already open.
        Try

            '*****************************************************************
            '**** Copie de la présentation de réference dans Browse/
            '*****************************************************************

            oFolderInfos = New FolderInfos()

            'Chemin des dossier source et destination
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' This is the same folder that PreTest and TestComplete pass on as
            ' Paths(Resources), so the working copy is where they look for it.
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The source file is copied under File_DestinationName_1, and that copy is what
            ' gets opened, so the learner works in the destination folder.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'lancement de la fonction de copy.
            FileSystem.FileCopy(oFolderInfos)

            'Activation de l'application PowerPoint.
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture de la présentation
            oPrsActive = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Presentations.Open was called with ReadOnly and Untitled false and WithWindow
            ' true, so the copy opens editable under its own name in a visible window.
            ' Maximizing happens only when Open returned a presentation.
            If Not oPrsActive Is Nothing Then
                'Maximisation de la fenêtre de la présentation.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'enregistre certains parametres de powerpoint dans une 
            'structure de donnée.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'désactivation des animations.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch objException As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            'Renvoie d'une exception
            Throw
        Catch objException As Exception
            'Encapsulation dans une exception windows application
            Dim objException_WindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), objException)
            'Affectation du numéro d'erreur
            objException_WindowsApplication.ErrorNumber = enuExceptionNumber.AU2x4109_Init_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & objException_WindowsApplication.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            'Renvoi d'une exception windows application
            Throw objException_WindowsApplication
        Finally
            'Libération des variables objets
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oTempFoldersInfos = Nothing
            oPrsActive = Nothing

        End Try

        'Trace de la sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "ReadyState InitComplete() As ReadyState"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        '**********************************************************************
        'Description      : On désactive les animations des slides 3. Si 
        '                   présence d'autres diapositives, elles sont supprimées
        '                   et on se retrouve avec une partie test vierge
        'Arguments        : 
        'SousFonctions    : 
        'Date de creation : 18/07/07
        'Date de revision : /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            ' With no presentation open, the preparation is skipped entirely and the phase
            ' still returns the base result without raising an error.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim oPresentationActive As Presentation
                oPresentationActive = My.Component.ApplicationManager.Application.ActivePresentation
                'Lancement de la déduction des animations.
                My.Component.InitComplete.CommonTasks(oPresentationActive)
                'Tag les diapos d'index 3. Sauvegarde le nombre de diapos.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)
                'Supprime toutes les diapositives ne ppossédant pas
                'de TAG
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

                ' FileSave through ExecuteMso saves the prepared deck once tagging and the
                ' ActiveSlide call are done, so the saved copy reflects both.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch exceptionWindowsApplication As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            'Renvoie d'une exception
            Throw
        Catch exception As Exception
            'Encapsulation dans une exception windows application
            Dim exceptionWindowsApplicationLocal As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exception)
            'Affectation du numéro d'erreur
            exceptionWindowsApplicationLocal.ErrorNumber = enuExceptionNumber.AU2x4109_InitComplete_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & exceptionWindowsApplicationLocal.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            'Renvoi d'une exception windows application
            Throw exceptionWindowsApplicationLocal

        End Try

        'Trace de la sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "ReadyState PreTest() As ReadyState"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        '**********************************************************************
        'Description      : Renvoie le statut des taches de pré-test.
        '                   L'unité remonte également le statut de détection du 
        '                   fichier destination si son chemin d'accès a été 
        '                   modifié (AppFile) avant le lancement du test.
        '                   Le focus est attribué à la présentation
        '                   destination
        'Arguments        : 
        'SousFonctions    : 
        'Date de creation : 18/07/07
        'Date de revision : /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        Dim oPresentationActive As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objReadyState As AssignedUnit.ReadyState

        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Checks run in order and the first non-Ok state is returned at once. MyBase.PreTest
        ' runs only when all of them pass.
        Try

            'Vérifications de base pour l'ensemble des AU
            objReadyState = My.Component.PreTest.CommonTasks(Resources)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            'Focus sur l'application.
            'Début des opérations propres à l'AU
            My.Component.ApplicationManager.Activate()

            ' This path is rebuilt the same way Init opened the copy, from Paths(Resources)
            ' and File_DestinationName_1. Both must change together, or GetPresentation looks
            ' for another file.
            objReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentationActive, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérification que la présentation destination 
            'est active
            objReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentationActive)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            'Vérifie que la diapositive contient les TAGs.
            objReadyState = My.Component.PreTest.TagOk(Resources, oPresentationActive)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            'Verifie que l'utilisateur ne détruit pas les diapositives.
            objReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentationActive, 3)
            ' The 3 passed here is the same slide index tagged in InitComplete and read
            ' throughout Test, so all three must change together.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

        Catch objException As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            'Renvoie d'une exception
            Throw
        Catch objException As Exception
            'Encapsulation dans une exception windows application
            Dim objException_WindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), objException)
            'Affectation du numéro d'erreur
            objException_WindowsApplication.ErrorNumber = enuExceptionNumber.AU2x4109_PreTest_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & objException_WindowsApplication.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            'Renvoi d'une exception windows application
            Throw objException_WindowsApplication

        Finally
            oPresentationActive = Nothing
        End Try

        'Trace de la sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "ReadyState Test() As ReadyState"

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        '**********************************************************************
        'Description      : Renvoie le résultat du test
        'Arguments        : 
        'SousFonctions    : 
        'Date de creation : 18/07/07
        'Date de revision : /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        Dim iIndexShape As Integer = 0
        Dim iCountPar As Integer = 0

        Dim objShapeState_JALRALOR1 As Tag.ShapeState
        Dim objShapeState_JALRALOR2 As Tag.ShapeState
        Dim oTag As Tag
        Dim oPresentationActive As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
        Dim sContenu As String = ""

        oTag = New Tag
        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is replaced with a new object before any check, so every return path below
        ' fills a fresh Score and Message. The score is 0 on the first failed rule and 100
        ' only when all rules pass.
        result = New AssignedUnit.Result

        oPresentationActive = My.Component.ApplicationManager.Application.ActivePresentation

        ' Rules run in a fixed order and stop at the first failure, each returning an Ok ready
        ' state. The verdict travels only in result.Score and result.Message. Reordering
        ' changes which message a learner sees, and several Substring checks depend on earlier
        ' checks having excluded empty or one-character text.
        Try

            'Controle la disposition de la diapo 3.
            If oPresentationActive.Slides(3).Layout <> PpSlideLayout.ppLayoutObject Then

                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' Layout is the first gate, so a wrong layout is reported before any tagged
                ' shape is looked up. Slides(3) throws when the deck has fewer than three
                ' slides, and that surfaces as Test_Error rather than a score.
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Controle le nombre de shape et renvoit les index des shape si elles existent.
            objShapeState_JALRALOR1 = oTag.CheckPresentationShape(oPresentationActive, 3, "JALRALOR1", False)
            ' Both tags are looked up on slide 3 before either is tested. ShapeIndex is used
            ' only after neither reports LessShape. JALRALOR1 is checked as the single-line
            ' heading, JALRALOR2 as the two-paragraph text.
            objShapeState_JALRALOR2 = oTag.CheckPresentationShape(oPresentationActive, 3, "JALRALOR2", False)

            If objShapeState_JALRALOR1.LessShape Or objShapeState_JALRALOR2.LessShape Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Controle si presence de texte avant et après.
            iIndexShape = objShapeState_JALRALOR1.ShapeIndex
            ' The heading is located through the index returned for JALRALOR1. Its full text,
            ' including any returns and breaks, is kept in sContenu for the checks below.
            sContenu = oPresentationActive.Slides(3).Shapes(iIndexShape).TextFrame.TextRange.Text

            'Présence d'aucun caractère dans le TextFrame
            If sContenu = "" Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' This empty check must stay ahead of the Substring calls below, because
                ' Substring(0, 1) on an empty string throws.
                result.Message = Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If sContenu.Substring(0, 1) = " " Or sContenu.Substring(0, 1) = vbTab Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only with at least one character, so Len(sContenu) - 1 is a valid index.
            ' A one-character heading that is a space or tab has already failed at the leading
            ' check.
            If sContenu.Substring(Len(sContenu) - 1, 1) = " " Or sContenu.Substring(Len(sContenu) - 1, 1) = vbTab Then

                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Controle la présence de caractère à l'intérieur du TextFrame - Agregation
            'de lignes - CR - SautDeLigne
            If oPresentationActive.Slides(3).Shapes(iIndexShape).TextFrame.TextRange.Lines(-1, -1).Count > 1 _
            Or sContenu.Substring(Len(sContenu) - 1, 1) = vbVerticalTab Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' A heading that spans more than one line fails here, whether by wrapping, a
                ' return or a manual break. So does one that ends with vbVerticalTab, the
                ' character a manual line break inserts. Lines(-1, -1) takes every line of the
                ' range.
                result.Message = Resources.GetStringValue("Html_Response_K")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_K")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Pointeur sur la deuxième shape
            iIndexShape = objShapeState_JALRALOR2.ShapeIndex

            'Affecte à oTextFrame, le conteneur de texte de la SHAPE correspondante
            oTextFrame = oPresentationActive.Slides(3).Shapes(iIndexShape).TextFrame

            'Verifie qu'un texte  à été saisie
            If oTextFrame.HasText = MsoTriState.msoFalse Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' HasText is tested before CountPar, which reads the last paragraph's text and
                ' so needs the frame to contain some.
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Verifier du nombre de paragraphes
            iCountPar = CountPar(oTextFrame)

            If iCountPar <> 2 Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' Any "#1" in the D message is replaced by the counted number, so a frame
                ' counted at 3 shows "3" in its place.
                result.Message = Resources.GetStringValue("Html_Response_D").Replace("#1", iCountPar.ToString())

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' A first paragraph made only of its return is rejected here, before the space and
            ' tab checks. Their Len - 2 offset needs at least two characters and would throw
            ' on a one-character paragraph.
            If oTextFrame.TextRange.Paragraphs(1).Text = vbCr Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_L")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_L")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Location de paragraphe 2 vide
            If oTextFrame.TextRange.Paragraphs(2).Text = "" Then

                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' Paragraph 2 must be tested for emptiness before the Substring(0, 1) calls
                ' below, which throw on an empty string. A count of two can come from a single
                ' paragraph ending in a return, since CountPar adds one for that case.
                result.Message = Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Controle si espace au début ou à la fin de paragraphe
            If oTextFrame.TextRange.Paragraphs(1).Text.Substring(0, 1) = " " _
            Or oTextFrame.TextRange.Paragraphs(1).Text.Substring(Len(oTextFrame.TextRange.Paragraphs(1).Text) - 2, 1) = " " _
            Or oTextFrame.TextRange.Paragraphs(2).Text.Substring(0, 1) = " " _
            Or oTextFrame.TextRange.Paragraphs(2).Text.Substring(Len(oTextFrame.TextRange.Paragraphs(2).Text) - 1, 1) = " " Then

                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' Paragraph 1 still ends with its own paragraph return, so Len - 2 reaches its
                ' last visible character. Paragraph 2 is read at Len - 1, because a trailing
                ' return there would have pushed CountPar above two. With "Title" plus vbCr (6
                ' characters), index 4 holds "e". With "Sub" (3 characters), index 2 holds
                ' "b". These offsets rely on the vbCr and empty checks above having already
                ' rejected shorter paragraphs.
                result.Message = Resources.GetStringValue("Html_Response_M")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_M")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Controle si tabul au debut ou à la fin du paragraphe
            If oTextFrame.TextRange.Paragraphs(1).Text.Substring(0, 1) = vbTab _
            Or oTextFrame.TextRange.Paragraphs(1).Text.Substring(Len(oTextFrame.TextRange.Paragraphs(1).Text) - 2, 1) = vbTab _
            Or oTextFrame.TextRange.Paragraphs(2).Text.Substring(0, 1) = vbTab _
            Or oTextFrame.TextRange.Paragraphs(2).Text.Substring(Len(oTextFrame.TextRange.Paragraphs(2).Text) - 1, 1) = vbTab Then

                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' Same offsets as the space check above: Len - 2 for paragraph 1, ahead of its
                ' return, and Len - 1 for paragraph 2.
                result.Message = Resources.GetStringValue("Html_Response_N")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_N")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Verif des niveaux de paragraphes
            If oTextFrame.TextRange.Paragraphs(1).IndentLevel <> 1 Then

                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                ' IndentLevel counts from 1 for the top level, so the first paragraph must sit
                ' at the top level and the second one level below it. Levels are compared only
                ' after content and spacing have passed.
                result.Message = Resources.GetStringValue("Html_Response_I")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_I")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            If oTextFrame.TextRange.Paragraphs(2).IndentLevel <> 2 Then
                'Mise à jour des informations dans le rapport XML
                'Mise à jour des informations dans le rapport XML
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_J")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_J")
                'Retour
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Mise à jour des informations dans le rapport XML
            'Mise à jour des informations dans le rapport XML
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            'Renvoie d'une exception
            Throw

        Catch objException As Exception
            'Encapsulation dans une exception windows application
            Dim objException_WindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), objException)
            'Affectation du numéro d'erreur
            objException_WindowsApplication.ErrorNumber = enuExceptionNumber.AU2x4109_Test_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & objException_WindowsApplication.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            'Renvoi d'une exception windows application
            Throw objException_WindowsApplication
        Finally
            oPresentationActive = Nothing
            oTextFrame = Nothing
            oTag = Nothing
        End Try

        'Trace de la sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Unlike the other phases, Test returns its own Ok state instead of the base class
        ' result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "ReadyState TestComplete() As ReadyState"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        '**********************************************************************
        'Description      : Renvoie le statut des taches effectuées en post-test
        'Arguments        : 
        'SousFonctions    : 
        'Date de creation : 18/07/07
        'Date de revision : /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        Dim objReadyState As AssignedUnit.ReadyState

        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        ' Presentation settings are restored while the working file is still open, and
        ' application settings only after other files close. A failure in CloseOtherFiles
        ' returns before RestoreParamApplication runs.
        Try
            'Vérifications de base pour l'ensemble des AU
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state closes every file in the working and template folders before
                ' returning, and other non-Ok states return as they are. If that close itself
                ' fails, its state replaces the None.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If objReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace de la sortie de la fonction
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return objReadyStateClose
                    End If
                End If

                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

            'Debut des taches propres à cette unité
            'Restauration de parmètres enregistrés dans InitComplete pour 
            'chaque fichier ayant les paramètres "apparition automatique 
            'des barres d'outils" et "affichage des enête de lignes et 
            'de colonnes" activés ou désactivés par défaut
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du fichier temporaire créé dans le dossier Browse
            'si il existe déjà (avec le même nom ou avec un nuémro 2)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des fichiers qui n'auraient pas été fermés
            'pendant le test de l'exercice quant ce dernier n'était 
            'pas finalisé
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

            'Restauration de paramètres de l'aplication 
            'Powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'controle la fermeture de présentations d'un canevas
            's'il reste de présentations c'est que l'utilisateur
            'a oublié de fermer une présentation avec l'AU
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Reached after the application settings are restored, so a leftover presentation
            ' reported here does not prevent that restore.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace de la sortie de la fonction
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

            'Supprime l'application PowerPoint du gestionnaire des
            'taches si il existe seulement la présenation active
            'cachée.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch objException As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            'Renvoie d'une exception
            Throw
        Catch objException As Exception
            'Encapsulation dans une exception windows application
            Dim objException_WindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), objException)
            'Affectation du numéro d'erreur
            objException_WindowsApplication.ErrorNumber = enuExceptionNumber.AU2x4109_TestComplete_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & objException_WindowsApplication.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            'Renvoi d'une exception windows application
            Throw objException_WindowsApplication

        End Try

        'Trace de la sortie de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Fonctions Privées"

    ''' <summary>
    ''' Called only after HasText has confirmed that the frame holds text. Any failure other
    ''' than a WindowsApplicationException leaves as CountPar_Error, which Test's first catch
    ''' then rethrows unchanged.
    ''' </summary>
    Private Function CountPar(ByVal oTextframe As Microsoft.Office.Interop.PowerPoint.TextFrame) As Integer

        '**********************************************************************
        'Description      : Renvoie le nombre de paragraphes de la zone de texte.
        'Arguments        : oTextframe <-- zone de texte.
        'SousFonctions    : 
        'Date de creation : 29/03/07
        'Date de revision :  /  /
        'Version          : 1.0
        'Remarque         :
        '***********************************************************************

        Dim iCountPar As Integer

        'Trace de l'entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CountPar")

        Try

            ' Paragraphs(-1) spans every paragraph of the frame. The last one's text is then
            ' checked for a trailing vbCr, which adds one to the count. Example: a count of 2
            ' whose second paragraph reads "Sub" plus vbCr returns 3, and Test reports that 3
            ' through Html_Response_D.
            iCountPar = oTextframe.TextRange.Paragraphs(-1).Count

            'Si le dernier paragraphe se termine par un retour
            'chariot, une ligne vide le suit
            If oTextframe.TextRange.Paragraphs(iCountPar).Text.Substring(Len(oTextframe.TextRange.Paragraphs(iCountPar).Text) - 1, 1) = vbCr Then

                'Ajoute 1 au nombre de paragraphes
                iCountPar += 1

            End If

            'Trace de sortie
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountPar", "iCountPar" & iCountPar)

            Return iCountPar

        Catch objException As WindowsApplicationException
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountPar")
            'Renvoie d'une exception
            Throw
        Catch objException As Exception
            'Encapsulation dans une exception windows application
            Dim objException_WindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountPar du point : " & Me.GetType.ToString(), objException)
            'Affectation du numéro d'erreur
            objException_WindowsApplication.ErrorNumber = enuExceptionNumber.AU2x4109_CountPar_Error
            'Trace de l'erreur avant de quitter la fonction
            Trace.TraceError("Error : " & objException_WindowsApplication.ToString())
            'Trace de la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountPar")
            'Renvoi d'une exception windows application
            Throw objException_WindowsApplication
        End Try

    End Function

#End Region

End Class
