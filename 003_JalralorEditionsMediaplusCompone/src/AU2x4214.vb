' Runs one graded PowerPoint exercise through the phases the base manager calls in order: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Each phase returns a ReadyState and stops at
' the first check that is not Ok. Otherwise it hands back the base class result. PreInit saves the
' user's application parameters into pioUserParameters, and Init and TestComplete read them back,
' so PreInit must succeed before either runs. Init copies and opens the exercise file, and
' InitComplete tags its shapes and saves it. Test checks the outline-view answer on slides 1 to 5
' with private helpers, giving a score of 100 or 0 and a resource message key.
#Region "Imports"

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

#End Region

''' <summary>
''' Every phase wraps unexpected exceptions the same way: a WindowsApplicationException is rethrown
''' untouched, and any other exception becomes a new WindowsApplicationException carrying that
''' phase's number from enuExceptionNumber.
''' </summary>
Class AU2x4214
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set by PreInit from SaveParamApplication and read by Init (SaveParamPresentation,
    ''' FinalTasks) and TestComplete (RestoreParamPresentation, RestoreParamApplication); it stays
    ''' Nothing if PreInit returned early or threw.
    ''' </summary>
    Private pioUserParameters As UserParameters

#Region " Exception "

    '-------------------------------------------------------------------------------------
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is assigned to ErrorNumber only when the matching method wraps a
        ''' non-WindowsApplicationException; exceptions that are already WindowsApplicationException
        ''' keep whatever number they carried.
        ''' </summary>
        AU2x4214_PreInit_Error = 2031699
        AU2x4214_Init_Error = 2031700
        AU2x4214_InitComplete_Error = 2031702
        AU2x4214_PreTest_Error = 2031703
        AU2x4214_Test_Error = 2031704
        AU2x4214_TestComplete_Error = 2031705
        AU2x4214_CheckParagraphs_Error = 2031706
        AU2x4214_GetIndexParagraph_Error = 2031707
        AU2x4214_HasCollapseTitleOther2_Error = 2031708
        AU2x4214_HasExpandTitle2_Error = 2031709
    End Enum

#End Region

#Region " Constructor/Destructor "

#End Region

#Region " Properties "

    '-------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    '-------------------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Because this property Shadows the inherited member, Me.Paths in this class reads and
            ' writes pioPaths directly; Paths(Resources) gives the folder the exercise file is
            ' copied into and Paths.FullTemplatePath(Resources) the folder PreInit empties.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methods "

    '-------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below, including early returns and both catch blocks, calls FinTrace
        ' with the same method name so begin and end trace entries stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


                Dim oReadyState As AssignedUnit.ReadyState

                ' Vérification de installation du produit par l'éditeur
                oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
                ' An application that is not installed ends PreInit here, before the template
                ' folder is emptied or any dialog handling is attempted.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return oReadyState
                End If

                ' Avant tout nettoyage de tous les fichiers enregistrés dans les répertoires Jalralor
                Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

                ' S'il n'est pas possible de fermer toute instance de boîte de dialogue native
                oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
                ' This check runs after the template folder has been emptied, so a non-Ok return
                ' here still leaves that folder cleared.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return oReadyState
                End If

                ' Mise en place des methodes partagées entre les unités de l'activité
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

                ' On sauvegarde les paramètres applicatifs
                Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch oAPEx As WindowsApplicationException

            ' Throw without an operand keeps the original stack trace and error number; wrapping
            ' it again would replace the number with this method's.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch oEx As Exception

            ' The original exception becomes the inner exception, and the wrapped one is written
            ' to the trace log before being thrown so the log holds the full chain.
            Dim oAPEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oEx)
            oAPEx.ErrorNumber = enuExceptionNumber.AU2x4214_PreInit_Error
            Trace.TraceError("Error : " + oAPEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAPEx

        End Try

        ' Reached only when every check returned Ok and the user parameters were saved; the final
        ' state is whatever the base PreInit returns.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function

    '-------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' These locals are all cleared in the Finally block; oCopiedFolder is declared and cleared
        ' but never assigned here.
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFileInfos As Base.Component.FileInfos
        Dim oCopiedFolder As Base.Component.FolderInfos
        Dim oSourcePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' The copy goes from Paths.SourceFilePath into Paths(Resources), so the candidate
            ' edits a copy and the source file stays untouched.
            oFolderInfos = New Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' Fichier 1
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination pair is registered; the destination name from
            ' File_DestinationName_1 is the same file PreTest later looks for.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Déplacement/copie du fichier
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            'On active l'application
            My.Component.ApplicationManager.Application.Activate()
            ' Ouverture de la présentation
            oSourcePresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Open is called with ReadOnly false, Untitled false and WithWindow true, so the copy
            ' is editable, keeps its file name and gets a visible window; the window is maximized
            ' only when Open returned an object.
            If oSourcePresentation IsNot Nothing Then
                'Agrandissement de la fenêtre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des paramètres applicatifs
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            ' on effectue les tâches finals liées à la méthode Init()
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch oAPEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch oEx As Exception

            Dim oAPEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oEx)
            oAPEx.ErrorNumber = enuExceptionNumber.AU2x4214_Init_Error
            Trace.TraceError("Error : " + oAPEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oAPEx

        Finally

            ' Setting the locals to Nothing only drops these references; the opened presentation
            ' is not closed and remains open for InitComplete and the test.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oCopiedFolder = Nothing
            oSourcePresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Parameter saving and FinalTasks both run before this line, so a failure in either skips
        ' the base Init entirely.
        Return MyBase.Init
    End Function

    '-------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Loop counter for tagging; it runs from 1 to the active presentation's slide count, so a
        ' presentation with no slides is not tagged at all.
        Dim iIndex As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no presentation open, the whole setup is skipped silently and the base
            ' InitComplete result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                ' Mise en place des methodes partagées entre les unités de l'activité
                    My.Component.InitComplete.CommonTasks(oActivePresentation)

                    ' Switches to normal view positioned on slide 2, the slide whose paragraphs
                    ' the test later checks.
                    My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                    ' Show Thumbnails
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("OutlineThumbnailsShowHide")

                    ' On place des tags sur toutes les shapes présentes sinon ajout de Placeholders (titre et sous-titre)
                    For iIndex = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                        ' Tagging runs for every slide and must precede the FileSave command
                        ' below, so the tags are written into the saved copy that PreTest.TagOk
                        ' and Test later inspect.
                        My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, iIndex, False)
                    Next

                ' Enregistrement du fichier
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch oWAEx As WindowsApplicationException

            ' Same pass-through and wrapping as PreInit, but with the InitComplete error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch oEx As Exception

            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oWAEx.ErrorNumber = enuExceptionNumber.AU2x4214_InitComplete_Error
            Trace.TraceError("Error : " & oWAEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWAEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    '-------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' The checks below run in a fixed order, and the first non-Ok state is returned unchanged
        ' to the caller.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Starts as Nothing and is handed to GetPresentation along with the expected file path,
        ' then to each following check.
        Dim oActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

                Dim oReadyState As AssignedUnit.ReadyState

                ' Mise en place des methodes partagées entre les unités de l'activité
                oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' On active l'application car la présentation doit s'afficher lors du test
                My.Component.ApplicationManager.Activate()

                ' S'il n'est pas possible de récupèrer la ou les présentation(s)
                oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oActivePresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
                ' The path is built the same way Init built the file it opened (Paths(Resources)
                ' plus File_DestinationName_1, normalized by GetFullPath), so both refer to the
                ' same copy.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' Si la présentation n'est pas active
                oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oActivePresentation)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' Vérifie la présence du TAG sur les Placeholders
                oReadyState = My.Component.PreTest.TagOk(Me.Resources, oActivePresentation)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' S'il n'est pas possible de trouver tous les shapes
                oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oActivePresentation, 5)
                ' The count 5 matches the five slides that Test and HasCollapseTitleOther2 index
                ' directly as Slides(1) to Slides(5).
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If


        Catch oAPEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch oEx As Exception

            Dim oAPEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, oEx)
            oAPEx.ErrorNumber = enuExceptionNumber.AU2x4214_PreTest_Error
            Trace.TraceError("Error : " + oAPEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAPEx

        Finally

            ' Only the local reference is cleared; the presentation itself stays open for Test.
            oActivePresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    '-------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Défini la variable qui contient le type de vue courante trouvé
        Dim iOldViewType As Microsoft.Office.Interop.PowerPoint.PpViewType
        ' Holds the first pane found in outline view; it is only used after bViewOutline confirms
        ' it was set.
        Dim oIndex As Microsoft.Office.Interop.PowerPoint.Pane = Nothing
        Dim bViewOutline As Boolean
        ' True when the test had to activate the outline pane itself; ReInitView uses it to decide
        ' whether to switch back to the pane type saved in iOldViewType.
        Dim bChangeView As Boolean
        ' Slide number selected before the helper checks move the selection, so ReInitView can
        ' return the candidate to it.
        Dim iNumSlide As Integer
        Dim oPresentationToTest As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As Tag
        Dim oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange = Nothing
        Dim oSlideToTest As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim oParagraphCount As ParagraphCount = Nothing
        ' Filled ByRef by HasCollapseTitleOther2 with the last slide title it examined, then
        ' passed to HasExpandTitle2.
        Dim sTitlePresentation As String = ""

        oTag = New Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'initialisation du result
        result = New Interfaces.AssignedUnit.Result()

        ' Read before the Try, so an exception here propagates as raised, without the Test error
        ' number attached.
        oPresentationToTest = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Vérifie la présence de tous les TAG sur les placeholders
            For iIndex As Integer = 1 To 5
                ' Each of slides 1 to 5 needs at least a title shape and a body shape, because the
                ' following checks read Shapes(1) and Shapes(2) directly.
                If oPresentationToTest.Slides(iIndex).Shapes.Count < 2 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    ' A wrong answer is still a completed test: the score is 0 with a message key,
                    ' and the returned state is Ok rather than an error state.
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
                End If

                ' The JALRALOR1 and JALRALOR2 tags are placed by TagShapes in InitComplete. A
                ' missing tag means the title or body placeholder was replaced, and the answer
                ' is scored 0 with message A.
                If oTag.CheckTag(oPresentationToTest.Slides(iIndex).Shapes(1), "JALRALOR1") = False _
                 Or oTag.CheckTag(oPresentationToTest.Slides(iIndex).Shapes(2), "JALRALOR2") = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
                ' Or evaluates both sides, which is fine here because the shape count check above
                ' already guarantees that both shapes exist.
                If oPresentationToTest.Slides(iIndex).Shapes(1).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse _
                Or oPresentationToTest.Slides(iIndex).Shapes(2).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
            Next

            ' Panes are scanned in order and the first one in outline view is kept; later panes
            ' are not examined.
            For iIndexPane As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                If My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iIndexPane).ViewType _
                = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                    oIndex = My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iIndexPane)
                    bViewOutline = True
                    Exit For
                End If
            Next
            'On teste si le type de vue trouvé est différent de Outline ou si l'écran 
            'n'est pas en vertical, si c'est le cas
            'Envoi d'un petit message pour que le candidat active la vue Outline

            If bViewOutline = False Or My.Component.ApplicationManager.Application.ActiveWindow.SplitVertical = Microsoft.Office.Core.MsoTriState.msoFalse Then
                ' No pane or slide has been changed yet at this point, so unlike the later
                ' failures there is nothing to restore with ReInitView.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'On se positionne dans le panneau outline s'il n'y est pas
            If My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                ' The current pane type is saved before activation so ReInitView can find a pane
                ' of this type again; oIndex is not Nothing here because bViewOutline was true.
                iOldViewType = My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.ViewType
                bChangeView = True
                oIndex.Activate()
            End If
            'On sauvegarde le N° de la slide d'origine
            iNumSlide = My.Component.ApplicationManager.Application.ActiveWindow.Selection.SlideRange.SlideNumber
            'On teste si les diapositives autres que la 2ème 
            'sont en mode Collapse
            If Not HasCollapseTitleOther2(oPresentationToTest, sTitlePresentation, oTextRange) Then
                'Réinitialisation : affichage du N° de la slide d'origine
                'et réactivation du panneau d'origine
                Me.ReInitView(iNumSlide, bChangeView, iOldViewType)
                ' Each failure after the slide number is captured restores the candidate's slide
                ' and pane first, because HasCollapseTitleOther2 has moved the selection through
                ' slides 1, 3, 4 and 5.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'On se positionne sur la slide 2
            oSlideToTest = oPresentationToTest.Slides(2)
            'On vérifie si les 4 paragraphes existent et qu'ils contiennent le bon texte
            If Not CheckParagraphs(oSlideToTest) Then
                'Réinitialisation : affichage du N° de la slide d'origine 
                'et réactivation du panneau d'origine
                Me.ReInitView(iNumSlide, bChangeView, iOldViewType)
                ' CheckParagraphs runs before the expand and position checks, so those only see a
                ' body whose paragraphs all match the expected texts, with each text counted once.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'On teste si la slide 2 est en mode Expand
            oSlideToTest.Select()
            ' Selecting slide 2 in the outline pane replaces the range HasCollapseTitleOther2 left
            ' in oTextRange with slide 2's selection.
            oTextRange = My.Component.ApplicationManager.Application.ActiveWindow.Selection.TextRange
            If Not HasExpandTitle2(oSlideToTest, oTextRange, sTitlePresentation) Then
                'Réinitialisation : affichage du N° de la slide d'origine
                'et réactivation du panneau d'origine
                Me.ReInitView(iNumSlide, bChangeView, iOldViewType)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            ' Positions are 1-based paragraph numbers in slide 2's body. Example: a body ordered
            ' text1, text4, text2, text3 yields IndexParagraph1=1, IndexParagraph4=2,
            ' IndexParagraph2=3, IndexParagraph3=4, which passes every check below.
            oParagraphCount = GetIndexParagraph(oSlideToTest)
            ' The failure checks are ordered from most specific to least. Text 4 left at position
            ' 4 gives message E, text 4 anywhere but 2 gives D, and a wrong order of the other
            ' three gives C. Example: text4, text1, text2, text3 gives IndexParagraph4=1, so D.
            If oParagraphCount.IndexParagraph4 = 4 Then
                '4ème paragraphe toujours en 4ème position
                'Réinitialisation : affichage du N° de la slide d'origine
                'et réactivation du panneau d'origine
                Me.ReInitView(iNumSlide, bChangeView, iOldViewType)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            If oParagraphCount.IndexParagraph4 <> 2 Then
                '4ème paragraphe pas en 2ème position
                'Réinitialisation : affichage du N° de la slide d'origine
                'et réactivation du panneau d'origine
                Me.ReInitView(iNumSlide, bChangeView, iOldViewType)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'On teste si la position des paragraphes a été changée
            If Not (oParagraphCount.IndexParagraph1 = 1) Or Not (oParagraphCount.IndexParagraph2 = 3) Or Not (oParagraphCount.IndexParagraph3 = 4) Then
                'Réinitialisation : affichage du N° de la slide d'origine
                'et réactivation du panneau d'origine
                Me.ReInitView(iNumSlide, bChangeView, iOldViewType)
                ' Example: text1, text4, text3, text2 passes the two text 4 checks but has
                ' IndexParagraph2=4, so it ends here with message C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'tous les tests sont passés
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oWAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch oEx As Exception

            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oWAEx.ErrorNumber = enuExceptionNumber.AU2x4214_Test_Error
            Trace.TraceError("Error : " & oWAEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWAEx

        Finally
            ' Clearing these references releases nothing in PowerPoint; the presentation stays
            ' open for TestComplete.
            oPresentationToTest = Nothing
            oSlideToTest = Nothing
            oTextRange = Nothing
            oIndex = Nothing
            oParagraphCount = Nothing
            oTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only after the full score was set; every failure path has already returned its
        ' own Ok state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    '-------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
                Dim oReadyState As AssignedUnit.ReadyState

                ' On a non-Ok result, the None case alone gets an attempt to close every file in
                ' both folders before returning.
                oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    ' Si erreur applicative il y a 
                    If oReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                        ' If this cleanup also fails, its state is returned instead of the
                        ' original one; otherwise the original CommonTasks state is returned.
                        Dim oReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                                                 Me.Paths.FullTemplatePath(Me.Resources), _
                                                                                                 Me.Resources)
                        If oReadyState2.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                            ' Si erreur applicative il y a 
                            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return oReadyState2
                        End If
                    End If

                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                ' On restaure les paramètres utilisateurs de la présentation active
                My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

                ' On ferme tous les fichiers
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1) ' Fermeture du fichier travaillé, en conservant les éventuels modifications via l'UI

                ' Fermeture des autres fichiers
                oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources) ' Fermeture des autres fichiers non travaillés ouverts en lecture seule
                ' A non-Ok result here stops before the application parameters are restored or the
                ' folders are checked.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                ' On restore les parametres utilisateurs Clean
                My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

                ' S'il n'est pas possible de contrôler, fermer tous les fichiers présents dans les répertoires Jalralor
                oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                ' The same folder pair used in the None branch above; it is checked only after the
                ' application parameters have been restored.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                ' Quitte l'applicaiton Clean si la présentatno a été ouvert en HIDDEN 
                My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch oAPEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch oEx As Exception

            Dim oAPEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, oEx)
            oAPEx.ErrorNumber = enuExceptionNumber.AU2x4214_TestComplete_Error
            Trace.TraceError("Error : " + oAPEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAPEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    '-------------------------------------------------------------------------------------
    Private Function CheckParagraphs(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide) As Boolean

        ' Nothing for a structure gives all four fields the value 0; here they serve as occurrence
        ' counters rather than positions.
        Dim oParagraphCount As ParagraphCount = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckParagraphs")

        Dim iIndex As Integer

        Try
            ' Chaque paragraphe doit correspondre à l'un des textes attendus
            For iIndex = 1 To oSlide.Shapes(2).TextFrame.TextRange.Paragraphs().Count
                ' Carriage returns are stripped on both sides so a paragraph's end-of-paragraph
                ' mark does not break equality. Texts 1, 2 and 4 must match exactly, while text 3
                ' only has to be contained, so extra words around it still count.
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") <> Resources.GetStringValue("Var_StartText_1").Replace(vbCr, "") _
                And oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") <> Resources.GetStringValue("Var_StartText_2").Replace(vbCr, "") _
                And oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "").IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(vbCr, "")) = -1 _
                And oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") <> Resources.GetStringValue("Var_StartText_4").Replace(vbCr, "") Then
                    ' Any paragraph matching none of the four expected texts fails the whole check
                    ' at once, before the counts are compared.
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs", "False")
                    Return False
                End If

                ' Comptage des occurrences de chaque paragraphe
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") = Resources.GetStringValue("Var_StartText_1").Replace(vbCr, "") Then
                    oParagraphCount.IndexParagraph1 += 1
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") = Resources.GetStringValue("Var_StartText_2").Replace(vbCr, "") Then
                    oParagraphCount.IndexParagraph2 += 1
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "").IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(vbCr, "")) <> -1 Then
                    oParagraphCount.IndexParagraph3 += 1
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") = Resources.GetStringValue("Var_StartText_4").Replace(vbCr, "") Then
                    oParagraphCount.IndexParagraph4 += 1
                End If
            Next

            ' Chaque paragraphe doit être présent une seule fois
            If Not (oParagraphCount.IndexParagraph1 = 1) Or Not (oParagraphCount.IndexParagraph2 = 1) Or Not (oParagraphCount.IndexParagraph3 = 1) Or Not (oParagraphCount.IndexParagraph4 = 1) Then
                ' Example: a body in which text 2 was duplicated leaves IndexParagraph2=2 and
                ' fails here. An empty body never enters the loop, leaves every count at 0 and
                ' also fails here.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs", "True")
            Return True

        Catch oWAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw

        Catch oEx As Exception

            ' Same pass-through and wrapping pattern as the phase methods, with this helper's own
            ' error number.
            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckParagraphs", oEx)
            oWAEx.ErrorNumber = enuExceptionNumber.AU2x4214_CheckParagraphs_Error
            Trace.TraceError("Error : " & oWAEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckParagraphs")
            Throw oWAEx

        End Try

    End Function

    '-------------------------------------------------------------------------------------
    Private Function GetIndexParagraph(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide) As ParagraphCount

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetIndexParagraph")

        ' All fields start at 0, so a text that is never found keeps position 0.
        Dim oParagraphCount As ParagraphCount = Nothing
        Dim iIndex As Integer

        Try
            ' On récupère la position de chaque paragraphe
            For iIndex = 1 To oSlide.Shapes(2).TextFrame.TextRange.Paragraphs().Count
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") = Resources.GetStringValue("Var_StartText_1").Replace(vbCr, "") Then
                    oParagraphCount.IndexParagraph1 = iIndex
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") = Resources.GetStringValue("Var_StartText_2").Replace(vbCr, "") Then
                    oParagraphCount.IndexParagraph2 = iIndex
                End If
                ' Text 3 is located by containment, as in CheckParagraphs, so both methods accept
                ' the same paragraphs.
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "").IndexOf(Resources.GetStringValue("Var_StartText_3").Replace(vbCr, "")) <> -1 Then
                    oParagraphCount.IndexParagraph3 = iIndex
                End If
                If oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(iIndex).Text.Replace(vbCr, "") = Resources.GetStringValue("Var_StartText_4").Replace(vbCr, "") Then
                    oParagraphCount.IndexParagraph4 = iIndex
                End If
            Next

        Catch oWAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "GetIndexParagraph")
            Throw

        Catch oEx As Exception

            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la fonction GetIndexParagraph", oEx)
            oWAEx.ErrorNumber = enuExceptionNumber.AU2x4214_GetIndexParagraph_Error
            Trace.TraceError("Error : " & oWAEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "GetIndexParagraph")
            Throw oWAEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "GetIndexParagraph")
        ' The structure is returned by value, so the caller gets its own copy of the four
        ' positions.
        Return oParagraphCount

    End Function

    '-------------------------------------------------------------------------------------
    Private Function HasCollapseTitleOther2(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef sTitle As String, ByRef oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCollapseTitleOther2")

        Try
            ' Toutes les slides sauf la 2ème ne doivent afficher que leur titre
            For iIndex As Integer = 1 To 5
                If iIndex <> 2 Then
                    ' Selecting the slide in the outline pane puts its visible outline text into
                    ' the window selection. On return, the ByRef sTitle and oTextRange hold the
                    ' values of the last slide examined, or of the failing slide when the result
                    ' is False.
                    oPresentation.Slides(iIndex).Select()
                    oTextRange = My.Component.ApplicationManager.Application.ActiveWindow.Selection.TextRange
                    sTitle = oPresentation.Slides(iIndex).Shapes(1).TextFrame.TextRange.Text
                    ' A selection whose Count is anything other than 1 fails at once, before any
                    ' text is compared.
                    If oTextRange.Count <> 1 Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "HasCollapseTitleOther2", "False")
                        Return False
                    End If
                    ' Appending vbCr before stripping all carriage returns makes the title
                    ' comparable with the selection text. Example: title "Plan" and selection
                    ' "Plan" followed by a carriage return both become "plan" and pass; a
                    ' selection that also includes body text cannot equal the title alone.
                    If (sTitle & vbCr).Replace(vbCr, "").ToLower <> oTextRange.Text.Replace(vbCr, "").ToLower Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "HasCollapseTitleOther2", "False")
                        Return False
                    End If
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "HasCollapseTitleOther2", "True")
            Return True

        Catch oWAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "HasCollapseTitleOther2")
            Throw

        Catch oEx As Exception

            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la fonction HasCollapseTitleOther2", oEx)
            oWAEx.ErrorNumber = enuExceptionNumber.AU2x4214_HasCollapseTitleOther2_Error
            Trace.TraceError("Error : " & oWAEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "HasCollapseTitleOther2")
            Throw oWAEx

        End Try

    End Function

    '-------------------------------------------------------------------------------------
    Private Function HasExpandTitle2(ByVal oSlide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal oTextRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal sTitle As String) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasExpandTitle2")

        Dim sParagraph1 As String
        Dim sParagraph2 As String
        Dim sParagraph3 As String
        Dim sParagraph4 As String

        Try
            ' A Count of 2 passes without any text comparison, and only a Count of 1 goes on to
            ' the full-text comparison below.
            If Not (oTextRange.Count = 1) And Not (oTextRange.Count = 2) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasExpandTitle2", "False")
                Return False
            End If

            ' La sélection doit contenir le titre et tous les paragraphes de la slide
            If oTextRange.Count = 1 Then
                ' The title is re-read from the slide, so the value passed in by the caller is not
                ' used in the comparison.
                sTitle = oSlide.Shapes(1).TextFrame.TextRange.Text
                sParagraph1 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(1).Text
                sParagraph2 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(2).Text
                sParagraph3 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(3).Text
                sParagraph4 = oSlide.Shapes(2).TextFrame.TextRange.Paragraphs(4).Text
                ' Unlike the other checks, this comparison keeps each paragraph's own carriage
                ' returns and only ignores case, so the selection text must match title, break,
                ' the four paragraphs and a final break character for character.
                If (sTitle & vbCr & sParagraph1 & sParagraph2 & sParagraph3 & sParagraph4 & vbCr).ToLower <> oTextRange.Text.ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasExpandTitle2", "False")
                    Return False
                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "HasExpandTitle2", "True")
            Return True

        Catch oWAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "HasExpandTitle2")
            Throw

        Catch oEx As Exception

            Dim oWAEx As New WindowsApplicationException("Une erreur est survenue durant la fonction HasExpandTitle2", oEx)
            oWAEx.ErrorNumber = enuExceptionNumber.AU2x4214_HasExpandTitle2_Error
            Trace.TraceError("Error : " & oWAEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "HasExpandTitle2")
            Throw oWAEx

        End Try

    End Function

    '-------------------------------------------------------------------------------------
    Private Sub ReInitView(ByVal iNumSlide As Integer, ByVal bChangeView As Boolean, ByVal iViewType As Integer)

        ' Retour sur la slide d'origine
        If iNumSlide = 2 Then
            ' When the original slide is 2, the window first goes to slide 1 and then to slide 2;
            ' for any other slide only the single GotoSlide below runs.
            My.Component.ApplicationManager.Application.ActiveWindow.View.GotoSlide(iNumSlide - 1)
        End If
        My.Component.ApplicationManager.Application.ActiveWindow.View.GotoSlide(iNumSlide)

        ' Réactivation du panneau d'origine
        If bChangeView Then
            ' The first pane whose type equals the saved one is activated; when no pane matches,
            ' the outline pane stays active.
            For iPane As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                If My.Component.ApplicationManager.Application.ActiveWindow.Panes(iPane).ViewType = iViewType Then
                    My.Component.ApplicationManager.Application.ActiveWindow.Panes(iPane).Activate()
                    Exit For
                End If
            Next
        End If

    End Sub

#End Region

#Region " Structure "

    'Structure créée pour récuperer l'index du Paragraphe dans la slide
    Private Structure ParagraphCount
        ''' <summary>
        ''' In CheckParagraphs the fields are occurrence counts, and in GetIndexParagraph they are
        ''' 1-based positions in the body shape, where 0 means the text was not found.
        ''' </summary>
        Public IndexParagraph1 As Integer
        Public IndexParagraph2 As Integer
        Public IndexParagraph3 As Integer
        Public IndexParagraph4 As Integer
    End Structure

#End Region

End Class
