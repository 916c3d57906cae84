' Grades one PowerPoint exercise through the Manager lifecycle, with each phase overridden in
' turn. PreInit checks the environment, empties the FullTemplatePath folder and saves PowerPoint's
' settings. Init copies the exercise file and opens the copy. InitComplete tags slide 2, the
' master and a layout, and records level-2 ruler margins. PreTest checks that the copy can be
' found, is active, is tagged and has 5 slides; Test then scores the learner's tab stop on slide
' 2, and TestComplete restores settings and closes files. The phases share state through instance
' fields, so they must run in that order on the same object: pioUserParameters from PreInit is
' reused by Init and TestComplete, and the values recorded in InitComplete are what CheckLayout
' and Test compare against.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports PpInterop = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Each phase override returns early with the first non-Ok state a helper gives and otherwise ends
''' by returning the base implementation's state. An exception that is already a
''' WindowsApplicationException is rethrown unchanged. Any other exception is wrapped in one that
''' carries the matching enuExceptionNumber member. DebutTrace is paired with FinTrace on the early
''' returns, the rethrows and the normal end.
''' </summary>
Friend Class AU2x4210
    Inherits AssignedUnit.Manager
    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException. Each catch that wraps a
    ''' foreign exception assigns the member named after its own method.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        AU2x4210_PreInit_Error = 2031640
        AU2x4210_Init_Error = 2031641
        AU2x4210_InitComplete_Error = 2031642
        AU2x4210_PreTest_Error = 2031643
        AU2x4210_Test_Error = 2031644
        AU2x4210_TestComplete_Error = 2031645
        AU2x4210_CheckLayout_Error = 2031646
        AU2x4210_GetText_Error = 2031647

    End Enum

#Region "Property"

#Region "Private member"
    ''' <summary>
    ''' Captured in PreInit before the exercise changes anything. Init and TestComplete hand this
    ''' same object back to the helpers that save and restore presentation and application
    ''' parameters, so it has to live on this instance between phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Set from TagDesignSM in InitComplete and passed to CheckDesignSM in CheckLayout as the
    ''' reference for the master check. It stays 0 on a fresh instance if InitComplete found no open
    ''' presentation.
    ''' </summary>
    Private iShapeCount As Integer

    'Point d'insertion pour les tabs du masque
    Private fTabMasterLeft As Single
    ''' <summary>
    ''' Paired with fTabMasterLeft: both are read once in InitComplete from level 2 of the master's
    ''' body text style. CheckLayout fails as soon as either differs, so the learner must leave the
    ''' master's level-2 indents as they were.
    ''' </summary>
    Private fTabMasterFirst As Single

    'Point d'insertion pour les tabs du layout
    Private fTabLayoutLeft As Single
    ''' <summary>
    ''' Level-2 margins of shape 2 on the layout, read in InitComplete. CheckLayout compares the
    ''' layout against them. Test also requires the learner's text frame on slide 2 to carry exactly
    ''' these two values at level 2.
    ''' </summary>
    Private fTabLayoutFirst As Single
#End Region

#Region "Manager "
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
#End Region

#End Region

#Region "URI"

#Region "Manager"
    ''' <summary>
    ''' Shadows hides the inherited member by name, so this accessor is reached only through a
    ''' reference typed as AU2x4210. It reads and writes the pioPaths field directly.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region


#End Region

