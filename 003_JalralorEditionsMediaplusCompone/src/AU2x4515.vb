' Grades a PowerPoint exercise on the animations of slide 1, working through six phases that the
' base manager overrides. PreInit checks the application and the dialog state, empties the
' template folder and captures user parameters into pioUserParameters. Init and InitComplete copy
' the exercise file into the working folder, open it and tag the shapes of slide 1, then save.
' PreTest confirms that this same file is active, still tagged and has 7 slides. Test then fills
' the Result, and TestComplete restores the captured parameters and closes files. The phases must
' run in this order, because later phases read the parameters saved by PreInit and the file opened
' by Init.
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core

''' <summary>
''' Each overridden phase runs its own steps first and returns the base implementation's ReadyState
''' only when none of its own checks stopped it early.
''' </summary>
Friend Class AU2x4515
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Private member"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to the save and final tasks in Init
    ''' and to both restore calls in TestComplete. It stays Nothing if PreInit fails or returns
    ''' before its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Public Property"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides any base member named Paths, so a caller holding a base-typed reference does
    ''' not reach this property. Both accessors read and write pioPaths directly. Paths(Resources)
    ''' below uses the default indexed member of Component.Paths, while Paths.SourceFilePath uses a
    ''' plain member.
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

#Region "Public function PreInit(), Init(), InitComplete(), PreTest(), Test(), TestComplete()"

    ''' <summary>
    ''' Pre-Initialisation 
    ''' </summary>
    ''' <returns>An ReadyState object</returns>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Installation is checked before the template folder is emptied, and the dialog-box check
        ' comes before CommonTasks. An early return therefore leaves later steps undone, and
        ' pioUserParameters is not captured.
        Try
            'Check si Powerpoint est installé
            Dim pReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each check stops the phase at the first non-Ok state and hands that state back
            ' unchanged.
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pReadyState
            End If

            'Vider le dossier de template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Check si la boite de dialogue est fermee
            pReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pReadyState
            End If

            'Common tasks 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarder les paramètres utilisateur 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, so it keeps its own
            ' ErrorNumber. Any other exception is wrapped below with this phase's number from
            ' enuExceptionNumber, traced as an error, and thrown again. Every phase and helper in
            ' the class follows this same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NiveauEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This line is reached only when every check above returned Ok and no exception occurred.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    '''  Initialisation  
    ''' </summary>
    ''' <returns>An ReadyState object</returns>
    Public Overrides Function Init() As ReadyState
        Dim FolderInfo As FolderInfos
        Dim FileInfo As FileInfos
        Dim DestinationFolderInfo As FolderInfos
        Dim objPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copier les fichiers de la source vers la destination
            FolderInfo = New FolderInfos
            ' Exactly one file is listed for the copy, from SourceFilePath into Paths(Resources)
            ' under the resource name File_DestinationName_1. PreTest rebuilds the same full path
            ' later to find this file again.
            FolderInfo.SourceFolder = Paths.SourceFilePath
            FolderInfo.DestinationFolder = Paths(Resources)

            FileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfo.FileInfosList.Add(FileInfo)
            FileSystem.FileCopy(FolderInfo)

            'Ouvrir la présentation en mode édition et formation
            My.Component.ApplicationManager.Application.Activate()
            ' In the PowerPoint Open signature the three tri-states are ReadOnly, Untitled and
            ' WithWindow. The file therefore opens editable, under its real name and in a visible
            ' window. GetFullPath normalises the combined path before it is passed to PowerPoint.
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Placement de la fenêtre de l'application au premier plan
            If Not objPresentation Is Nothing Then
                ' The window is maximised only when Open returned a presentation. ActiveWindow is
                ' taken to be the window of the file that just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Sauvegarder les parametres de la présentation  
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Common tasks
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NiveauEx
        Finally
            FolderInfo = Nothing
            FileInfo = Nothing
            DestinationFolderInfo = Nothing
            objPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Initialisation fin
    ''' </summary>
    ''' <returns>An ReadyState objec</returns>
    Public Overrides Function InitComplete() As ReadyState
        Dim objPresentation As Presentation

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' When no presentation is open, tagging and saving are skipped entirely, and the phase
            ' still returns the base InitComplete result.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' This assumes the active presentation is the one Init opened. Every step below
                ' works on that presentation through ActivePresentation.
                objPresentation = My.Component.ApplicationManager.Application.ActivePresentation
                ' Common tasks 
                My.Component.InitComplete.CommonTasks(objPresentation)

                'Sélectionner le premier slide en mode normal + Fermeture du panneau de plan
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

                'Ajout du tag de travail aux formes du slide 1
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                'Enregistrer de la presentation
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NiveauEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pre-Test
    ''' </summary>
    ''' <returns>An ReadyState object</returns> 
    Public Overrides Function PreTest() As ReadyState
        Dim objPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Common tasks 
            Dim pReadyState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pReadyState
            End If
            'Activer l'application
            My.Component.ApplicationManager.Activate()

            'Check si la presentation active correspond à la presentation du point
            ' et la récupérer dans la variable objPresentation
            pReadyState = My.Component.PreTest.GetPresentation(Resources, objPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pReadyState
            End If

            'Check    : Die Quelldatei muss aktiv sein.
            pReadyState = My.Component.PreTest.IsPresentationActive(Resources, objPresentation)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pReadyState
            End If

            'Check si les formes ont bien le tag Identite de travail
            pReadyState = My.Component.PreTest.TagOk(Resources, objPresentation)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pReadyState
            End If

            ' Test  : Die Datei muss 7 Diapositive beinhalten. 
            pReadyState = My.Component.PreTest.SlidesOk(Resources, objPresentation, 7)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NiveauEx
        Finally
            objPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test 
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>An ReadyState object</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim objPresentation As Presentation = Nothing
        ' objTag is reused for all three shape lookups. objShapeState always holds the most recent
        ' lookup, so each check reads the state of the lookup just before it.
        Dim objTag As New Tag
        Dim objShapeState As New Tag.ShapeState

        Dim nTitleNumber As Integer = 0
        Dim nSubtitleNumber As Integer = 0

        Dim nbButtonAnimation As Integer = 0
        Dim nbleftAnimation As Integer = 0

        Dim bClicTitle As Boolean = True
        Dim bClicSubtitle As Boolean = True
        Dim bclicbutton As Boolean = True

        Dim bDelayTitle As Boolean = False
        Dim bDelaySubtitle As Boolean = False
        Dim bDelayButton As Boolean = False

        '------------------------------------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced on every call. Each wrong answer sets Score to 0 with one message and
        ' still returns Ok, since a wrong answer is a graded outcome, not an error. The first
        ' failing check picks the message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This line is read before the Try, so an exception thrown here reaches the caller without
        ' being wrapped under AU2x4515_Test_Error.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Test pas d'animation au clic
            If objPresentation.SlideShowSettings.ShowWithAnimation = MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_K")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_K")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ----------------------------------------------   ---------------------------------------------------------

            'Check de la présence du titre
            objShapeState = objTag.CheckPresentationShape(objPresentation, 1, Resources.GetStringValue("Var_TagTitle"), False)
            If objShapeState.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            nTitleNumber = objShapeState.ShapeIndex

            'Check de la présence de subtitle
            objShapeState = objTag.CheckPresentationShape(objPresentation, 1, Resources.GetStringValue("Var_TagSubtitle"), False)
            If objShapeState.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            nSubtitleNumber = objShapeState.ShapeIndex

            'Check presence du bouton actionnel 
            objShapeState = objTag.CheckPresentationShape(objPresentation, 1, Resources.GetStringValue("Var_TagActionButton"), True)
            If objShapeState.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Check niveau des objet
            If objShapeState.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check si aniamtions sont creees
            If objPresentation.Slides(1).TimeLine.MainSequence.Count <> 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test si le titre et le sous-titre contiennent du texte
            If objPresentation.Slides(1).Shapes(nTitleNumber).TextFrame.TextRange.Text = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If objPresentation.Slides(1).Shapes(nSubtitleNumber).TextFrame.TextRange.Text = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verifier l'enchainement des animations
            If CheckAnimObject(objPresentation, nTitleNumber, nSubtitleNumber, nbleftAnimation, nbButtonAnimation) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification du starting des animations 
            Call RecupTimeAnimObject(objPresentation, bClicTitle, bClicSubtitle, bclicbutton, bDelayTitle, bDelaySubtitle, bDelayButton)

            ' Test de la mise en place du clic de souris pour les animations
            If bClicTitle = False Or bClicSubtitle = False Or bclicbutton = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification du retard sur les objets 
            If bDelayTitle = True Or bDelaySubtitle = True Or bDelayButton = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Position de l'animation d'entrée du sous-titre
            If nbleftAnimation <> 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The effect names are compared after trimming and lowercasing, so case and
            ' surrounding spaces do not matter. Item 1 must be the sound, item 2 the title text,
            ' and items 3 and 4 both the subtitle text. Together with the check above, this fixes
            ' the whole order of the four effects.
            If objPresentation.Slides(1).TimeLine.MainSequence.Item(1).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_FileSound").Trim.ToLower Or _
                 objPresentation.Slides(1).TimeLine.MainSequence.Item(2).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_TitleText").Trim.ToLower Or _
                 objPresentation.Slides(1).TimeLine.MainSequence.Item(3).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_SubtitleText").Trim.ToLower Or _
                 objPresentation.Slides(1).TimeLine.MainSequence.Item(4).DisplayName.Trim.ToLower <> Resources.GetStringValue("Var_SubtitleText").Trim.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Score 100 is reached only when every check above has passed. The first failing check
            ' always wins, so reordering these checks changes which message a student sees.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NiveauEx
        Finally
            objPresentation = Nothing
            objTag = Nothing
            objShapeState = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Test-Complete
    ''' </summary>
    ''' <returns>An ReadyState object</returns> 
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' TestComplete's common tasks run first. Only an Ok result continues into the full
            ' restore-and-close sequence below.
            Dim pReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not pReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None closes the files in the working folders first, and other non-Ok
                ' states return without closing. If that close fails, its state replaces the
                ' original one.
                If pReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer tout les fichiers qui sont dans les dossiers de travail
                    Dim pCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If pCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pReadyState
            End If

            'Restaurer les paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermer la presentation utilisée pour le point
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autres présentations ouvertes non utilisées pour le point
            pReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pReadyState
            End If

            'Restaurer les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermer tout les fichiers qui sont dans les dossiers de travail
            pReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If pReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pReadyState
            End If
            'Va refermer powerpoint s'il a été ouvert en invisible
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NiveauEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Private Function CheckAnimObject(...), RecupTimeAnimObject(...)"
    ''' <summary>
    ''' Returns True only when the title's legacy animation settings match the expected values,
    ''' every subtitle-named effect is either Fly or Wave, and both of those effects plus an
    ''' action-button effect are present. The two ByRef indexes receive 1-based positions in the
    ''' main sequence.
    ''' </summary>
    Private Function CheckAnimObject(ByVal oPresentation As Presentation, ByVal iNumTitle As Integer, ByVal iNumSubtitle As Integer, ByRef iIndexBrusque As Integer, ByRef iIndexWave As Integer) As Boolean
        Dim bAnimBrusque As Boolean = False
        Dim bAnimWave As Boolean = False
        Dim bAnimButton As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckAnimObject")

        Try
            With oPresentation.Slides(1).Shapes(iNumTitle).AnimationSettings
                ' All six settings must match: the box-in entry effect, all text levels animated
                ' together, no reverse order, animation by paragraph, no sound and no after
                ' effect. A single mismatch returns False.
                If .EntryEffect <> PpEntryEffect.ppEffectBoxIn Or _
                    .TextLevelEffect <> PpTextLevelEffect.ppAnimateByAllLevels Or _
                    .AnimateTextInReverse <> MsoTriState.msoFalse Or _
                    .TextUnitEffect <> PpTextUnitEffect.ppAnimateByParagraph Or _
                    .SoundEffect.Type <> PpSoundEffectType.ppSoundNone Or _
                    .AfterEffect <> PpAfterEffect.ppAfterEffectNothing Then

                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                    Return False

                End If
            End With

            'Recuperer index des animations
            For index As Integer = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count
                'Contrôle que le bouton d'action est présent
                If oPresentation.Slides(1).TimeLine.MainSequence(index).Shape.Tags("Identite") = Resources.GetStringValue("Var_TagActionButton") Then
                    bAnimButton = True
                End If
                ' Effects are matched to the subtitle by their display name, not by tag. If two
                ' effects share a type, the later index overwrites the earlier one.
                If oPresentation.Slides(1).TimeLine.MainSequence(index).DisplayName.ToLower.Trim = Resources.GetStringValue("Var_SubtitleText").ToLower.Trim Then

                    Select Case oPresentation.Slides(1).TimeLine.MainSequence(index).EffectType
                        Case MsoAnimEffect.msoAnimEffectFly
                            iIndexBrusque = index
                            bAnimBrusque = True
                        Case MsoAnimEffect.msoAnimEffectWave
                            iIndexWave = index
                            bAnimWave = True
                        ' Any other effect type on a subtitle-named effect fails at once, even
                        ' when a Fly and a Wave effect are also present.
                        Case Else
                            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                            Return False
                    End Select
                End If
            Next index

            ' Each of the three effects must be present. For example, a subtitle with a Fly effect
            ' and a second Fly effect leaves bAnimWave False, so the function returns False and
            ' Test reports message B.
            If bAnimBrusque = False Or bAnimWave = False Or bAnimButton = False Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "False")
                Return False
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject", "True")
            Return True

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw
        Catch ex As System.Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckAnimObject du point : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_CheckAnimObject_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckAnimObject")
            Throw NiveauEx
        End Try

    End Function

    ''' <summary>
    ''' Walks the main sequence of slide 1 and clears a click flag when an effect's trigger is
    ''' wrong, or sets a delay flag when the trigger is right but delayed. Effects whose shape has
    ''' none of the three tags, such as the sound, are skipped.
    ''' </summary>
    Private Sub RecupTimeAnimObject(ByVal oPresentation As Presentation, ByRef bClicTitle As Boolean, ByRef bClicSubTitle As Boolean, ByRef bClicButton As Boolean, ByRef bDelayTitle As Boolean, _
                                  ByRef bDelaySubtitle As Boolean, ByRef bDelayButton As Boolean)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "RecupTimeAnimObject")
        Try
            'retour index des animations
            For nNumSh As Integer = 1 To oPresentation.Slides(1).TimeLine.MainSequence.Count
                ' Cases are matched by the shape's Identite tag. Because the subtitle has two
                ' effects, either of them can flip the subtitle flags.
                Select Case oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Shape.Tags("Identite")
                    'Contrôle du déclenchement de l'animation du titre
                    Case Resources.GetStringValue("Var_TagTitle")
                        If oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Timing.TriggerType <> MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                            bClicTitle = False
                        ElseIf oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Timing.TriggerDelayTime > 0 Then
                            bDelayTitle = True
                        End If
                    Case Resources.GetStringValue("Var_TagSubtitle")
                        If oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Timing.TriggerType <> MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                            bClicSubTitle = False
                        ElseIf oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Timing.TriggerDelayTime > 0 Then
                            bDelaySubtitle = True
                        End If
                    Case Resources.GetStringValue("Var_TagActionButton")
                        ' Unlike the title and subtitle, the button's effect must start after the
                        ' previous effect. A click trigger on the button therefore clears
                        ' bClicButton.
                        If oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Timing.TriggerType <> MsoAnimTriggerType.msoAnimTriggerAfterPrevious Then
                            bClicButton = False
                        ElseIf oPresentation.Slides(1).TimeLine.MainSequence(nNumSh).Timing.TriggerDelayTime > 0 Then
                            bDelayButton = True
                        End If
                End Select
            Next nNumSh
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject", "OK")

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw
        Catch ex As System.Exception
            Dim NiveauEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupTimeAnimObject du point : " & Me.GetType.ToString, ex)
            NiveauEx.ErrorNumber = enuExceptionNumber.AU2x4515_RecupTimeAnimObject_Error
            System.Diagnostics.Trace.TraceError("Error : " & NiveauEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "RecupTimeAnimObject")
            Throw NiveauEx
        End Try

    End Sub
#End Region

#Region "Enum"
    ''' <summary>
    ''' There is one number per phase and helper, with consecutive values. A number is set as
    ''' ErrorNumber only on exceptions that this class wraps, never on a WindowsApplicationException
    ''' that is rethrown unchanged.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4515_PreInit_Error = 2031943
        AU2x4515_Init_Error = 2031944
        AU2x4515_InitComplete_Error = 2031945
        AU2x4515_PreTest_Error = 2031946
        AU2x4515_Test_Error = 2031947
        AU2x4515_TestComplete_Error = 2031948
        AU2x4515_CheckAnimObject_Error = 2031949
        AU2x4515_RecupTimeAnimObject_Error = 2031950
    End Enum
#End Region
End Class
