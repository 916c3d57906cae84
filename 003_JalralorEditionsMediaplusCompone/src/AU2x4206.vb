' Copies a PowerPoint presentation into a working folder and opens it for the user. After the user
' edits it, the code scores the edits to the slide master, to the custom layout that slide 3 uses,
' and to the bullets of one text shape on slide 3. The base manager runs the phases in order:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. Each override either returns a
' non-Ok ready state to stop early or ends by returning the base implementation's state. PreInit
' saves the user's application parameters into pioUserParameters, Init adds the presentation
' parameters to them, and TestComplete restores both. InitComplete records a shape count in
' ishapeCount that Test later checks against, and Test stops at the first failing check with score
' 0, giving 100 only when every check passes.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Friend Class AU2x4206
    Inherits AssignedUnit.Manager

#Region "Exception Numbers"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per method that wraps failures. Only the
    ''' first member has an explicit value and each later one counts up by one, so
    ''' AU2x4206_Init_Error is 2031586 and AU2x4206_CheckBullet_Error is 2031592.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4206_PreInit_Error = 2031585
        AU2x4206_Init_Error
        AU2x4206_InitComplete_Error
        AU2x4206_PreTest_Error
        AU2x4206_Test_Error
        AU2x4206_TestComplete_Error
        AU2x4206_CheckLayout_Error
        AU2x4206_CheckBullet_Error
    End Enum
#End Region

#Region " Fields "
    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline count returned by Tag.TagDesignSM in InitComplete and passed to Tag.CheckDesignSM
    ''' in Test. It keeps its initial 0 if InitComplete found no open presentation.
    ''' </summary>
    Private ishapeCount As Integer = 0
#End Region