#Region "Método tipo :"

    '-------------------------------------------------------------------------
    'Nom : PreInit
    'Description : Pré-Initialisation de l'application
    'Sub-Class : Manager
    '-------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order matters. The installation check runs first, and the FullTemplatePath folder is
        ' emptied only once that check passes. PowerPoint's parameters are saved last, after
        ' CommonTasks has closed files open in the working folders.
        Try

            'Test si l'application est installée
            PreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' PreInit already holds the non-Ok state, so Exit Function returns it as the result
            ' without calling the base PreInit.
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If


            'On efface le répertoire de l'apprenant
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Test si la fenêtre est ouverte
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' By this point the FullTemplatePath folder has already been emptied, so a failing
            ' dialog check still leaves it empty.
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If


            'Ferme les fichiers actif dans les répertoires AUTEUR, GROUPE et APPRENANT
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde les paramètres de PowerPoint
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch pioExcept As WindowsApplicationException

            ' Exceptions of the application's own type pass up unchanged and keep their original
            ' error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the inner exception preserved, tagged with the
            ' PreInit number, logged through Trace and thrown.
            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_PreInit_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw piEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check above returned Ok; the state returned is whatever the base
        ' PreInit gives.
        Return MyBase.PreInit()

    End Function

    '-------------------------------------------------------------------------
    'Nom : Init
    'Description : Initialisation de l'application
    'Sub-Class : Manager
    '-------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Fichier source
        Dim pioFolderInfos As FolderInfos
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfosTemp As FolderInfos
        'Présentation
        Dim pioPresentationSource As PpInterop.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")


        ' Init copies the exercise file, opens the copy and maximizes its window; the maximize is
        ' skipped if Open returned Nothing. Presentations.Open is called with ReadOnly and
        ' Untitled off and WithWindow on, so the copy opens editable, under its own file name, in
        ' a visible window. Parameters are then saved and FinalTasks runs.
        Try

            'Instanciation de la classe FolderInfos
            pioFolderInfos = New FolderInfos
            'Et de la classe FileInfos
            'Nous allons copier le document au départ de la source
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is Paths indexed by Resources. PreTest and TestComplete use the same
            ' expression, so the copy lands where those phases look for it.
            pioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The single FileInfos pairs the source name with the destination name from resources,
            ' so the copy may be renamed. File_DestinationName_1 is read again to build the path
            ' that is opened.
            pioFileInfos = New FileInfos(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            'Ajout du fichier à copier dans la liste des fichiers à copier      
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            'Copie du fichier du dossier source au dossier de destination
            FileSystem.FileCopy(pioFolderInfos)

            'Active l'application
            My.Component.ApplicationManager.Application.Activate()
            'Ouvre la présentation
            pioPresentationSource = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), _
                MsoTriState.msoFalse, _
                MsoTriState.msoFalse, _
                MsoTriState.msoTrue)

            'Agrandit la fenêtre de la présentation
            If pioPresentationSource IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpInterop.PpWindowState.ppWindowMaximized

            'Sauvegarde les paramètres Application
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Tâches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch pioExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_Init_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw piEx

        Finally

            ' Clearing the locals only drops the .NET references to the COM objects; the
            ' presentation itself stays open in PowerPoint for the learner.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfosTemp = Nothing
            pioPresentationSource = Nothing

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    '-------------------------------------------------------------------------
    'Nom : InitComplete
    'Description : Fin de l'initialisation de l'application
    'Sub-Class : Manager
    '-------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Présentation
        Dim pioPresentation As PpInterop.Presentation = Nothing
        Dim pioTag As New Tools.Tag
        Dim pioCommon As New Tools.Common
        Dim pioCustomLayout As PpInterop.CustomLayout = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Every step runs only if PowerPoint has at least one open presentation; otherwise no
        ' field is set and each keeps its previous value. The steps are: show slide 2 in normal
        ' view, tag the shapes of slide 2, tag the master, then find and tag the master layout
        ' named after the layout of slide 3. ExecuteMso toggles the ruler, so it runs only when
        ' GetPressedMso reports the ruler as off. The final FileSave writes the changes made here
        ' to the copy.
        Try

            'Teste si le nombre de présentation est superieur à zero
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Attribue la présentation courante
                pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                'Opérations communes à tous les InitComplete
                My.Component.InitComplete.CommonTasks(pioPresentation)

                'Active la diapositive en mode normal
                My.Component.InitComplete.ActiveSlide(PpInterop.PpViewType.ppViewNormal, 2, True)

                'Tag des shapes sur la diapositive
                My.Component.InitComplete.TagShapes(pioPresentation, 2, False)


                'Tag du masque
                'Récupération du tag de la Shape avec le template By Pass (overRideslide = false)
                iShapeCount = pioTag.TagDesignSM(pioPresentation, 0)

                'Nous allons récupérer le layout correspondant sur le masque
                pioCustomLayout = pioCommon.GetMasterCustomLayout(pioPresentation.Slides.Item(3).CustomLayout.Name, pioPresentation)

                'Tag du layout
                pioTag.TagSlideMasterLayout(pioCustomLayout)

                'Position des tab du masque (layout par défault)
                fTabMasterLeft = pioPresentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).Ruler.Levels(2).LeftMargin
                ' Level 2 of the ruler is the second indent level, the same level Test later
                ' requires paragraph 3 of the learner's text to use.
                fTabMasterFirst = pioPresentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).Ruler.Levels(2).FirstMargin

                'Position des tab du layout
                fTabLayoutLeft = pioCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).LeftMargin
                ' Shapes(2) of that layout is the same index CheckLayout and Test use when they
                ' read the layout's text.
                fTabLayoutFirst = pioCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).FirstMargin

                'Affichage de la règle
                If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") = False Then My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")

                'Sauvegarde du document
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch pioExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_InitComplete_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw piEx

        Finally

            pioPresentation = Nothing
            pioTag = Nothing
            pioCommon = Nothing
            pioCustomLayout = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '-------------------------------------------------------------------------
    'Nom : PreTest
    'Description : Pré-test de l'application
    'Sub-Class : Manager
    '-------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Présentation à tester
        Dim pioPresentationATester As PpInterop.Presentation = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Checks run in a fixed order, and the first non-Ok state becomes the result. The order
        ' is: the common checks, then the copy at Paths(Resources) plus File_DestinationName_1
        ' must be obtainable, active and correctly tagged. Finally its slide count is checked
        ' against 5.
        Try

            ' Opérations communes à toutes les preTest
            PreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Test si on peut obtenir la présentation
            PreTest = My.Component.PreTest.GetPresentation(Me.Resources, pioPresentationATester, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' IsPresentationActive, TagOk and SlidesOk all receive the same variable that is
            ' passed to GetPresentation here.
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Test si la présentation est active
            PreTest = My.Component.PreTest.IsPresentationActive(Me.Resources, pioPresentationATester)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Si tag parfait, le sujet est calcule '
            PreTest = My.Component.PreTest.TagOk(Me.Resources, pioPresentationATester)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Teste si le nombre de diapositives est correct
            PreTest = My.Component.PreTest.SlidesOk(Me.Resources, pioPresentationATester, 5)
            If PreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch pioExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_PreTest_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw piEx

        Finally

            ' Only the local reference is dropped. Test does not reuse it; it reads
            ' ActivePresentation itself.
            pioPresentationATester = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    '-------------------------------------------------------------------------
    'Nom : Test
    'Description : Test
    'Sub-Class : Manager
    '-------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        'Présentation à tester
        Dim pioPresentationATester As PpInterop.Presentation = Nothing
        Dim pioCommon As New Tools.Common
        ' Tabstop1 and Tabstop2 are the inclusive lower and upper bounds for the position of the
        ' one tab stop required on paragraph 3.
        Dim Tabstop1 As Single
        Dim Tabstop2 As Single
        Dim pioCustomLayout As PpInterop.CustomLayout = Nothing
        ' Filled only near the end of Test, when the JALRALOR1 shape on slide 2 is looked up.
        Dim poShapeStateJALRALOR1 As New Tag.ShapeState
        ' Filled by CheckLayout through its ByRef parameter. Its ShapeIndex locates the learner's
        ' text frame on slide 2.
        Dim poShapeStateJALRALOR2 As New Tag.ShapeState
        Dim pioTextFrame As PpInterop.TextFrame2 = Nothing
        Dim pioTag As New Tag
        Dim i As Integer
        ' Set by the loop that scans every paragraph except 3 for tab stops.
        Dim bTabstop As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before anything else. Every graded outcome sets Score to 0 or 100
        ' plus a message and still returns an Ok state, because a wrong answer is a grading result
        ' and not an error.
        result = New AssignedUnit.Result
        ' ActivePresentation is read outside Try. A failure here propagates without being wrapped
        ' as a Test error and without FinTrace being called.
        pioPresentationATester = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' The bounds come from the centimetre or the inch resource strings, depending on
            ' whether the current region is metric. convertDecimalSeparator turns each string into
            ' the Single compared against the tab position.
            If System.Globalization.RegionInfo.CurrentRegion.IsMetric Then
                Tabstop1 = pioCommon.convertDecimalSeparator(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TabstopPosition_Cm1"))
                Tabstop2 = pioCommon.convertDecimalSeparator(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TabstopPosition_Cm2"))
            Else
                Tabstop1 = pioCommon.convertDecimalSeparator(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TabstopPosition_Pouce1"))
                Tabstop2 = pioCommon.convertDecimalSeparator(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TabstopPosition_Pouce2"))
            End If

            ' Everything after this point relies on the layout and the JALRALOR2 state that
            ' CheckLayout fills.
            If CheckLayout(pioPresentationATester, pioCustomLayout, pioTag, pioCommon, poShapeStateJALRALOR2) = False Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A tab stop on any paragraph of the layout's shape 2 gives response E, before the
            ' slide text is examined at all.
            For i = 1 To pioCustomLayout.Shapes(2).TextFrame2.TextRange.Paragraphs.Count
                If pioCustomLayout.Shapes(2).TextFrame2.TextRange.Paragraphs(i).ParagraphFormat.TabStops.Count > 0 Then
                    result.Score = 0
                    result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' ShapeIndex comes from the JALRALOR2 state filled by CheckLayout, which has already
            ' rejected the case where that shape is missing.
            pioTextFrame = pioPresentationATester.Slides(2).Shapes.Item(poShapeStateJALRALOR2.ShapeIndex).TextFrame2

            ' The text must have exactly 4 paragraphs. This also keeps the Paragraphs(3) accesses
            ' below in range.
            If pioTextFrame.TextRange.Paragraphs.Count <> 4 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Paragraph 3 must sit at indent level 2. The level-2 ruler margins recorded in
            ' InitComplete apply to this level.
            If pioTextFrame.TextRange.Paragraphs(3).ParagraphFormat.IndentLevel <> 2 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Not binds to each comparison here, so the check fails if either the first-line or
            ' the left margin of level 2 differs from the layout's recorded value. Changed margins
            ' give the same response F as a wrong indent level.
            If Not pioTextFrame.Ruler.Levels.Item(2).FirstMargin = fTabLayoutFirst Or Not pioTextFrame.Ruler.Levels.Item(2).LeftMargin = fTabLayoutLeft Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Tab stops are counted in two steps: none gives B and more than one gives D. From
            ' there on paragraph 3 has exactly one tab stop, and TabStops.Item(1) below is that
            ' one.
            If pioTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Count = 0 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If pioTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Count > 1 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The loop skips paragraph 3 and stops at the first other paragraph that has a tab
            ' stop. With 4 paragraphs it looks at 1, 2 and 4; for example, a tab stop only on
            ' paragraph 4 sets bTabstop on the last pass.
            For i = 1 To pioTextFrame.TextRange.Paragraphs.Count
                If i <> 3 Then
                    If pioTextFrame.TextRange.Paragraphs(i).ParagraphFormat.TabStops.Count <> 0 Then
                        bTabstop = True
                        Exit For
                    End If
                End If
            Next

            If bTabstop Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' JALRALOR1 is looked up only after all checks on the JALRALOR2 text. A missing
            ' JALRALOR1 shape is reported as A, like the other structural failures.
            poShapeStateJALRALOR1 = pioTag.CheckPresentationShape(pioPresentationATester, 2, "JALRALOR1", False)
            If poShapeStateJALRALOR1.LessShape = True Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The JALRALOR1 shape on slide 2 must have no ruler tab stops either, and failing that
            ' also gives response I.
            If pioPresentationATester.Slides(2).Shapes.Item(poShapeStateJALRALOR1.ShapeIndex).TextFrame.Ruler.TabStops.Count <> 0 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The single tab stop must be a left tab; any other alignment gives response C.
            If pioTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Type <> MsoTabStopType.msoTabStopLeft Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The position must lie in the closed range from Tabstop1 to Tabstop2. For bounds of 2
            ' and 3, a tab at 2 or at 3 passes, while 1.9 or 3.1 gives response G.
            If pioTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Position < Tabstop1 Or _
                        pioTextFrame.TextRange.Paragraphs(3).ParagraphFormat.TabStops.Item(1).Position > Tabstop2 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The paragraph's text is lowercased before the search but GetText's result is not, so
            ' an uppercase letter in the resource text can never be found. IndexOf returning -1
            ' gives response H.
            If pioTextFrame.TextRange.Paragraphs(3).Text.ToLower.IndexOf(Me.GetText) = -1 Then
                result.Score = 0
                result.Message = CType(Me.Resources, V1.ResourceManager).GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'GOODE
            result.Score = 100
            ' Only reached when no check above returned early.
            result.Message = Me.Resources.HtmlWellDone

        Catch pioExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_Test_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw piEx

        Finally

            pioPresentationATester = Nothing
            pioCommon = Nothing
            pioTag = Nothing
            pioCustomLayout = Nothing
            pioTextFrame = Nothing
            poShapeStateJALRALOR1 = Nothing
            poShapeStateJALRALOR2 = Nothing

        End Try

        ' On success the outcome lives in result; the returned state is Ok, just as it is for
        ' every wrong answer.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    '-------------------------------------------------------------------------
    'Nom : TestComplete
    'Description : Fin du test de l'application
    'Sub-Class : Manager
    '-------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The order of the restore and close calls matters. Presentation parameters are restored
        ' before CloseWorkingFile runs. Application parameters are restored only after
        ' CloseOtherFiles succeeds.
        Try

            'Opérations communes à toutes les TestComplete
            TestComplete = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On None the working folders are closed first. The closing state is returned
            ' only if it is not Ok. Otherwise the None state from CommonTasks is returned.
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If TestComplete.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim pioReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioReadyState
                    End If
                End If
                ' Any non-Ok state other than None, and a None whose folder closing succeeded, end
                ' the phase here with no parameters restored.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Restaure les paramètres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme les fichiers actifs
            TestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If other files cannot be closed, RestoreParamApplication and the folder closing
            ' below are skipped, and the state from CloseOtherFiles is returned.
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Restaure les paramètres de l'application PowerPoint
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Ferme les fichiers des groupes dans les dossiers Jalralor
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' A failure to close the files in the working folders skips
            ' QuitAppForHiddenPresentation.
            If TestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Termine l'affichage de l'application si la présentation est masquée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch pioExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_TestComplete_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw piEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Other function"
    ''' <summary>
    ''' Returns False on the first mismatch, and Test turns False into response A. oCustomLayout and
    ''' oShapeStateJALRALOR2 are ByRef outputs that Test reuses afterwards. oCustomLayout is only
    ''' set once the JALRALOR2 shape is known to be present.
    ''' </summary>
    Private Function CheckLayout(ByVal oPresentation As PpInterop.Presentation, ByRef oCustomLayout As PpInterop.CustomLayout, ByVal oTag As Tag, ByVal oCommon As Tools.Common, ByRef oShapeStateJALRALOR2 As Tag.ShapeState) As Boolean
        ' Checks run from master to layout. First come the master tags, slide 2's layout type, the
        ' presence of JALRALOR2 and the layout tags. Then the paragraph counts, indent levels and
        ' level-2 margins are checked for both the layout's shape 2 and the master body style.
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try

            'TEST concernant le master
            If oTag.CheckDesignSM(oPresentation, Me.iShapeCount, 0).SlideMasterOk = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            If oPresentation.Slides.Item(2).Layout <> PpInterop.PpSlideLayout.ppLayoutObject Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            'Test si la shape est encore présente
            oShapeStateJALRALOR2 = oTag.CheckPresentationShape(oPresentation, 2, "JALRALOR2", False)
            ' oShapeStateJALRALOR2 is assigned before this test, so the caller receives it even
            ' when the shape is missing and False is returned.
            If oShapeStateJALRALOR2.LessShape = True Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            'Mise en place du layout
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides.Item(2).CustomLayout.Name, oPresentation)

            'TEST concernant le layout
            If oTag.CheckPresentationSlideMasterLayout(oCustomLayout) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            'Test si il y a toujours 5 paragraphes dans le layout et le masque
            'manque un paragraphe de texte sur le layout = la zone d'objet a était déplacé vers le haut
            'manque un paragraphe de texte sur le mast et est dans le layout = le layout contient un Level 1 supplémentaire par rapport au masque
            If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs.Count <> 5 Or _
                        oPresentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs.Count <> 5 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2 Or _
                        oPresentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' All four level-2 margins must equal the values InitComplete recorded. The Single
            ' values are compared exactly, so any change from a recorded margin fails.
            If oPresentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).Ruler.Levels(2).FirstMargin <> fTabMasterFirst Or _
                        oPresentation.SlideMaster.TextStyles(PpInterop.PpTextStyleType.ppBodyStyle).Ruler.Levels(2).LeftMargin <> fTabMasterLeft Or _
                        oCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).FirstMargin <> fTabLayoutFirst Or _
                        oCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).LeftMargin <> fTabLayoutLeft Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True

        Catch pioExcept As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw

        Catch ex As Exception

            Dim piEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            piEx.ErrorNumber = enuExceptionNumber.AU2x4210_CheckLayout_Error
            Trace.TraceError("Error : " & piEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw piEx

        End Try

    End Function
    ''' <summary>
    ''' Builds the text paragraph 3 must contain, in this order: space, vertical tab, tab, the
    ''' previous-line resource text, then space, vertical tab, tab, the line resource text and a
    ''' carriage return. Both lines therefore start the same way after their vertical tab.
    ''' </summary>
    Private Function GetText() As String
        Dim pioStringBuilder As New System.Text.StringBuilder

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetText")

        ' Char.ToLower leaves the vertical tab as it is, so this first line start is identical to
        ' the second one.
        pioStringBuilder.Append(" "c).Append(Char.ToLower(ControlChars.VerticalTab)).Append(ControlChars.Tab)
        pioStringBuilder.Append(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TextPreviousLine"))
        pioStringBuilder.Append(" "c).Append(ControlChars.VerticalTab).Append(ControlChars.Tab)
        ' The trailing Cr means the line text must be directly followed by a carriage return in
        ' the paragraph's text for the search in Test to find it.
        pioStringBuilder.Append(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_TextLine")).Append(ControlChars.Cr)

        TraceHelp.FinTrace(Me.GetType.ToString, "GetText", "builder.ToString()")
        Return pioStringBuilder.ToString
    End Function
#End Region

End Class
