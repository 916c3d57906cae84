' Grades a PowerPoint exercise on slide 3 of a working copy of a source presentation, through the
' base manager's lifecycle overrides. PreInit checks the application and dialog state, empties the
' template folder and saves user parameters. Init copies the source file into the working folder
' and opens it. InitComplete tags slide 3 and the slide master and records the starting level-2
' ruler margins and paragraph indents. Test compares the edited presentation with those recorded
' values and with resource-defined ranges, so InitComplete must run first or the recorded fields
' stay at 0. TestComplete restores the saved parameters and closes and empties the working and
' template folders.
Option Explicit On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Powerpoint
Imports Microsoft.Office.Core
''' <summary>
''' Every override writes a start trace and writes an end trace on each exit path, including early
''' returns and rethrows.
''' </summary>
Friend Class AU2x4209
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables"

    ''' <summary>
    ''' Set by PreInit only after both readiness checks pass, then handed to Init and restored by
    ''' TestComplete; if PreInit returned early it keeps its previous value, or Nothing on a first
    ''' run.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Count returned by TagDesignSM in InitComplete and passed back to CheckDesignSM in
    ''' CheckLayout; it stays 0 if InitComplete found no open presentation.
    ''' </summary>
    Private iShapeCount As Integer
    ''' <summary>
    ''' The four tab fields hold the level-2 ruler margins read in InitComplete, from the master
    ''' body style and from placeholder 2 of slide 3's custom layout. IsIndentLevelModified requires
    ''' the current margins to equal them exactly.
    ''' </summary>
    Private fTabMasterLeft As Single
    Private fTabMasterFirst As Single
    Private fTabLayoutLeft As Single
    Private fTabLayoutFirst As Single
    ''' <summary>
    ''' Left indent read in InitComplete from the slide 3 body range that begins at paragraph 5.
    ''' Test fails with Html_Response_E if any of paragraphs 5 to 7 still has exactly this value.
    ''' </summary>
    Private fParagraphLeftIndent As Single

#End Region
#Region "Enumeration"

    ''' <summary>
    ''' Only the first member has an explicit value, so VB numbers the rest consecutively; adding a
    ''' member in the middle shifts every later error number. Each method's generic catch stamps its
    ''' own member on the wrapped exception.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4209_PreInit_Error = 2031632    'Valeur par défaut : 2031632
        AU2x4209_Init_Error                 'Valeur par défaut : 2031633
        AU2x4209_InitComplete_Error         'Valeur par défaut : 2031634
        AU2x4209_PreTest_Error              'Valeur par défaut : 2031635
        AU2x4209_Test_Error                 'Valeur par défaut : 2031636
        AU2x4209_TestComplete_Error         'Valeur par défaut : 2031637
        AU2x4209_CheckLayout_Error          'Valeur par défaut : 2031638
        AU2x4209_IsIndentLevelModified_Error       'Valeur par défaut : 2031639

    End Enum

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Overloads hides the base Paths by name and presents the base field pioPaths as the
    ''' PowerPoint Paths type; CType throws InvalidCastException if pioPaths holds an unrelated
    ''' type.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Methodes privees"

    'Description : Vérifie les éléments de tag des Shapes et du SlideMaster d'une présentation
    'Entrée : objet powerpoint Presentation, Customlayout
    'Sortie : True si présentation conforme, false sinon
    Private Function CheckLayout(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, ByVal oTag As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag, _
                                   ByVal oCommon As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common) As Boolean
        ' Runs its checks in a fixed order and returns False at the first failure. Along the way
        ' it assigns oCustomLayout, which is ByRef so Test can reuse the layout. If a check fails
        ' before the lookup, oCustomLayout stays Nothing, but Test then returns without using it.
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try

            ' Compares the slide master design with the shape count recorded in InitComplete; the
            ' 0 argument matches the one passed to TagDesignSM there.
            If oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' Slides(3) throws when the presentation has fewer than three slides; the generic
            ' catch wraps that as CheckLayout_Error instead of returning False.
            If oPresentation.Slides(3).Layout <> PpSlideLayout.ppLayoutObject Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If
            'pas pour celle-ci si quiz supp dans diapo
            If oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR2", False).LessShape Then
                ' Reached when the slide 3 shape check against the JALRALOR2 tag reports
                ' LessShape.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' Uses the same lookup by slide 3's layout name as InitComplete, so the tag check runs
            ' on the layout that InitComplete tagged.
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)
            'verification du TAG du layout depuis le slidemaster
            If oTag.CheckPresentationSlideMasterLayout(oCustomLayout) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            'verification du niveau 2
            If Not (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).IndentLevel = 2) Or Not (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs().Count = 5) Then
                ' Fails when paragraph 2 of layout placeholder 2 is not at indent level 2, or when
                ' the master body style does not hold exactly five paragraphs.
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with Throw so its error number and stack
            ' stay intact. Test's first catch also rethrows it unchanged, so a failure here
            ' reaches the caller as CheckLayout_Error, not Test_Error.
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw

        Catch ex As Exception
            ' Any other exception, including COM errors from missing slides or shapes, is wrapped
            ' once with this method's error number and traced before it is thrown.
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_CheckLayout_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw we
        End Try
    End Function


    'Description : Vérifie que les marges, puces et tabulations sont modifiés
    'Entrée : objet powerpoint Presentation
    'Sortie : True si toutes les marges sont modifiés, false sinon
    Private Function IsIndentLevelModified(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As Boolean
        ' Returns True only when paragraph 2 is still at level 2 in both the layout placeholder
        ' and the master body style, and all four level-2 ruler margins equal the values recorded
        ' in InitComplete. Otherwise it returns False, which Test reports as Html_Response_B.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsIndentLevelModified")
        Try

            'VERIFICATION DU NIVEAU 2 DES DIFFERENTS MODELES
            If Not (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).IndentLevel = 2) Or Not (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).IndentLevel = 2) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsIndentLevelModified", "False")
                Return False
            End If

            'verification des tablulations et marges du niveau 2
            If Not (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Ruler.Levels(2).FirstMargin = fTabMasterFirst) Or Not (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Ruler.Levels(2).LeftMargin = fTabMasterLeft) _
                Or Not (oCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).FirstMargin = fTabLayoutFirst) Or Not (oCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).LeftMargin = fTabLayoutLeft) Then
                ' The margins are compared with exact Single equality and no tolerance: a recorded
                ' master left margin of 36 passes only if the current value is exactly 36, and
                ' 36.5 returns False.
                TraceHelp.FinTrace(Me.GetType.ToString, "IsIndentLevelModified", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "IsIndentLevelModified", "True")
            Return True


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsIndentLevelModified")
            Throw

        Catch ex As Exception
            ' Wrapped with IsIndentLevelModified_Error; oCustomLayout must not be Nothing here,
            ' otherwise the Shapes access fails and ends up in this catch.
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la fonction IsIndentLevelModified", ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_IsIndentLevelModified_Error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsIndentLevelModified")
            Throw we
        End Try
    End Function

#End Region

#Region "Methodes redefinies"

    'Description : Realise les manipulations necessaires a la pre-initilisation
    'Entrée : -
    'Sortie : retourne l'état de préparation
    Public Overrides Function PreInit() As ReadyState
        ' Each readiness check returns its non-Ok state at once, which skips the remaining steps,
        ' including the folder emptying and the saving of parameters.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When this first check fails, the template folder is left untouched because emptying
            ' comes after it.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources) 'Verifie que l'application est installée
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Vide TemplateFolder
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Verifie que la boite de dialogue est fermee
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' Runs only after both checks above return Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)       'Tue les process et tue et relance le Launcher si non visible

            ' Saving happens only after the kill-and-relaunch tasks, so the parameters come from
            ' the application as it stands once those tasks finish.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources) 'Enregistre les parametres utilisateurs liés à powerpoint

        Catch we As WindowsApplicationException
            ' The exception variable here is named we while the second catch declares its own we;
            ' the two are separate locals scoped to their catch blocks.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_PreInit_Error 'Valeur par défaut : 2031632
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we
        End Try


        ' The base PreInit result becomes the final state only after every local step has
        ' succeeded.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok.
        Return MyBase.PreInit

    End Function

    'Description : Realise les manipulations necessaires a l'initialisation
    'Entrée : -
    'Sortie : retourne l'état de préparation
    Public Overrides Function Init() As ReadyState
        ' Copies the source file under its destination name, opens that copy and applies the saved
        ' parameters; nothing is verified here, and any failure surfaces as an exception.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfosTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            'Copie du fichier source dans le répertoire working
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The destination is the same working path that PreTest uses to find the presentation
            ' and that TestComplete empties.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The destination name from resources renames the copy. Init opens the file under this
            ' name, and PreTest looks it up by the same name.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)


            ' Activates the application before Open so the new window is the one that becomes
            ' ActiveWindow.
            My.Component.ApplicationManager.Application.Activate()
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            ' Maximizing is skipped if Open returned Nothing; the remaining parameter steps still
            ' run.
            If Not (oPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Powerpoint.PpWindowState.ppWindowMaximized
            End If

            ' Relies on pioUserParameters from PreInit; both calls receive the same object, so
            ' presentation and application settings are kept together.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_Init_Error 'Valeur par défaut : 2031633
            Trace.TraceError("Error : " + we.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we
        Finally
            ' Only the local references are cleared; the presentation stays open for InitComplete,
            ' which reaches it again through ActivePresentation.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosTemp = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when the copy, the open and both parameter calls completed without
        ' throwing.
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Prepares grading: tags slide 3 and the slide master, shows the ruler, records the baseline
    ''' values that CheckLayout, IsIndentLevelModified and Test later compare with, and saves the
    ''' file.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tag
        Dim oCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common
        Dim oCustomLayout As Microsoft.Office.Interop.Powerpoint.CustomLayout = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no open presentation the whole setup is skipped. The baseline fields keep their
            ' earlier values, 0 on a first run, and the base result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oPresentation)
                ' Slide 3 becomes the active slide in normal view.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)
                ' TagDesignSM returns the count that CheckLayout later gives to CheckDesignSM, so
                ' both calls must use the same 0 argument.
                My.Component.InitComplete.TagShapes(oPresentation, 3, False)
                iShapeCount = oTag.TagDesignSM(oPresentation, 0)
                ' The custom layout of slide 3 is resolved by name from the master and tagged so
                ' CheckPresentationSlideMasterLayout can recognise it in Test.
                oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)
                oTag.TagSlideMasterLayout(oCustomLayout)

                'création variable verif boutton règle clické
                If Not My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("ViewRulerPowerPoint") Then
                    ' ExecuteMso toggles the ruler, so it runs only when the button is not
                    ' pressed; otherwise it would hide a ruler that is already shown.
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewRulerPowerPoint")
                End If
                'récupération var des tabulations Master et Layout
                fTabMasterLeft = oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Ruler.Levels(2).LeftMargin
                ' These margins are read before any learner edit; IsIndentLevelModified fails the
                ' test later if any of them differs.
                fTabMasterFirst = oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Ruler.Levels(2).FirstMargin
                fTabLayoutLeft = oCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).LeftMargin
                fTabLayoutFirst = oCustomLayout.Shapes(2).TextFrame.Ruler.Levels(2).FirstMargin

                'variable du retrait des points 6,7,8
                fParagraphLeftIndent = oPresentation.Slides(3).Shapes(2).TextFrame2.TextRange.Paragraphs(5, -1).ParagraphFormat.LeftIndent

                ' FileSave writes the tags and current formatting into the working file before the
                ' learner starts editing.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_InitComplete_Error 'Valeur par défaut : 2031634
            Trace.TraceError("Error : " + we.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we
        Finally
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
            oCustomLayout = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    'Description : Realise les manipulations necessaires a la pre-initilisation du test utilisateur
    'Entrée : -
    'Sortie : retourne l'état de préparation
    Public Overrides Function PreTest() As ReadyState
        ' Runs readiness checks in order without changing the presentation; only Ok from every
        ' check reaches the base PreTest.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oPresentation As Microsoft.Office.Interop.Powerpoint.Presentation = Nothing

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check below returns its state at the first non-Ok result. Later checks
            ' assume the earlier ones passed.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)      'Verifie que l'application est installée et lance si besoin
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Activates the application before looking up the presentation, so the remaining
            ' checks run against the running instance.
            My.Component.ApplicationManager.Activate()   'Activation de l'application pour tester sur celle ci

            ' Builds the same full path that Init opened: the working folder combined with
            ' File_DestinationName_1.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'S'il n'y a pas de document en cours affichage du message
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' TagOk runs after the active-presentation check so the tag lookup has a presentation
            ' to inspect.
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_PreTest_Error 'Valeur par défaut : 2031635
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we
        Finally
            ' Only the local reference is cleared; the presentation stays open for Test, which
            ' reads ActivePresentation again.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function


    ''' <summary>
    ''' Grades the presentation in a fixed order of rules. The result object is always recreated,
    ''' and the returned state is Ok for both a pass and a fail; only Score and Message tell them
    ''' apart.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common
        Dim oTag As New Tag
        Dim oCustomLayout As Microsoft.Office.Interop.Powerpoint.CustomLayout = Nothing
        Dim oTextFrame2 As Microsoft.Office.Interop.Powerpoint.TextFrame2 = Nothing
        Dim fLeftMsg As Single
        Dim fLeftMsg2 As Single
        Dim fFirstLineMsg As Single
        Dim fFirstLineMsg2 As Single
        Dim bToVerif As Boolean = False


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Each failed rule sets Score to 0 and returns Ok at once, so the message names
        ' only the earliest failing rule. Grading failures are never thrown.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try, so an exception from this property is neither wrapped as Test_Error
        ' nor followed by an end trace.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' The region's metric flag selects the Cm or the Pouce resource keys. Each string
            ' passes through convertDecimalSeparator before CSng, which parses according to the
            ' current culture.
            If Globalization.RegionInfo.CurrentRegion.IsMetric Then
                fLeftMsg = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_LeftIndent_Cm1")))
                fFirstLineMsg = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_FirstIndent_Cm1")))
                fLeftMsg2 = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_LeftIndent_Cm2")))
                fFirstLineMsg2 = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_FirstIndent_Cm2")))
            Else
                fLeftMsg = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_LeftIndent_Pouce1")))
                fFirstLineMsg = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_FirstIndent_Pouce1")))
                fLeftMsg2 = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_LeftIndent_Pouce2")))
                fFirstLineMsg2 = CSng(oCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_FirstIndent_Pouce2")))
            End If

            'verifie le masque et la disposition de la diapositive 3
            If (CheckLayout(oPresentation, oCustomLayout, oTag, oCommon)) = False Then
                ' CheckLayout has filled oCustomLayout by the time it returns True, so the later
                ' rules can use the layout without another lookup.
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'verifie que les niveaux d'indentation ont été modifiés
            If Not IsIndentLevelModified(oPresentation, oCustomLayout) Then
                ' Html_Response_B means a level-2 ruler margin or paragraph level no longer
                ' matches what InitComplete recorded.
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'verifie que les puces sont affichées au niveau 2
            If oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Bullet.Visible = MsoTriState.msoFalse Or oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Bullet.Visible = MsoTriState.msoFalse Then
                ' Only an explicit msoFalse fails this rule; any other tri-state value of
                ' Bullet.Visible is accepted.
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'verifie qu'il y a bien 9 puces dans la diapositive 3
            If oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count() <> 9 Then
                ' Requires exactly nine paragraphs and reuses message A. This count also keeps the
                ' Paragraphs(i) reads in the loop below, for i from 1 to 9, inside range.
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'verifie que les puces 6,7,8 sont au niveau 2
            If Not (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(5).IndentLevel = 2) Or Not (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(6).IndentLevel = 2) Or Not (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(7).IndentLevel = 2) Then
                ' Paragraphs 5, 6 and 7 must all be at indent level 2; a single one at another
                ' level gives Html_Response_F.
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            ' TextFrame2 is used from here on because LeftIndent and FirstLineIndent are read from
            ' its ParagraphFormat.
            oTextFrame2 = oPresentation.Slides(3).Shapes(2).TextFrame2

            'vérification que le retrait des points 6,7,8 a été modifié
            If oTextFrame2.TextRange.Paragraphs(5).ParagraphFormat.LeftIndent = fParagraphLeftIndent Or oTextFrame2.TextRange.Paragraphs(6).ParagraphFormat.LeftIndent = fParagraphLeftIndent Or oTextFrame2.TextRange.Paragraphs(7).ParagraphFormat.LeftIndent = fParagraphLeftIndent Then
                ' Any of paragraphs 5 to 7 whose left indent still equals the baseline exactly
                ' fails with E, even if the other two were changed.
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Each left indent, rounded to 3 decimals, must lie in the inclusive range fLeftMsg to
            ' fLeftMsg2. With bounds 1 and 1.5, a value of 1.2004 rounds to 1.2 and passes, while
            ' 1.6 fails with E.
            If Math.Round(oTextFrame2.TextRange.Paragraphs(5).ParagraphFormat.LeftIndent, 3) < fLeftMsg Or Math.Round(oTextFrame2.TextRange.Paragraphs(5).ParagraphFormat.LeftIndent, 3) > fLeftMsg2 Or Math.Round(oTextFrame2.TextRange.Paragraphs(6).ParagraphFormat.LeftIndent, 3) < fLeftMsg Or Math.Round(oTextFrame2.TextRange.Paragraphs(6).ParagraphFormat.LeftIndent, 3) > fLeftMsg2 Or _
            Math.Round(oTextFrame2.TextRange.Paragraphs(7).ParagraphFormat.LeftIndent, 3) < fLeftMsg Or Math.Round(oTextFrame2.TextRange.Paragraphs(7).ParagraphFormat.LeftIndent, 3) > fLeftMsg2 Then
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Here the bounds are swapped: fFirstLineMsg2 is the lower and fFirstLineMsg the upper
            ' limit, with rounding to 5 decimals. With fFirstLineMsg2 = -1 and fFirstLineMsg = 0,
            ' a value of -0.5 passes and 0.2 fails with G.
            If Math.Round(oTextFrame2.TextRange.Paragraphs(5).ParagraphFormat.FirstLineIndent, 5) < fFirstLineMsg2 Or Math.Round(oTextFrame2.TextRange.Paragraphs(5).ParagraphFormat.FirstLineIndent, 5) > fFirstLineMsg Or Math.Round(oTextFrame2.TextRange.Paragraphs(6).ParagraphFormat.FirstLineIndent, 5) < fFirstLineMsg2 Or Math.Round(oTextFrame2.TextRange.Paragraphs(6).ParagraphFormat.FirstLineIndent, 5) > fFirstLineMsg Or _
            Math.Round(oTextFrame2.TextRange.Paragraphs(7).ParagraphFormat.FirstLineIndent, 5) < fFirstLineMsg2 Or Math.Round(oTextFrame2.TextRange.Paragraphs(7).ParagraphFormat.FirstLineIndent, 5) > fFirstLineMsg Then
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            'verifie que le retrait autre que des points 6,7,8 n'a pas été modifié
            For i As Integer = 1 To 9

                ' Only paragraphs 1 to 4, 8 and 9 are checked. The first one whose rounded left
                ' indent falls inside the target range sets the flag and ends the loop; for
                ' example, paragraph 8 moved to 1.2 with bounds 1 and 1.5 gives H.
                If (i < 5 Or i > 7) Then
                    If Math.Round(oTextFrame2.TextRange.Paragraphs(i).ParagraphFormat.LeftIndent, 3) >= fLeftMsg And Math.Round(oTextFrame2.TextRange.Paragraphs(i).ParagraphFormat.LeftIndent, 3) <= fLeftMsg2 Then
                        bToVerif = True
                        Exit For
                    End If
                End If
            Next i

            If bToVerif Then
                result.Score = 0
                result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when every rule passed, so a full score is given with the resource's
            ' well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_Test_Error 'Valeur par défaut : 2031636
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' Comes from any COM or parsing failure inside the Try, such as a resource string CSng
            ' cannot convert.
            Throw we
        Finally
            oPresentation = Nothing
            oCommon = Nothing
            oTag = Nothing
            oCustomLayout = Nothing
            oTextFrame2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The same Ok state follows a full score; failures returned Ok earlier, so this value
        ' alone does not tell pass from fail.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState
        ' Cleans up in a fixed order and returns the first non-Ok state; every close step that
        ' reports a state is checked before the next one runs.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When CommonTasks is not Ok, none of the saved parameters are restored.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' On Halt, the working and template folders are still closed and emptied
                ' before returning. Any other non-Ok state returns with no cleanup.
                If oReadyState.ReadyState = ReadyState.enuReadyState.None Then
                    'Ferme et supprime les fichiers dans Working et TemplateFolder
                    Dim oReadyStateClose As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    ' If closing the folders fails, that close state is returned in place of the
                    ' CommonTasks state.
                    oReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyStateClose.ReadyState <> ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            ' Presentation-level parameters are restored while the working file is still open,
            ' before CloseWorkingFile.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)          'Restaurer les paramètres utilisateurs liés à la présentation

            ' The 1 is passed as given, alongside the resources, to close the working file.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)                       'Fermer le fichier Working
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)             'Fermer les fichiers sauf le fichier Working
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Application-level parameters are restored only after the other files have closed
            ' successfully.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)           'Restaurer les paramètres utilisateurs
            ' The same working and template paths that PreInit and Init used are closed and
            ' emptied.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)  'Ferme et supprime les fichiers dans Working et TemplateFolder
            If oReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Runs last, after every file is closed and the folders are emptied.
            My.Component.TestComplete.QuitAppForHiddenPresentation()                       'Quitter l'application si Presentation cachée

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = enuExceptionNumber.AU2x4209_TestComplete_Error 'Valeur par défaut : 2031637
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only when every cleanup step reported Ok.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
