' Runs one PowerPoint exercise through the base manager's phase overrides, from preparing the
' application to scoring the student's edits and cleaning up. PreInit checks the application,
' clears the template folder and saves the application settings. Init copies the exercise file to
' the personal folder and opens it, and InitComplete tags slide 3, the slide master and the
' matching layout, then saves the file. PreTest checks that the file is found, active, tagged,
' long enough and on the expected theme. Test scores fonts on slide 3 against its layout and the
' master, and TestComplete restores settings and closes files. Two fields carry state between
' phases: the user parameters saved in PreInit, and the shape count recorded in InitComplete and
' compared by CheckMasterLayout.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports MsoCore = Microsoft.Office.Core
Imports PPT = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' On success, each phase override ends by returning the matching MyBase result. Early non-Ok ready
''' states and failed grading checks return without calling the base.
''' </summary>
Friend Class AU2x4202
    Inherits V1.AssignedUnit.Manager

#Region " Declaration "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete hands it back to the two Restore calls, so PreInit must run
    ''' before those phases use it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Set from TagDesignSM in InitComplete and passed to CheckDesignSM during Test. If
    ''' InitComplete never reached that line, it keeps the Integer default of 0.
    ''' </summary>
    Private iShapeCount As Integer

#End Region

    ''' <summary>
    ''' One error number per phase, plus one for CheckMasterLayout. Only the generic Catch branch of
    ''' the matching method assigns it; a WindowsApplicationException that is already typed passes
    ''' through with its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4202_PreInit_Error = 2031489
        AU2x4202_Init_Error = 2031490
        AU2x4202_InitComplete_Error = 2031491
        AU2x4202_PreTest_Error = 2031492
        AU2x4202_Test_Error = 2031493
        AU2x4202_TestComplete_Error = 2031494
        AU2x4202_CheckMasterLayout_Error = 2031495
    End Enum

#Region " Accessor "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid = New System.Guid()
            Return oGuid
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths field. Callers either index it with Resources through the
    ''' type's default member, as in Paths(Resources), or call its path methods FullTemplatePath and
    ''' FullPersonalPath.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Event "

    ''' <summary>
    ''' Runs the PreInit helpers as a chain of gates. The first non-Ok ready state is returned at
    ''' once, so later steps, including saving the user parameters, are skipped in that case.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState

            ' Placed after the installation gate and before the dialog-box gate. A run that stops
            ' at the first gate therefore leaves the template folder as it was.
            Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Captured last, once every gate has passed. Its value is what TestComplete later
            ' restores, so a PreInit that returned early leaves the field at whatever it held
            ' before.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, and the full text is written
            ' to the trace before the closing trace entry.
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_PreInit_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw JalralorException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no gate returned early, so the base PreInit runs only after all local
        ' checks have passed.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the personal folder, opens that copy in the shared PowerPoint
    ''' application, then runs the parameter and final tasks. Those tasks get the user parameters
    ''' captured in PreInit.
    ''' </summary>
    Public Overloads Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pioInitialFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos As FolderInfos
        Dim pioPresentation As PPT.Presentation = Nothing

        Try

            '--------------------------------------------------------------------
            'Initialiser la structure de données contenant les fichiers et dossiers de travail 
            'Copier les fichiers depuis le dossier source VERS le dossier de destination
            '--------------------------------------------------------------------

            ' Copy file
            pioInitialFolderInfos = New FolderInfos()
            ' Paths.SourceFilePath is used without Resources, whereas the destination below is
            ' resolved from Resources.
            pioInitialFolderInfos.SourceFolder = Paths.SourceFilePath
            pioInitialFolderInfos.DestinationFolder = Paths.FullPersonalPath(Resources)

            ' The destination name also builds the path opened below and the path PreTest looks up
            ' under Paths(Resources), so these must all name the same file.
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioInitialFolderInfos.FileInfosList.Add(pioFileInfos)

            ' The copy must finish before the Open call below, which reads the copied file from
            ' DestinationFolder under its destination name.
            Plugin.Base.Component.FileSystem.FileCopy(pioInitialFolderInfos)

            '--------------------------------------------------------------------

            '--------------------------------------------------------------------
            'Récupérer le fichier dont le nom a été défini dans le xml par la balise <Template/>
            'Créer une référence sur la présentation copiée
            '--------------------------------------------------------------------


            My.Component.ApplicationManager.Application.Activate()

            ' Open presentation
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioInitialFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoCore.MsoTriState.msoFalse, MsoCore.MsoTriState.msoFalse, MsoCore.MsoTriState.msoTrue)

            ' The Open call above passes ReadOnly false, Untitled false and WithWindow true, so
            ' the copy opens editable in its own window. The active window is maximized only when
            ' Open actually returned a presentation.
            If Not (pioPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ' Save param presentation 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Final terminaison 
            My.Component.Init.FinalTasks(Resources, Me.Paths, pioUserParameters)

            '--------------------------------------------------------------------

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_Init_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw JalralorException
        Finally

            ' Clears the local references, the COM presentation included, on every exit path: a
            ' normal return, a rethrow or a wrapped exception.
            pioInitialFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
            pioPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Trace end and base call run only on the success path; the Catch branches close the trace
        ' before they throw.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the opened file for grading. It does anything only when at least one presentation
    ''' is open; otherwise it falls straight through to the base call. It tags slide 3's shapes,
    ''' stores the slide-master shape count from TagDesignSM(…, 0) in iShapeCount, and tags the
    ''' master layout whose name matches slide 3's CustomLayout. It then runs the FileSave command
    ''' so that the tags are written to the file PreTest looks up. PreTest's TagOk check and Test's
    ''' CheckPresentationShape and CheckMasterLayout rely on this tagging.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim oTag As New Tag
        Dim oCommon As New Tools.Common
        Dim oPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Inside, slide 3 is named by literal numbers in both ActiveSlide and TagShapes, and the
        ' layout lookup reads oPresentation.Slides(3). The opened file therefore needs at least
        ' three slides before this phase.
        Try

            'Nb de fichier dans la présentation 
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Recuperer la presentation active
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' Common Initcomplete tasks 
                My.Component.InitComplete.CommonTasks(oPresentation)

                ' Active slide 3 in Normal View 
                My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 3, True)

                ' Tagguer la forme du titre de la slide3 comme étant une forme valide
                My.Component.InitComplete.TagShapes(oPresentation, 3, False)

                'Tagguer le Design du SlideMaster Nb shape= 0, sans layout slideMaster impacté 
                iShapeCount = oTag.TagDesignSM(oPresentation, 0)

                ' Tagguer le layout du slidemaster impacté par le Layout de la diapositive 3 
                oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation))

                '---------------------------------------------------------------
                'Sauvegarder la présentation active
                '---------------------------------------------------------------

                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_InitComplete_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw JalralorException
        Finally

            ' Drops the presentation and helper references on every exit from this phase.
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Also returned when no presentation was open, in which case no tagging was done and
        ' iShapeCount was not updated.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' A chain of gates over the working file. Each helper returns a ready state, and the first
    ''' non-Ok one is returned unchanged to the caller. Only when all gates pass does the method
    ''' reach the base PreTest.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As PPT.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState
            '---------------------------------------------------------------
            'Devrait être commun à toutes les AUs
            'Tester s'il y a une application avec laquelle on peut travailler
            '---------------------------------------------------------------
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each gate closes the trace and returns on the same line, so every early exit keeps
            ' DebutTrace and FinTrace paired.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            'Active la fenetre de l'application.
            My.Component.ApplicationManager.Activate()

            '---------------------------------------------------------------
            'Récupérer la présentation avec laquelle on travaille
            '---------------------------------------------------------------
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The presentation is located by combining Paths(Resources) with the
            ' File_DestinationName_1 value. GetPresentation must fill oPresentation through its
            ' second argument, because every later gate reads that variable.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState


            ' Runs only once the presentation has been found, and works on the same oPresentation
            ' reference.
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            '---------------------------------------------------------------
            'Vérifier que les tags ne sont pas modifiés
            '---------------------------------------------------------------
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            ' Checks the tags that InitComplete placed and saved, so a file that was not tagged,
            ' or whose tags changed, stops here with that check's state.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState


            '---------------------------------------------------------------
            'Vérifier que le nombre de diapositives est suffisant
            '---------------------------------------------------------------

            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            ' The literal 5 is passed to SlidesOk as its count argument. Slide 3 is the one that
            ' InitComplete and Test address directly.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            '---------------------------------------------------------------
            'Vérifier que le thème est correct
            '---------------------------------------------------------------
            oReadyState = My.Component.PreTest.isUrbainTheme(Resources, oPresentation.SlideMaster.Theme)
            ' Passes the theme of the presentation's slide master, so oPresentation must be set by
            ' this point. The earlier gates only continue with an Ok state.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_PreTest_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw JalralorException
        Finally

            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only after every gate has returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the student's work into result. Every failed check sets Score 0 and a message chosen
    ''' by key, yet still returns an Ok ready state. The check order decides which message wins when
    ''' several rules are broken: D for missing tags, G for the master layout, H for paragraph
    ''' fonts, E for a repeated word, A for a missing word, B for the word's font, F for the title
    ''' or other words, and C for mixed fonts within the word. All checks passing gives Score 100
    ''' with the well-done message.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim oTag As New Tag
        Dim oCommon As New Tools.Common
        Dim oCustomLayout As PPT.CustomLayout = Nothing
        Dim oPresentation As PPT.Presentation = Nothing
        ' Each result provides LessShape, which decides response D, and ShapeIndex, which later
        ' selects the tagged title and content shapes on slide 3.
        Dim oShapeStateTitle As New Tag.ShapeState
        Dim oShapeStateContent As New Tag.ShapeState
        ' Despite its name, this value is used only as an index into TextRange.Words, never as a
        ' character offset.
        Dim iContentCharPosition As Integer
        Dim oContentShapeTextFrame As PPT.TextFrame = Nothing
        Dim oTitleShapeTextFrame As PPT.TextFrame = Nothing
        Dim sFontStartWord As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before the Try, so the caller never receives a stale score,
        ' even when an exception is thrown.
        result = New Result()

        ' Recuperer la presentation active
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try


            ' The two tag names pick out the title shape and the content shape on slide 3. The
            ' ShapeIndex values returned here are the only way the later checks reach those
            ' shapes.
            oShapeStateTitle = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR1", False)
            oShapeStateContent = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR2", False)

            '---------------------------------------------------------------
            'Vérifier que les tags sont tous présents sur la diapositive 3
            'Vérifier l'unicité du tag Design SlideMaster et PresentationShapes
            '--------------------------------------------------------------- 
            If oShapeStateContent.LessShape Or oShapeStateTitle.LessShape Then
                ' Every grading failure follows this pattern: score zero, a message read from
                ' resources, a trace tagged with the message key, then a return that ends Test
                ' early.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                ' set ready state 
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------------------------------
            'Vérifier que le Layout du Slidemaster impacté par le Layout 
            ' est intégré dans chaque présentation créée
            '--------------------------------------------------------------- 
            If Not CheckMasterLayout(oPresentation, oCustomLayout, oTag, oCommon) Then
                ' CheckMasterLayout also fills oCustomLayout through its ByRef argument, and it
                ' returns True only after that assignment. This guarantees the layout is set
                ' before the loop below indexes its shapes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                ' set ready state 
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------------------------------
            'Vérifier que la police du texte de la diapositive est la même que celle du layout
            '---------------------------------------------------------------

            '---------------------------------------------------------------
            'Vérifier que la police du texte de la diapositive est la même que celle du masque des diapositives
            '---------------------------------------------------------------
            For i = 1 To CInt(Resources.GetStringValue("Var_ParagraphCount"))

                ' Paragraph i of the layout's second shape and of the master's body text style
                ' must both use the Var_FontStartWord font. CheckMasterLayout has already
                ' confirmed that each holds exactly Var_ParagraphCount paragraphs, so
                ' Paragraphs(i) stays in range. For example, with a count of 5, paragraphs 1 to 5
                ' of both are checked. Or evaluates both sides each time.
                If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(i).Font.Name <> Resources.GetStringValue("Var_FontStartWord") Or
                    oPresentation.SlideMaster.TextStyles(PPT.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(i).Font.Name <> Resources.GetStringValue("Var_FontStartWord") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    ' set ready state 
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Next

            ' The shapes are reached through the indexes that the tag checks returned, rather than
            ' by fixed positions, so reordered shapes on slide 3 are still found.
            oTitleShapeTextFrame = oPresentation.Slides(3).Shapes(oShapeStateTitle.ShapeIndex).TextFrame
            oContentShapeTextFrame = oPresentation.Slides(3).Shapes(oShapeStateContent.ShapeIndex).TextFrame
            '---------------------------------------------------------------
            'Vérifier que le mot à chercher (Week) n'apparaît qu'une seule fois
            '---------------------------------------------------------------
            If oCommon.FindText(oContentShapeTextFrame.TextRange, Resources.GetStringValue("Var_FindWord"), False) > 1 Then
                ' Reached when FindText reports more than one occurrence of Var_FindWord in the
                ' content shape. A single occurrence passes this check, and a missing word is
                ' caught by the next one.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                ' set ready state 
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---------------------------------------------------------------
            'Vérifier que le mot à chercher (Week) commence à un endroit donné
            '---------------------------------------------------------------
            iContentCharPosition = oCommon.GetTextPosition(oContentShapeTextFrame.TextRange, Resources.GetStringValue("Var_FindWord"), 1)
            ' GetTextPosition returning 0 means the word was not found, which gives response A.
            ' Any other value is used as the Words index in all later checks.
            If iContentCharPosition = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' set ready state 
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------------------------------------------------------------
            'Vérifier que la police du mot à chercher est différente que la 
            'couleur des paragraphes de la diapositive
            '--------------------------------------------------------------------
            If oContentShapeTextFrame.TextRange.Words(iContentCharPosition).Font.Name = Resources.GetStringValue("Var_FontStartWord") Then
                ' The located word must not use Var_FontStartWord, the font that the paragraph
                ' checks require everywhere else. The word therefore has to stand out in a
                ' different font.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' set ready state 
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------------------------------------------------------------
            'Vérifier que tout le titre est écrit avec la même police
            '--------------------------------------------------------------------
            For i = 1 To oTitleShapeTextFrame.TextRange.Words.Count
                ' Every title word must use Var_FontStartArea. A title with no words makes
                ' Words.Count 0, so the loop is skipped and this check passes.
                If oTitleShapeTextFrame.TextRange.Words(i).Font.Name <> Resources.GetStringValue("Var_FontStartArea") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    ' set ready state 
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            '--------------------------------------------------------------------
            'Vérifier qu'aucun autre mot (hormis Week) n'est écrit dans une autre police
            '--------------------------------------------------------------------
            For i = 1 To oContentShapeTextFrame.TextRange.Words.Count
                ' Words whose trimmed text equals Var_FindWord are exempt, and every other word
                ' must use Var_FontStartWord. For example, in "Plan Week ahead" with find word
                ' "Week", only "Plan" and "ahead" are checked. TrimText lets "Week " with its
                ' trailing space still match.
                If Not (oContentShapeTextFrame.TextRange.Words(i).TrimText.Text = Resources.GetStringValue("Var_FindWord")) And Not (oContentShapeTextFrame.TextRange.Words(i).Font.Name = Resources.GetStringValue("Var_FontStartWord")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    ' set ready state 
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            '--------------------------------------------------------------------
            'Vérifier le mot à chercher est dans une seule police
            '--------------------------------------------------------------------
            sFontStartWord = oContentShapeTextFrame.TextRange.Words(iContentCharPosition).Characters(1, 1).Font.Name

            ' Each character of the word is compared with the font of its first character. The
            ' word text is trimmed at the end, so trailing spaces are not counted. For example,
            ' "Week " has length 4, so characters 2 to 4 are compared with character 1. A
            ' one-letter word skips the loop and passes.
            For i = 2 To oContentShapeTextFrame.TextRange.Words(iContentCharPosition).Text.TrimEnd.Length
                If oContentShapeTextFrame.TextRange.Words(iContentCharPosition).Characters(i, 1).Font.Name <> sFontStartWord Then
                    ' Set score 
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    ' set ready state 
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reached only when no earlier check returned, meaning every rule passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_Test_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw JalralorException
        Finally
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
            oCustomLayout = Nothing
            oContentShapeTextFrame = Nothing
            oTitleShapeTextFrame = Nothing
            oShapeStateTitle = Nothing
            oShapeStateContent = Nothing
        End Try

        ' Same Ok ready state as the failure returns; callers read the grade only from result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' set ready state 
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' A None from the common checks first closes every file in the destination and template folders.
    ''' A failure there is returned; otherwise the None itself is returned. Other non-Ok states return
    ''' without cleanup.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        ' On the Ok path the order is: restore the presentation parameters while the working file
        ' is still open, close working file 1, close other files, restore the application
        ' parameters, close files in both folders, then quit for hidden presentations.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

        Try

            ' The state returned here picks the branch: Ok continues with cleanup, None triggers
            ' the folder cleanup described above, and any other state is returned untouched.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Uses the same two folders as the final cleanup below: Paths(Resources) and
                    ' the template path that PreInit emptied.
                    Dim retour As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If retour.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retour
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState

            End If

            ' Gets the parameters captured in PreInit. If PreInit returned before saving them,
            ' this call receives whatever the field held.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' The literal 1 is passed as the working-file argument, matching the single file that
            ' Init copies and opens under the File_*_1 resource names.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' close others file in powerpoint application
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' A non-Ok state from CloseOtherFiles returns before the application parameters saved
            ' in PreInit are restored and before the folders are cleaned.
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' restore power point application user parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Runs after the application parameters are restored. Its non-Ok state is returned
            ' before the quit step.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The final step of the Ok path. After it, the method ends with the base TestComplete.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_TestComplete_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw JalralorException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " METHODE PRIVEES "

    ''' <summary>
    ''' Returns True only when the slide master, the matching layout and the paragraph counts all
    ''' pass. A False from any step stops the remaining checks. As a side effect it sets
    ''' oCustomLayout for Test whenever the first check passes.
    ''' </summary>
    Private Function CheckMasterLayout(
        ByVal oPresentation As PPT.Presentation,
        ByRef oCustomLayout As PPT.CustomLayout,
        ByVal oTag As Tag,
        ByVal oCommon As Tools.Common) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckMasterLayout")

        Try

            ' Compares the slide-master design with iShapeCount, the count InitComplete recorded.
            ' The same 0 that InitComplete passed to TagDesignSM is passed here.
            If Not (oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckMasterLayout", "False")
                Return False
            End If

            ' The layout is found by the name of slide 3's CustomLayout, the same lookup
            ' InitComplete used to tag it. The result is returned to Test through the ByRef
            ' argument even when a later check fails.
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)

            ' The layout must carry the tag that InitComplete placed. Otherwise the student's
            ' change is not in the layout that InitComplete tagged.
            If Not oTag.CheckPresentationSlideMasterLayout(oCustomLayout) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckMasterLayout", "False")
                Return False
            End If

            ' Paragraphs(-1) returns all paragraphs, so Count is the total. Both the layout's
            ' second shape and the master body style must have exactly Var_ParagraphCount
            ' paragraphs, which bounds the paragraph loop in Test. Or evaluates both counts even
            ' when the first already differs.
            If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(-1).Count <> CInt(Resources.GetStringValue("Var_ParagraphCount")) Or
                oPresentation.SlideMaster.TextStyles(PPT.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(-1).Count <> CInt(Resources.GetStringValue("Var_ParagraphCount")) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckMasterLayout", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckMasterLayout", "True")
            Return True


        Catch jalralorException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckMasterLayout")
            Throw
        Catch ex As Exception
            Dim JalralorException As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckMasterLayout", ex)
            JalralorException.ErrorNumber = enuExceptionNumber.AU2x4202_CheckMasterLayout_Error
            Trace.TraceError("Error : " & JalralorException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckMasterLayout")
            Throw JalralorException
        End Try

    End Function

#End Region

End Class