#Region " Properties "
    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	: Office.V2007.Powerpoint
    ''' Class	: AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Guid.
    ''' </summary>
    ''' <value>The Version Guid.</value>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base property so the base field pioPaths can be read as Component.Paths.
            ' Its SourceFilePath, its FullTemplatePath and its default indexed value
            ' Paths(Resources), which is the folder the working copy is written to and reopened
            ' from, are used by the phases below.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' The setter writes straight into the base field, so the base manager and this class
            ' always share the same Paths object.
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methods "
    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Déclarations et initialisations obligatoires pour le hidden test (Mécanisme de pré-test)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each method opens a trace here and closes it with FinTrace before it leaves. That is why
        ' every early return and every catch below repeats the FinTrace call before returning or
        ' throwing.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            '*******************************************************************************
            'Begin PreInit
            '*******************************************************************************
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A non-Ok state from the installation check goes back to the caller unchanged.
            ' Everything after it is skipped, including emptying the template folder and saving
            ' parameters.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' The template folder is emptied only after PowerPoint is known to be installed, and
            ' before the open-dialog check runs.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            ' Second gate: if it fails, PreInit returns before the common tasks run and before
            ' SaveParamApplication runs. pioUserParameters then keeps whatever value it had.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Effectue des Taches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde la valeur courante des paramètres sous-jacents
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '=============================================================================
            'End PreInit
            '*******************************************************************************
        Catch oEx As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as it is, so
            ' the error number set deeper down survives. Only other exception types are wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oEx As Exception
            ' Any other failure is wrapped with this class's name and the PreInit error number,
            ' logged through Trace.TraceError, then thrown. Every method in this class uses the
            ' same two-catch pattern with its own number from enuExceptionNumber.
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_PreInit_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oJalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every gate returned Ok; the base manager then decides the final state.
        Return MyBase.PreInit()
    End Function

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Déclarations et initialisations obligatoires pour le hidden test (Mécanisme d'init)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolderInfos As FolderInfos = Nothing
        Dim oFileInfos As FileInfos = Nothing
        Dim oFiles As FolderInfos = Nothing
        Dim oPresentation As Presentation = Nothing

        ' The locals are declared before the Try so that the Finally block can clear them on every
        ' exit.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '********************************************************************************
            'Begin Init
            '*******************************************************************************

            '_________________________________________________________
            '1. set file locations
            oFolderInfos = New FolderInfos()
            ' Describes one copy: the file named by resource File_SourceName_1 in
            ' Paths.SourceFilePath is copied as File_DestinationName_1 into the folder given by
            ' Paths(Resources).
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            '_________________________________________________________
            'Déclarations des fichiers
            oFileInfos = New FileInfos(CType(Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            ' Only this one pair is added, so FileCopy copies exactly one file.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            '_________________________________________________________
            'Copie du fichier 
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            '_________________________________________________________
            'Show the application
            My.Component.ApplicationManager.Application.Activate()

            ' The path is rebuilt from the same destination folder and resource name used for the
            ' copy, so it names the freshly copied file. GetFullPath makes the combined path
            ' absolute before PowerPoint opens it.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))

            ' The window is maximized only when Open returned a presentation.
            If Not oPresentation Is Nothing Then
                ' slide Windows State Maximize
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            '_________________________________________________________
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Effectue les taches finale ( Changement de language, Fermeture de 
            'fichiers ouverts ... )
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

            '************************************************************************************
            'End Init
            '************************************************************************************ 
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_Init_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oJalralorEx
        Finally
            ' Runs on success and on failure alike, dropping this method's references, including
            ' the one to the opened presentation.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFiles = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when no exception was thrown; the returned state comes from the base Init.
        Return MyBase.Init()
    End Function

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Déclarations et initialisations obligatoires pour le hidden test (Mécanisme d'initCom)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ppPresentation As Presentation = Nothing
        Dim Tag As Tools.Tag = New Tools.Tag()
        Dim Common As Tools.Common = New Tools.Common()
        ' Tag and Common are helper instances created per call; ishapeCount is the only value this
        ' method leaves for Test.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '**********************************************************************************
            'Begin InitComplete
            '**********************************************************************************
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Reached only when PowerPoint has at least one presentation open, and the active
                ' one is taken as the working copy. With no presentation open, InitComplete tags
                ' nothing, saves nothing and leaves ishapeCount unchanged, yet still returns the
                ' base state.
                ppPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                My.Component.InitComplete.CommonTasks(ppPresentation)

                ' Switches to normal view on slide 3, the slide whose shapes are tagged next and
                ' read again by Test.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

                ' Tags the shapes of slide 3. Test later calls CheckPresentationShape on the same
                ' slide index, 3.
                My.Component.InitComplete.TagShapes(ppPresentation, 3, False)

                ' The count is recorded after slide 3 is tagged. The 0 passed here is the same 0
                ' that Test gives CheckDesignSM together with this count.
                ishapeCount = Tag.TagDesignSM(ppPresentation, 0)
                ' The master layout is found by the name of slide 3's custom layout. Test repeats
                ' the same lookup in Case 2, so both phases work on the same layout.
                Tag.TagSlideMasterLayout(Common.GetMasterCustomLayout(ppPresentation.Slides(3).CustomLayout.Name, ppPresentation))

                ' Runs the FileSave ribbon command so that the tags just written are saved into
                ' the working file before the user starts editing.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

            '**********************************************************************************
            'End InitComplete
            '**********************************************************************************
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_InitComplete_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oJalralorEx
        Finally
            ' Clears the locals on every exit, including when no presentation was open.
            ppPresentation = Nothing
            Tag = Nothing
            Common = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' The base InitComplete supplies the returned state.
        Return MyBase.InitComplete()
    End Function

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Déclarations et initialisations obligatoires pour le hidden test (Mécanisme de pré-test)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '*******************************************************************************
            'Begin PreTest
            '*******************************************************************************

            '1. Declare variables

            '_________________________________________________________
            '2. Check Application (If not exit)
            '_________________________________________________________
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each gate below returns its non-Ok state at once. A later gate relies on the earlier
            ' ones having passed; for example, IsPresentationActive and TagOk use the
            ' oPresentation that GetPresentation fills.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '_________________________________________________________
            ' Active l'application si elle ne l'est pas déjà
            My.Component.ApplicationManager.Activate()

            '_________________________________________________________
            '3. Check Presentation (IF not exit)
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))

            ' GetPresentation fills oPresentation by reference, using the working file's path
            ' built the same way as in Init. A non-Ok state here means that file could not be
            ' matched, and the remaining gates are skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            '_________________________________________________________
            '4. Check Presentation Active
            '_________________________________________________________
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            '_________________________________________________________
            '5. If presentation OK, tag presentation and checking tag
            '_________________________________________________________
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)

            ' TagOk is asked about the presentation located above; a non-Ok state ends PreTest
            ' before the slide count is checked.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            '_________________________________________________________
            '6. If slides in presentation <> expected slides number, generate a warning and exit
            '_________________________________________________________
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)

            ' The expected slide count passed is 5; any other count ends PreTest with the state
            ' that SlidesOk returns.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '************************************************************************************
            'End PreTest
            '************************************************************************************ 
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_PreTest_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oJalralorEx
        Finally
            ' Clears the presentation reference on every exit, including the early returns inside
            ' the Try.
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all five gates returned Ok.
        Return MyBase.PreTest()
    End Function

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Déclarations et initialisations obligatoires pour le hidden test (Mécanisme de test)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Declaration
        Dim ppPresentation As Presentation = Nothing
        Dim Tag As Tools.Tag = New Tools.Tag()
        Dim Common As Tools.Common = New Tools.Common()
        Dim ppCustomLayout As CustomLayout = Nothing

        ' Filled in Case 4. Its ShapeIndex selects the slide 3 text shape that every later case
        ' reads through Title.
        Dim ShapeState As Tools.Tag.ShapeState = Nothing
        Dim Title As TextFrame = Nothing

        ' Shared by the loops of Case 7 and Case 9 and read after each one. A VB For loop that
        ' runs to the end leaves i one past its upper bound, and that is how each loop reports
        ' that no paragraph stopped it.
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is created on every call, so the caller gets a fresh score and message even
        ' when the Test returns early.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Read before the Try, so a failure to get the active presentation escapes without the
        ' Test error number.
        ppPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' Every case below follows the same pattern: on failure it sets score 0 and a resource
        ' message, then returns an Ok ready state. A wrong edit is therefore a normal result, not
        ' an error, and the first failing case decides the message.
        Try

            '********************************************************************************
            'Begin TEST
            '*******************************************************************************

            ' ################################################
            ' Case 1 : Reviews the Slide Master

            If Tag.CheckDesignSM(ppPresentation, ishapeCount, 0).SlideMasterOk = False Then
                ' The slide master no longer matches the baseline count recorded in InitComplete.
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_G")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' CASE 2 - Custom Layout doesn't fit into Presentation
            ppCustomLayout = Common.GetMasterCustomLayout(ppPresentation.Slides(3).CustomLayout.Name, ppPresentation)

            ' ppCustomLayout is the master layout matched by slide 3's layout name. Both
            ' CheckLayout and CheckBullet inspect that same object.
            If CheckLayout(ppPresentation, ppCustomLayout, Tag) = False Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_K")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_K")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' CASE 3 - Checking bullet under each level
            If CheckBullet(ppPresentation, ppCustomLayout) = False Then
                ' CheckBullet runs only after CheckLayout passed, so shape 2 of the layout is
                ' known to hold 5 paragraphs when its paragraphs 1 and 2 are read.
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_H")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' Case 4 LessShape - Checking if content placeholder are delete.
            ShapeState = Tag.CheckPresentationShape(ppPresentation, 3, "JALRALOR2", False)

            ' A set LessShape ends the test here, before ShapeIndex from the same ShapeState is
            ' used to pick the text shape.
            If ShapeState.LessShape = True Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' ################################################
            ' Case 5 - Checking if new paragraph is added with no text
            Title = ppPresentation.Slides(3).Shapes(ShapeState.ShapeIndex).TextFrame

            ' Paragraphs(-1, -1) returns the whole text, so Count is the number of paragraphs.
            ' Exactly 9 are required, which also makes sure that paragraphs 8 and 9, read below,
            ' exist.
            If Title.TextRange.Paragraphs(-1, -1).Count <> 9 Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' Case 6 - Checking if text is add in paragraph
            If Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Visible = MsoTriState.msoFalse Then
                ' Paragraph 8 must show a bullet; any Visible state other than msoFalse lets it
                ' continue.
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Message C needs all three conditions at once: the initial character, the initial
            ' font and an unnumbered type. Changing any one of them clears this case. VB's And
            ' does not short-circuit, so all three COM properties are read every time.
            If Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var_InitialBullet_8")) And _
                Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = CType(Resources, ResourceManager).GetStringValue("Var_InitialFont_8") And _
                Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Type = PpBulletType.ppBulletUnnumbered Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' And binds tighter than Or, so the test reads: (the character is neither
            ' Var_BulletCode_8 nor Var1_BulletCode_8) Or (the font differs from Var_BulletFont_8).
            ' Either part alone gives message D; for example, an allowed character in another font
            ' still fails here.
            If Not (Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var_BulletCode_8"))) And _
                Not (Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var1_BulletCode_8"))) Or _
                Not (Title.TextRange.Paragraphs(8).ParagraphFormat.Bullet.Font.Name = CType(Resources, ResourceManager).GetStringValue("Var_BulletFont_8")) Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' Case 7 - Checking if user can select the bullet and add in paragraph (using bullet dialog)
            'Loop shows that the user not able to retrieving the bullet 

            For i = 1 To 9
                ' Stops at the first of the 9 paragraphs whose character is neither allowed code.
                ' Paragraph 8 has already passed with an allowed code, so some other paragraph
                ' must stop the loop.
                If Not (Title.TextRange.Paragraphs(i).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var_BulletCode_8"))) And _
                    Not (Title.TextRange.Paragraphs(i).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var1_BulletCode_8"))) Then
                    Exit For
                End If

            Next

            If i > 9 Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_I")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' Case 8 - Checking if the bullet visibility is modify (Visible = False)
            ' or Checking if Bullet is create on the presentation.
            If Not (Title.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var_InitialBullet_9"))) And _
                Title.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = MsoTriState.msoTrue Then
                ' A visible bullet on paragraph 9 whose character differs from Var_InitialBullet_9
                ' returns G. A visible bullet that still has the initial character falls through
                ' to the next check.
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' After the check above, paragraph 9 passes only when its bullet Visible state is
            ' something other than msoTrue.
            If Title.TextRange.Paragraphs(9).ParagraphFormat.Bullet.Visible = MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ################################################
            ' Case 9 - Checking if the bullet visibility is modify (Visible = False) under no more than 7 paragraph
            ' or Checking if Bullet is create on the presentation.
            For i = 1 To 7
                ' Stops at the first of paragraphs 1 to 7 that has a visible bullet.
                If Title.TextRange.Paragraphs(i).ParagraphFormat.Bullet.Visible = MsoTriState.msoTrue Then
                    Exit For
                End If
            Next

            ' When none of paragraphs 1 to 7 shows a bullet, the loop leaves i at 8 and message J
            ' is returned. One visible bullet anywhere in that range is enough to pass.
            If i > 7 Then
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_J")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' ################################################
            ' Win ! well done
            result.Score = 100
            ' Score 100 is set only after all nine cases have passed.
            result.Message = Me.Resources.HtmlWellDone

            '*******************************************************************************
            'End TEST
            '*******************************************************************************
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_Test_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oJalralorEx
        Finally
            ' Runs on the early returns as well; ShapeState is reset to a new value instead of
            ' Nothing.
            ppPresentation = Nothing
            Tag = Nothing
            Common = Nothing
            ppCustomLayout = Nothing
            ShapeState = New Tools.Tag.ShapeState()
            Title = Nothing
        End Try
        ' The Ok state is returned whether the score is 0 or 100; the score itself travels back
        ' through the ByRef result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	    : Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Déclarations et initialisations obligatoires pour le hidden test (Mécanisme de testcomplete)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '*******************************************************************************
            'Begin TestComplete
            '*******************************************************************************

            'End if application IsNotInstalled
            If Type.GetType("Microsoft.Office.Interop.PowerPoint.Application, Microsoft.Office.Interop.PowerPoint") Is Nothing Then
                ' The PowerPoint interop type is looked up by its assembly-qualified name. If it
                ' cannot be loaded, TestComplete returns ShowDialogAndImmediateExit without
                ' restoring parameters or closing any file.
                Trace.TraceInformation("Application IsNotInstalled")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndImmediateExit)
            End If

            ' The common tasks decide whether the normal cleanup below runs at all; the handling
            ' of a non-Ok state is described in the comment inside the If.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            Dim oCloseReadyState As AssignedUnit.ReadyState
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state closes the files in the working and template folders
                ' before returning. If closing fails, its state is returned instead of the
                ' original. Other non-Ok states return with files left as they are.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close other files
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file, index 1, and then the other files are closed after the
            ' presentation parameters are restored, and before the application parameters are
            ' restored. Both restores use the pioUserParameters saved by PreInit and Init. A
            ' non-Ok state here returns before the application parameters are restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restore the default application parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Closes all file in Jalralor floder
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The working and template folders are closed after both restores; a non-Ok state
            ' returns without calling QuitAppForHiddenPresentation.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Runs only when every close step above returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            '*******************************************************************************
            'End TestComplete
            '*******************************************************************************
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_TestComplete_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oJalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete supplies the state after a full cleanup.
        Return MyBase.TestComplete()
    End Function

    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	: Office.V2007.Powerpoint
    ''' Class	    : AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The signature of the function is to check if the Custom Layout fit into presentation by checking layout and textframe
    ''' </summary>
    ''' <param name="oPresentation">
    ''' Presentation object
    ''' </param>
    ''' <param name="oCustomLayout">
    ''' CustomLayout object
    ''' </param>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function CheckLayout(ByVal oPresentation As Presentation, ByVal oCustomLayout As CustomLayout, ByVal oTag As Tools.Tag) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try
            ' The tag check on the layout runs first, and a False here returns before shape 2 is
            ' read.
            If oTag.CheckPresentationSlideMasterLayout(oCustomLayout) = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            ' VB's Or does not short-circuit, so both paragraph counts are read, and either one
            ' differing from 5 returns False. Example: shape 2 of the layout has 5 paragraphs but
            ' the master body style has 6, so the result is False. If shape 2 has no text frame,
            ' the COM failure is wrapped below.
            If (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 5) Or _
                (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 5) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", "True")
            Return True
        Catch JalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch oEx As Exception
            ' Wrapping here means a failure inside the check reaches Test as a
            ' WindowsApplicationException. Test's first catch rethrows it unchanged, so the caller
            ' sees the CheckLayout number, not the Test number.
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_CheckLayout_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw oJalralorEx
        End Try
    End Function


    '/ <exclude/>
    ''' -----------------------------------------------------------------------------
    ''' Project	: Office.V2007.Powerpoint
    ''' Class	: AU2x4206
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The signature of the function is to check if bullet under each level is added;
    ''' on the other hand this check is applied between the slide master and the custom layout
    ''' </summary>
    ''' <param name="oPresentation">
    ''' Presentation object
    ''' </param>
    ''' <param name="oCustomLayout">
    ''' customlayout
    ''' </param>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function CheckBullet(ByVal oPresentation As Presentation, ByVal oCustomLayout As CustomLayout) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckBullet")

        Try
            ' Level 1 of the master body style fails only when both its character and its font
            ' differ from the initial values, so keeping either one passes; for example, the
            ' initial character in another font is accepted. Separately, level 2 fails whenever
            ' its bullet is msoFalse. All operands are read, since And and Or do not
            ' short-circuit.
            If (Not (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var_InitialBullet_8"))) And _
                Not (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Levels(1).ParagraphFormat.Bullet.Font.Name = CType(Resources, ResourceManager).GetStringValue("Var_InitialFont_8"))) Or _
                (oPresentation.SlideMaster.TextStyles(PpTextStyleType.ppBodyStyle).Levels(2).ParagraphFormat.Bullet.Visible = MsoTriState.msoFalse) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckBullet", "False")
                Return False
            End If

            ' The same rule is applied to shape 2 of the custom layout, with its paragraphs 1 and
            ' 2 standing in for body levels 1 and 2.
            If (Not (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Character = CInt(CType(Resources, ResourceManager).GetStringValue("Var_InitialBullet_8"))) And _
                Not (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Bullet.Font.Name = CType(Resources, ResourceManager).GetStringValue("Var_InitialFont_8"))) Or _
                (oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Bullet.Visible = MsoTriState.msoFalse) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckBullet", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckBullet", "True")
            ' True only when both the master and the layout pass.
            Return True
        Catch JalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckBullet")
            Throw
        Catch oEx As Exception
            ' As in CheckLayout, the wrapped exception passes through Test unchanged and keeps the
            ' CheckBullet number.
            Dim oJalralorEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckBullet", oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU2x4206_CheckBullet_Error
            Trace.TraceError("Error : " & oJalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckBullet")
            Throw oJalralorEx
        End Try
    End Function
#End Region

End Class
