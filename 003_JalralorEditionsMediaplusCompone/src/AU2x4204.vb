' Runs one PowerPoint exercise unit through its lifecycle. PreInit checks that PowerPoint is
' usable, empties the template folder and saves the user's settings. Init copies the exercise file
' into the working folder and opens it, and InitComplete tags slide 3 and its master layout and
' then saves. PreTest confirms that the right presentation is open and active, Test grades the
' student's edits on slide 3, and TestComplete restores the settings and closes the files. Two
' fields carry state between phases: pioUserParameters from PreInit, used in Init and
' TestComplete, and iShapeCount from InitComplete, used by CheckLayout, so the phases must run in
' that order on one instance.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
''' <summary>
''' Définition de la classe de l'unité AU2x4204
''' </summary>
''' <remarks></remarks>
Friend Class AU2x4204
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamPresentation in Init and
    ''' to both restore calls in TestComplete; it remains Nothing if PreInit returned before
    ''' reaching that step.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Value returned by TagDesignSM in InitComplete and later given to CheckDesignSM in
    ''' CheckLayout; it stays 0 when InitComplete found no open presentation.
    ''' </summary>
    Private iShapeCount As Integer
    ''' <summary>
    ''' Référence vers paths de l'unité
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' Casts the base-class pioPaths to the PowerPoint component's Paths type so
            ' FullTemplatePath and SourceFilePath are reachable; CType throws InvalidCastException
            ' if pioPaths holds another type. Shadows hides the base property instead of
            ' overriding it, so code typed as the base class still sees the base version.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Cette routine retourne l'identifiant unique de l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Routine de pre initialisation de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        ' Each exit path, early returns and both Catch blocks included, calls FinTrace once, so
        ' the DebutTrace here is always closed.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oState As ReadyState
            'Verification si l'application est active ou installée
            oState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A non-Ok state goes back to the caller unchanged, skipping the template cleanup and
            ' every later check.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oState
            End If
            'Vider le dossier Template
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' --- Test si le user à fermer les boites de dialogues
            ' --- Si fermeture de boite de dialogue = bloquant pour le tests suivants
            ' --- Les autres tests ne sont donc pas a effectués
            oState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' The template folder has already been emptied at this point, so a failure here
            ' returns after the cleanup but before CommonTasks and the settings snapshot.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oState
            End If

            ' CommonTasks gets the process name from the resources and runs before
            ' SaveParamApplication fills pioUserParameters.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Sauvegarde des paramètres powerpoint et application de la zone de texte
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception already of type WindowsApplicationException is rethrown with a bare
            ' Throw, so its stack and ErrorNumber are kept; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which gets this phase's number from enuExceptionNumber
            ' and is logged through Trace before it is thrown.
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_PreInit_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when both checks passed and the settings were
        ' saved.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Routine 'initialisation de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oCurrentPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Try
            ' ------------
            ' 1 - Copy the file to the local user directory
            ' ------------
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Me.Paths(Me.Resources) is the working folder; PreTest and TestComplete rebuild the
            ' same folder with the same call.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' A single entry maps the resource File_SourceName_1 to File_DestinationName_1, so the
            ' copy can carry a different name from its source.
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                Me.Resources.GetStringValue("File_SourceName_1"), _
                Me.Resources.GetStringValue("File_DestinationName_1"))

            ' FileCopy reads its list from oFolderInfos.FileInfosList, so the entry must be added
            ' before the call.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' ------------
            ' active Powerpoint
            ' ------------
            My.Component.ApplicationManager.Application.Activate()

            ' The path joins the destination folder and the name used for the copy, and
            ' GetFullPath normalises it. The arguments follow Presentations.Open(FileName,
            ' ReadOnly, Untitled, WithWindow), opening the file editable, under its own name and
            ' in a window.
            oCurrentPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), _
                MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximised only when Open returned a presentation.
            If Not oCurrentPresentation Is Nothing Then
                ' Maximiser la vue
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are saved after the file is open and before FinalTasks, into
            ' the same object PreInit filled; TestComplete restores them with
            ' RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            ' ------------
            ' exec task
            ' ------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)
        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_Init_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWex
        Finally
            ' Only the local references are cleared; the presentation stays open for the later
            ' phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
            oCurrentPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Called when the initialisation is complete
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag
        Dim oCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common
        Dim oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' ------------
            ' treat the presentation
            ' ------------
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' When no presentation is open the block is skipped and iShapeCount keeps its
                ' previous value. Otherwise the work uses the application's active presentation,
                ' not a reference kept from Init.
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                My.Component.InitComplete.CommonTasks(oPresentation)
                ' Slide 3 is the slide every later phase inspects: it is shown in normal view and
                ' its shapes are tagged, and Test then searches that slide for tagged shapes.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)
                My.Component.InitComplete.TagShapes(oPresentation, 3, False)
                ' The count is stored so that CheckLayout can pass the same value to CheckDesignSM
                ' after the student has worked.
                iShapeCount = oTag.TagDesignSM(oPresentation, 0)
                ' The master layout is found by the name of slide 3's layout and then tagged;
                ' CheckLayout finds it again by the same name and tests that tag.
                oCustomlayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)
                oTag.TagSlideMasterLayout(oCustomlayout)
                ' ExecuteMso runs the ribbon's FileSave command, so the saved working file
                ' includes the tags just set.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' This message is the same text Init uses; only ErrorNumber tells the two phases
            ' apart.
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_InitComplete_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWex
        Finally
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Routine 'initialisation de l'UA
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oState As ReadyState
            ' Each check returns a ReadyState, and the first non-Ok one is returned unchanged
            ' while the rest are skipped, so their order decides which problem is reported.
            oState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Here Activate is called on ApplicationManager itself, whereas Init calls it on
            ' ApplicationManager.Application.
            My.Component.ApplicationManager.Activate()

            ' ------------
            ' verify that the working presentation is opened
            ' ------------
            oState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation fills oPresentation by reference from the same working path Init
            ' opened, and every check below depends on that reference.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If
            ' ------------
            ' verify if the presentation is active
            ' ------------
            oState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' SlidesOk is called with the value 5 and runs only after the tag check has passed.
            oState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' The theme checked is the one on the presentation's SlideMaster, not a theme read
            ' from slide 3.
            oState = My.Component.PreTest.isUrbainTheme(Me.Resources, oPresentation.SlideMaster.Theme)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_PreTest_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWex
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when all six checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Routine principale
    ''' </summary>
    ''' <param name="result">objet result</param>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Points a tester :  "Raw text" + Heading + Style liste + Capitales + Gras 
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' The flag is used twice: first it records whether all paragraphs share one size, then
        ' whether the first four characters of the found word share one size.
        Dim bFontSize As Boolean = True
        Dim oCommon As New Tools.Common
        ' Holds the word index returned by GetTextPosition, which is later used with
        ' TextRange.Words.
        Dim iPosition As Integer
        Dim oCustomLayout As CustomLayout = Nothing
        Dim oPresentation As Presentation = Nothing
        Dim iTagShapeState, iCalqShapeState As Tag.ShapeState
        Dim oTag As New Tag
        Dim oRange As TextRange = Nothing
        Dim iIndice As Integer
        Dim iTaille As Single

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' ------------
        ' init
        ' ------------
        result = New Result
        ' result is replaced before any check, so every return hands back a fresh Result holding
        ' only the score and message set below.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' ------------
            ' check the shapes
            ' ------------
            iTagShapeState = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR1", False)
            iCalqShapeState = oTag.CheckPresentationShape(oPresentation, 3, "JALRALOR2", False)
            ' A missing tagged shape ends the test with response D before any other check,
            ' since the steps below read the JALRALOR2 shape by its index.
            If (iTagShapeState.LessShape = True) Or (iCalqShapeState.LessShape = True) Then
                ' Each failing branch returns an Ok ReadyState with score 0: the ReadyState
                ' reports that the test ran, while the grade and the response text go in result.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ------------
            ' check the CustomLayout
            ' ------------
            If Not CheckLayout(oPresentation, oTag, oCommon, oCustomLayout) Then
                ' A False from any step of CheckLayout gives response G; that function also
                ' returns the master layout through oCustomLayout.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ------------
            ' check the IndentLevel
            ' ------------
            If Not CheckIndentLevel(oPresentation) Then
                ' CheckIndentLevel reads slide 3's second shape by position, not through the
                ' tagged shape index used for the text checks.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ------------
            ' check the text
            ' ------------
            oRange = oPresentation.Slides(3).Shapes(iCalqShapeState.ShapeIndex).TextFrame.TextRange
            ' FindText's return is compared with 1, and any value above 1 gives response E before
            ' the bullet and size checks run.
            If oCommon.FindText(oRange, Me.Resources.GetStringValue("Var_WordToFind"), False) > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ------------
            ' check the bullet
            ' ------------
            iPosition = oCommon.GetTextPosition(oRange, Me.Resources.GetStringValue("Var_WordToFind"), 1)
            ' A position of 0 gives response A; any other value is used as a Words index in the
            ' size checks below.
            If iPosition = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ------------
            ' check the FontSize
            ' ------------
            For iIndice = 1 To oRange.Paragraphs.Count - 1
                ' Neighbouring paragraphs are compared pair by pair, stopping at the first
                ' difference. Sizes 28, 28, 20 differ at the second pair and set the flag False;
                ' sizes 28, 28, 28 leave it True, and so does a single paragraph, because the loop
                ' then never runs.
                If oRange.Paragraphs(iIndice).Font.Size <> oRange.Paragraphs(iIndice + 1).Font.Size Then
                    bFontSize = False
                    Exit For
                End If
            Next

            ' When all paragraphs have one size the result is response F, and the word checks are
            ' skipped.
            If bFontSize = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reset before the flag is reused for the character comparison.
            bFontSize = True

            ' The first character of the found word sets the reference size, and characters 2 to 4
            ' are compared with it, so only the first four characters count. Sizes 20, 20, 14, 14
            ' stop the loop at character 3 with the flag False.
            iTaille = oRange.Words(iPosition).Characters(1, 1).Font.Size

            For iIndice = 2 To 4
                If oRange.Words(iPosition).Characters(iIndice, 1).Font.Size <> iTaille Then
                    bFontSize = False
                    Exit For
                End If
            Next

            ' Response B needs both a uniform prefix and a word size equal to Var_StartSize. CInt
            ' converts the resource text, and a text that cannot be converted raises an exception
            ' that is wrapped as a Test error. With Var_StartSize 20 and the word at 20
            ' throughout, the result is B.
            If oRange.Words(iPosition).Font.Size = CInt(Me.Resources.GetStringValue("Var_StartSize")) And bFontSize = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The flag is False here only when the first four characters differ in size, which
            ' gives response C.
            If bFontSize = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ------------
            ' end of test
            ' ------------
            result.Score = 100
            ' A score of 100 needs paragraph sizes that differ, a found word whose first four
            ' characters share one size, and a word size other than Var_StartSize.
            result.Message = Me.Resources.HtmlWellDone

        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_Test_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWex
        Finally
            ' Finally runs on every exit, including the early Returns inside the Try, so the local
            ' COM references are always cleared.
            oPresentation = Nothing
            oTag = Nothing
            oCommon = Nothing
            oCustomLayout = Nothing
            iTagShapeState = Nothing
            iCalqShapeState = Nothing
            oRange = Nothing
        End Try
        ' The "Ok" argument marks in the trace that every check passed.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Called before the student jump to next steps
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oState As ReadyState

            ' CommonTasks decides whether closing goes ahead, and a non-Ok result is handled
            ' before any settings are restored.
            oState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On None, the working folders are closed before returning; any other non-Ok
                ' state returns with the files left open. If closing fails, its state replaces
                ' the original one.
                If oState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseState As ReadyState
                    oCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' restorer le parametre de la présentations
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            ' Working file 1 is closed after its presentation settings were restored; the result
            ' of this close is not checked, unlike the one from CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' close the other files
            oState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips restoring the application settings and closing the files in
            ' the Jalralor folders.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' restorer les parametres de l'application 
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' ------------
            ' close the files
            ' ------------
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This close covers both the working folder and the template folder, and
            ' QuitAppForHiddenPresentation runs only when it returns Ok.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' Quitter powerpoint safe
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_TestComplete_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

    ' CheckLayout
    ''' <summary>
    ''' Check Layout
    ''' </summary>
    ''' <param name="oPresentation"></param>
    ''' <param name="oTag"></param>
    ''' <param name="oCommon"></param>
    ''' <param name="oCustomLayout"></param>
    ''' <returns>boolean True or False</returns>
    ''' <remarks></remarks>
    Private Function CheckLayout(ByVal oPresentation As Presentation, ByVal oTag As Tag, ByVal oCommon As Tools.Common, ByRef oCustomLayout As CustomLayout) As Boolean
        ' Returns False at the first failed check. The checks run in this order: the design is
        ' compared against iShapeCount, the tag of slide 3's master layout is tested, and then
        ' both that layout's second shape and the master body text style must have exactly 5
        ' paragraphs, with paragraph 2 at 26 points.
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            ' ------------
            ' check the DesignSM
            ' ------------
            If oTag.CheckDesignSM(oPresentation, iShapeCount, 0).SlideMasterOk = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' ------------
            ' check the CustomLayout
            ' ------------
            oCustomLayout = oCommon.GetMasterCustomLayout(oPresentation.Slides(3).CustomLayout.Name, oPresentation)
            ' oCustomLayout is ByRef, so the caller's variable receives the layout found here even
            ' when a later check returns False.
            If oTag.CheckPresentationSlideMasterLayout(oCustomLayout) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' VB's Or evaluates both operands, so the layout shape and the body style are both
            ' read every time; a layout without a second shape raises an exception that is wrapped
            ' as a CheckLayout error.
            If ((oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs.Count <> 5) Or (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs.Count <> 5)) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' Both sources must have paragraph 2 at exactly 26; a layout at 26 with the master
            ' body style at 24 returns False.
            If ((oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).Font.Size <> 26) Or (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).Font.Size <> 26)) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True
            '--------------
            ' Exception
            '--------------
        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            ' This message names the function rather than the class, unlike the messages in the
            ' lifecycle methods.
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_CheckLayout_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw oWex
        End Try
    End Function

    'CheckIndentLevel
    ''' <summary>
    ''' Check Indent Level
    ''' </summary>
    ''' <param name="oPresentation"></param>
    ''' <returns>boolean True or False</returns>
    ''' <remarks></remarks>
    Private Function CheckIndentLevel(ByVal oPresentation As Presentation) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckIndentLevel")
        Try
            ' The exact count of 9 is checked first, so paragraph indices 1 to 9 below always
            ' exist.
            If oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs.Count <> 9 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckIndentLevel", "False")
                Return False
            End If

            ' Paragraphs 1, 4 and 8 must be at level 1 and the other six at level 2, which gives
            ' three first-level items with 2, 3 and 1 sub-items.
            If (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(1).IndentLevel <> 1) Or (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(4).IndentLevel <> 1) Or (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(8).IndentLevel <> 1) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckIndentLevel", "False")
                Return False
            End If

            ' All six second-level paragraphs are checked, and the non-short-circuit Or reads each
            ' of them even after one has failed.
            If (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(2).IndentLevel <> 2) Or (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(3).IndentLevel <> 2) Or (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(5).IndentLevel <> 2) Or _
               (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(6).IndentLevel <> 2) Or (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(7).IndentLevel <> 2) Or (oPresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(9).IndentLevel <> 2) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckIndentLevel", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckIndentLevel", "True")
            Return True
        Catch WinEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckIndentLevel")
            Throw
        Catch ex As Exception
            Dim oWex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CheckIndentLevel", ex)
            oWex.ErrorNumber = enuExceptionNumber.AU2x4204_CheckIndentLevel_Error
            Trace.TraceError("Error : " + oWex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckIndentLevel")
            Throw oWex
        End Try
    End Function

    ''' <summary>
    ''' Each method that wraps exceptions has its own distinct ErrorNumber, so a logged error
    ''' identifies which phase or helper failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4204_PreInit_Error = 2031541
        AU2x4204_Init_Error = 2031542
        AU2x4204_InitComplete_Error = 2031543
        AU2x4204_PreTest_Error = 2031544
        AU2x4204_Test_Error = 2031545
        AU2x4204_TestComplete_Error = 2031546
        AU2x4204_CheckIndentLevel_Error = 2031547
        AU2x4204_CheckLayout_Error = 2031548
    End Enum
End Class
