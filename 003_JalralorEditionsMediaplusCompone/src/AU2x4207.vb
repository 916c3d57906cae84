' Grades a PowerPoint paragraph-spacing exercise through six phase overrides. PreInit checks the
' environment and saves application settings, Init copies and opens the working presentation,
' InitComplete tags the slide master and slide 3 and saves, PreTest validates the reopened file,
' Test scores the learner's edits, and TestComplete restores settings and closes files. Two fields
' carry state between phases: the saved user parameters (filled in PreInit, read in Init and
' TestComplete) and the tagged shape count (set in InitComplete, read during Test). The phases
' must therefore run in that order on one instance. Each phase rethrows
' WindowsApplicationException unchanged and wraps other exceptions with its own error number.
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Each override returns the base implementation's ReadyState only after its own checks pass. On
''' the first failed check it returns that check's non-Ok ReadyState instead.
''' </summary>
Friend Class AU2x4207
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it back to the restore calls. It stays Nothing when
    ''' PreInit returns early before the assignment.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#Region "Declaration Variable Membre"
    ' Variables globales de forme 
    Private iShapeCount As Integer

#End Region

    ' exceptions levees par les composants
#Region "ExceptionNumber"
    ''' <summary>
    ''' These values go into ErrorNumber on the WindowsApplicationException built when a method
    ''' wraps a non-application exception. They run consecutively from 2031605 for PreInit to
    ''' 2031611 for CheckLayout, one per method.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4207_PreInit_Error = 2031605
        AU2x4207_Init_Error = 2031606
        AU2x4207_InitComplete_Error = 2031607
        AU2x4207_PreTest_Error = 2031608
        AU2x4207_Test_Error = 2031609
        AU2x4207_TestComplete_Error = 2031610
        AU2x4207_CheckLayout_Error = 2031611
    End Enum
#End Region

#Region "Member"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base class's pioPaths field. The getter uses CType, so it throws
    ''' InvalidCastException when the field holds another type and returns Nothing when the field is
    ''' Nothing.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "PreInit - Init - InitComplete - PreTest - Test - TestComplete"

    '----------------------------------------------------------------------------------------------------------------
    ' Procedure a implementer
    ' Conditions a verifier :
    '----------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Tracer le debut de la procedure
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The checks run in a fixed order and stop at the first non-Ok state, which is returned as
        ' it is after the trace is closed. The installation check comes first, so the template
        ' folder is only emptied when the application is present. The open-dialog check and the
        ' common file tasks follow.
        Try
            ' Verifier si l'application est installee
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return (ReadyState)
            End If
            ' Vider le dossier template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Verifier si il n'y a pas de boite de dialogue ouverte
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return (ReadyState)
            End If

            ' Taches communes : Verifier l'etat et restorer des fichiers office(fermer et/ou sauvegarder) ouverts
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' This is reached only when both checks above returned Ok and CommonTasks did not
            ' throw, so the later phases depend on PreInit having completed.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ExcepApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A plain Throw keeps the original stack trace, so application exceptions raised by
            ' the helpers reach the caller with their own error number rather than the PreInit
            ' one.
            Throw

        Catch e As System.Exception
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_PreInit_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit supplies the result only once every check above has passed.
        Return (MyBase.PreInit())

    End Function

    '----------------------------------------------------------------------------------------------------------------
    ' Procedure a implementer
    ' Taches a réaliser :
    '----------------------------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim FileInfos As FileInfos
        Dim FolderInfos As FolderInfos
        Dim oFolderInfos As FolderInfos = Nothing
        Dim oPresentation As Presentation = Nothing

        ' Tracer le debut de la procedure
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Builds a one-file copy request: the resource File_SourceName_1 in the source folder is
        ' copied to the working folder as File_DestinationName_1. Open below and PreTest locate
        ' the file by that same destination name.
        Try
            ' Copier le fichier dans le dossier de travail
            FolderInfos = New FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            FileSystem.FileCopy(FolderInfos)

            ' Ouverture de la presentation de travail
            My.Component.ApplicationManager.Application.Activate()
            ' Presentations.Open is called with ReadOnly false, Untitled false and WithWindow
            ' true. The copy therefore opens editable, under its own name, in a visible window,
            ' which the next step needs because it maximizes ActiveWindow.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' When Open returns Nothing the maximize step is skipped, but the parameter saving and
            ' final tasks still run.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Rangement de l'environnement
            ' - Application
            '---------------
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' taches communes pour finir de rendre l'environnement pret
            ' supprimer les fichiers excel et PPT des dossiers jalralor
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ExcepApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch e As System.Exception
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_Init_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppException

        Finally
            ' The Finally block runs on success and on both catch paths. Clearing these locals
            ' does not close the opened presentation, which stays open for InitComplete.
            FolderInfos = Nothing
            FileInfos = Nothing
            oFolderInfos = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init())

    End Function

    '----------------------------------------------------------------------------------------------------------------
    ' Procedure a implementer
    '----------------------------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing
        ' Tag and Common are helper objects created for each call. Test creates the same kinds
        ' again and hands them to CheckLayout.
        Dim Tag As New Tools.Tag
        Dim Common As New Tools.Common

        ' Tracer le debut de la procedure
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' When no presentation is open, the whole tagging block is skipped and the base result is
        ' returned. Nothing is then tagged and iShapeCount keeps its previous value.
        Try
            ' Si une présentation est ouverte
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' Supprimer les balises jalralor 
                Dim oPresentation1 As Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                ' The 3 passed to ActiveSlide and TagShapes is the same slide index that Test and
                ' CheckLayout read, so tagging and grading target one slide.
                My.Component.InitComplete.CommonTasks(oPresentation1)
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)
                My.Component.InitComplete.TagShapes(oPresentation, 3, False)

                ' Placer les balises necessaires
                '-------------------------------
                iShapeCount = Tag.TagDesignSM(oPresentation, 0)
                ' Resolves the master custom layout whose name matches the layout used by slide 3
                ' and tags it. CheckLayout resolves the same layout in the same way before
                ' checking that tag. The FileSave that follows writes the tags into the working
                ' file.
                Tag.TagSlideMasterLayout(Common.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation))

                ' Sauvegarder la presentation 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ExcepApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch e As System.Exception
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_InitComplete_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppException

        Finally
            oPresentation = Nothing
            Common = Nothing
            Tag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete())

    End Function


    '----------------------------------------------------------------------------------------------------------------
    ' Procedure a implementer
    ' Test eventuel des composants de l'UA
    '----------------------------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing

        ' Tracer le debut de la procedure
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Each check returns its ReadyState on the first non-Ok result, in this order: common
        ' tasks, opening the working file from the path Init copied to, active presentation, tag
        ' presence, and slide count.
        Try
            ' Taches communes avant le test
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (ReadyState)
            End If

            ' Ouvrir Powerpoint si necessaire 
            My.Component.ApplicationManager.Activate()

            ' Ouvrir la presentation à verifier
            ReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (ReadyState)
            End If

            ' Tester si la presentation est active
            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (ReadyState)
            End If

            ' Tester la presence du tag
            ReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (ReadyState)
            End If

            ' Tester si on a bien 5 slides
            ReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            ' Requiring five slides ensures that slide 3, which Test reads, exists in any file
            ' that passes this check.
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (ReadyState)
            End If

        Catch ExcepApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch e As System.Exception
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_PreTest_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppException

        Finally
            ' oPresentation, filled ByRef by GetPresentation, is only a local reference. Test
            ' fetches ActivePresentation again rather than receiving it from here.
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return (MyBase.PreTest())

    End Function

    '----------------------------------------------------------------------------------------------------------------
    ' Procedure a implementer
    ' valider les criteres details ci dessous
    '----------------------------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' After a For loop runs to completion, VB leaves the index at the upper bound plus one.
        ' The check after the indent-level loop relies on this.
        Dim k As Integer 'Indice de boucle
        ' Counts the paragraphs at indent level 2 met by the final loop.
        Dim j As Integer 'Indice de boucle 
        ' Holds the line counts of paragraphs 8 and 9 in turn, then the total paragraph count.
        Dim l As Integer 'Indice de boucle

        Dim Presentation As Presentation = Nothing
        Dim Tag As New Tools.Tag
        Dim Common As New Tools.Common
        Dim CustomLayout As CustomLayout = Nothing
        Dim LayoutState As Tools.Tag.ShapeState = Nothing
        Dim TextFrame As TextFrame = Nothing

        ' Tracer le debut de la procedure
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned before any check, so the caller receives one on every normal
        ' return. Each failed criterion sets score 0 and a resource message but still returns
        ' ReadyState Ok, so a wrong answer is a graded outcome rather than an error state.
        result = New Interfaces.AssignedUnit.Result

        ' Recupere la presentation deja ouverte
        Presentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' CheckLayout also fills CustomLayout ByRef. When it returns False the layout may
            ' still be Nothing, so the function leaves here before the loop below dereferences it.
            If CheckLayout(CustomLayout, Presentation, Tag, Common) = False Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Verifier les espaces avant et apres chaque paragraphe du premier sous-titre
            For k = 1 To 5
                ' Each of the five paragraphs must read SpaceWithin 1, SpaceAfter 0 and
                ' SpaceBefore 3, both on shape 2 of the custom layout and on the master body
                ' style. CheckLayout has confirmed that both hold exactly five paragraphs, so k =
                ' 1 To 5 stays in range. Or evaluates all six conditions, and any mismatch gives
                ' response M.
                If (CustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(k, -1).ParagraphFormat.SpaceWithin <> 1) Or _
                (Presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(k, -1).ParagraphFormat.SpaceWithin <> 1) Or _
                (CustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(k, -1).ParagraphFormat.SpaceAfter <> 0) Or _
                (Presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(k, -1).ParagraphFormat.SpaceAfter <> 0) Or _
                (CustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(k, -1).ParagraphFormat.SpaceBefore <> 3) Or _
                (Presentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(k, -1).ParagraphFormat.SpaceBefore <> 3) Then
                    result.score = 0
                    result.message = Resources.GetStringValue("Html_Response_M")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_M")
                    Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
                End If
            Next

            ' Si on est bon pour le masque, verifier les criteres numeros JALRALOR2
            LayoutState = Tag.CheckPresentationShape(Presentation, 3, "JALRALOR2", False)

            ' Vérifier si la forme est bien présente
            If LayoutState.LessShape = True Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' ShapeIndex comes from the CheckPresentationShape lookup for the JALRALOR2 tag on
            ' slide 3, so the graded text frame is found by its tag rather than by a fixed
            ' position. When LessShape is True, the function has already returned response A.
            TextFrame = Presentation.Slides(3).Shapes(LayoutState.ShapeIndex).TextFrame

            ' Vérifier s'il y a bien un sous-titre supplémentaire
            If (TextFrame.TextRange.Paragraphs.Count <> 9) Then
                ' Exactly nine paragraphs are required; any other count, higher or lower, gives
                ' response B.
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si le texte du sous-titre rentre sur deux lignes
            l = TextFrame.TextRange.Paragraphs(8).Lines.Count

            ' Paragraph 8 fails with response C when it wraps onto more than one line and its last
            ' line holds a single character, for example l = 2 with Lines(2).Length = 1. And does
            ' not short-circuit, so Lines(l) is also read when l is 1.
            If l <> 1 And TextFrame.TextRange.Paragraphs(8).Lines(l).Length = 1 Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            l = TextFrame.TextRange.Paragraphs(9).Lines.Count

            ' Paragraph 9 is checked at the opposite end: with more than one line, a first line of
            ' length 1 gives response C.
            If l <> 1 And TextFrame.TextRange.Paragraphs(9).Lines(1).Length = 1 Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si le sous-titre est bien indenté
            If TextFrame.TextRange.Paragraphs(9).IndentLevel <> 2 Then
                ' Paragraph 9 must sit at indent level 2; any other level gives response L.
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_L")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_L")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier l'interligne et l'espace avant initiaux (paragraphe 9)
            If (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceWithin <> CInt(Resources.GetStringValue("Var_InitialSpaceBefore1"))) And (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore = CInt(Resources.GetStringValue("Var_InitialSpaceBefore2"))) Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si l'espace avant le sous-titre a été supprimé
            If (TextFrame.TextRange.Paragraphs(8).ParagraphFormat.SpaceAfter <> 0) And (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore = 3) Then
                ' Checks D, F and E all need SpaceBefore 3 on paragraph 9, and their order picks
                ' the message. D fires when paragraph 8 keeps a SpaceAfter, F when paragraph 8 is
                ' at 0 but paragraph 9 has a SpaceAfter, and E when both are 0. With SpaceBefore
                ' 3, one of them always fires.
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si l'espace après le sous-titre a été supprimé
            If (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceAfter <> 0) And (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore = 3) Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si les deux espaces ont été supprimés
            If (TextFrame.TextRange.Paragraphs(8).ParagraphFormat.SpaceAfter = 0) And (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore = 3) Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si l'espace avant le sous-titre a été agrandi
            If (TextFrame.TextRange.Paragraphs(9).ParagraphFormat.SpaceBefore <> 6) Then
                ' By this point SpaceBefore on paragraph 9 cannot be 3. It must be exactly 6, so
                ' values such as 4 or 12 give response G.
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Vérifier si l'espace avant de tous les paragraphes n'a pas été agrandi par erreur
            If TextFrame.TextRange.Paragraphs(-1).ParagraphFormat.SpaceBefore = 6 Then
                ' Response J is given when the SpaceBefore read on the Paragraphs(-1) range equals
                ' 6, so the enlarged spacing was applied across the frame rather than only to
                ' paragraph 9.
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            l = TextFrame.TextRange.Paragraphs(-1).Count

            ' Starting j at 0 means it counts only the level-2 paragraphs reached before the loop
            ' ends or exits.
            j = 0

            ' Vérifier que tous les niveaux de texte ont été modifiés
            For k = 1 To TextFrame.TextRange.Paragraphs(-1).Count
                ' The loop exits at the first level-2 paragraph whose SpaceBefore is not 6, which
                ' leaves k at or below the count.
                If TextFrame.TextRange.Paragraphs(k).IndentLevel = 2 Then
                    j = j + 1
                    If TextFrame.TextRange.Paragraphs(k).ParagraphFormat.SpaceBefore <> 6 Then
                        Exit For
                    End If
                End If
            Next

            ' k above the count means the loop ran to the end, so every level-2 paragraph has
            ' SpaceBefore 6, and two or more of them give response K. Example with nine
            ' paragraphs: level-2 paragraphs 3 and 9 both at 6 give j = 2 and k = 10, so K. If
            ' paragraph 3 stays at 3, the loop exits at k = 3 with j = 1 and passes.
            If j >= 2 And k > TextFrame.TextRange.Paragraphs(-1).Count Then
                result.score = 0
                result.message = Resources.GetStringValue("Html_Response_K")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_K")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))
            End If

            ' Score 100 is set only after every criterion above has passed.
            result.score = 100
            result.message = Resources.HtmlWellDone

        Catch ExcepApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch e As System.Exception
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_Test_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppException

        Finally
            ' Clearing these locals leaves the graded presentation open for TestComplete to
            ' restore and close.
            Presentation = Nothing
            Tag = Nothing
            Common = Nothing
            CustomLayout = Nothing
            LayoutState = Nothing
            TextFrame = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok))

    End Function

    '----------------------------------------------------------------------------------------------------------------
    ' Procedure a implementer
    '----------------------------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Tracer le debut de la procedure
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' controler les taches communes
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Si les taches communes se sont mal passees
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' Dans le cas où il existe des fichiers dans les dossiers jalralor et que la présentation est cachée
                ' on ne fait rien, sinon c'est une erreur qui bloque l'application
                If ReadyState.ReadyState = ReadyState.enuReadyState.None Then
                    'Fermer tous les fichiers du dossier jalralor et du dossier Template
                    Dim ReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' Once files are closed in the hidden-presentation case, the common tasks'
                    ' state is still returned below. The restore and close steps that follow are
                    ' then skipped.
                    If ReadyStateClose.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return (ReadyStateClose)
                    End If
                End If
                ' Any non-Ok common-tasks state ends the phase here. Only the None state triggers
                ' the extra folder close first; every other state is returned directly.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (ReadyState)
            End If


            ' Mise à l'état initial 
            '-------------------------------------
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermer le fichier de travail
            '------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer tous les autres fichiers
            '---------------------------------
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok state from CloseOtherFiles ends the phase here. In that case the
            ' application settings saved in PreInit are not restored and the folder cleanup does
            ' not run.
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (ReadyState)
            End If

            ' Remettre à l'état initial des paramètres applicatifs liés à l'ouverture de document
            '-----------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermer tous les fichiers du dossier jalralor et du dossier Template
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The phase goes on to QuitAppForHiddenPresentation and the base TestComplete only
            ' when this final folder cleanup returns Ok.
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (ReadyState)
            End If

            'Dans le cas d'une présentation cachée, quitter l'application
            '------------------------------------------------------
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch ExcepApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch e As System.Exception
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_TestComplete_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return (MyBase.TestComplete())
    End Function

#End Region

#Region "Fonctions Privees"
    ''' <summary>
    ''' Checks three master-level preconditions for Test and returns False at the first one that
    ''' fails. They are: the design tags against iShapeCount, the tag on the layout used by slide 3,
    ''' and exactly five paragraphs in both the layout's shape 2 and the master body style. The
    ''' resolved layout is returned through oCustomLayout, which is assigned only once the first
    ''' check passes.
    ''' </summary>
    Private Function CheckLayout(ByRef oCustomLayout As CustomLayout, ByVal oPresentation As Presentation, ByVal oTag As Tools.Tag, ByVal oCommon As Tools.Common) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try
            ' Controler que les differentes shapes aient la bonne valeur de la balise
            If oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)
            ' checker layout
            If oTag.CheckPresentationSlideMasterLayout(oCustomLayout) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return (False)
            End If

            ' Five paragraphs on each side keep the fixed 1 To 5 loop in Test in range. Or
            ' evaluates both counts before deciding.
            If (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs.Count <> 5) Or (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs.Count <> 5) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' Tout est ok 
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True

        Catch ExcepApp As WindowsApplicationException
            ' Application exceptions from the tag helpers pass through unchanged, and Test's own
            ' catch rethrows them as they are, so the caller sees the helper's error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw

        Catch e As System.Exception
            ' The error number identifies CheckLayout even though this message does not include
            ' the class name.
            Dim AppException As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", e)
            AppException.ErrorNumber = enuExceptionNumber.AU2x4207_CheckLayout_Error
            Trace.TraceError("Error : " + AppException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw AppException
        End Try
    End Function

#End Region

End Class
