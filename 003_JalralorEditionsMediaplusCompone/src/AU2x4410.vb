' Grades a PowerPoint exercise across the lifecycle phases of an assigned-unit manager. PreInit
' checks the environment and saves the user's application settings. Init copies the exercise file
' into the working folder and opens it, and InitComplete tags slide 2 and saves. PreTest reopens
' and validates the working copy, Test scores the table on slide 2 with help from
' AnalyseTableEffects, and TestComplete restores the settings and closes files. The
' pioUserParameters field carries settings from PreInit through Init to TestComplete, so the
' phases must run in that order, and each phase wraps unexpected exceptions in a
' WindowsApplicationException with its own number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.Xml
Friend Class AU2x4410
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "ENUMERATION"
    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException, one for each lifecycle phase
    ''' plus one for the XML analysis, so a logged failure shows where it arose.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4410_PreInit_Error = 2031770
        AU2x4410_Init_Error = 2031771
        AU2x4410_InitComplete_Error = 2031772
        AU2x4410_PreTest_Error = 2031773
        AU2x4410_Test_Error = 2031774
        AU2x4410_TestComplete_Error = 2031775
        AU2x4410_AnalyseTableEffects_Error = 2031776
    End Enum

    ''' <summary>
    ''' Outcome of AnalyseTableEffects, decided in this order: NotCorrect when no table node is
    ''' found in the slide XML, NoBiseauEffect when the dkEdge material count differs from the cell
    ''' count, NotCorrectBiseauEffect when the softRound bevel count differs, and Valid otherwise.
    ''' </summary>
    Private Enum AnalyseGraphState
        NotCorrect = 0
        NoBiseauEffect = 1
        NotCorrectBiseauEffect = 2
        Valid = 3
    End Enum
#End Region


#Region "SHARED"
#End Region
#Region "CONSTANTES"
#End Region
#Region "VARIABLES"
    ''' <summary>
    ''' Settings returned by SaveParamApplication in PreInit. Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes them to both restore calls.
    ''' The field is assigned only after PreInit passes both of its checks.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region "ATTRIBUTS"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths. Paths(Resources) gives the working
    ''' folder that receives the copied file, and FullTemplatePath gives the template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' CType performs a checked conversion, so a value of another type stored in pioPaths
            ' makes this getter throw rather than return Nothing.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "CONSTRUCTEURS DESTRUCTEURS"
#End Region
#Region "METHODES PUBLIQUES"
#End Region
#Region "METHODES PROTEGEES"

#Region "ASSIGNED UNIT"

#Region "PROPERTIES"
#End Region

    ''' <summary>
    ''' The order matters: the application must be installed, the FullTemplate folder is
    ''' emptied, and the dialog must be the only open window before the common tasks run. User
    ''' parameters are saved last, only once every check has returned Ok.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below ends with FinTrace under the same name, so each DebutTrace has a
        ' matching end entry in the log.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérifie que l’application est bien installée
            ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Ok goes back to the caller unchanged, so the folder emptying
            ' and the later steps do not run.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            'Vide le dossier FullTemplate
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Vérifie que tous les classeurs sont fermés sauf la boite de dialogue
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' Returning here also skips SaveParamApplication, which leaves pioUserParameters
            ' unassigned for the later phases.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            'Common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            'Save user parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Exceptions already of the application type are rethrown with Throw, which keeps
            ' their stack and error number; only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            ' Wraps any other failure, with the original exception as its inner exception and the
            ' PreInit number, then logs it and closes the trace before throwing.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_PreInit_Error
            Trace.TraceError("Error : " + e.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Once every check has passed, the base class's PreInit supplies the returned state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FilesSourceInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim FilesSourceInfos1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FilesDestinationInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ObjPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            'Copy file from source to destination directory
            FilesSourceInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The file goes from the source folder to the working folder, which PreTest,
            ' TestComplete and AnalyseTableEffects later reach through Paths(Resources).
            FilesSourceInfos.SourceFolder = Me.Paths.SourceFilePath
            FilesSourceInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Only one file pair is registered. Its destination name, File_DestinationName_1, is
            ' the same key PreTest uses to reopen the working copy.
            FilesSourceInfos1 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FilesSourceInfos.FileInfosList.Add(FilesSourceInfos1)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FilesSourceInfos)

            ' Activate the powerpoint application
            My.Component.ApplicationManager.Application.Activate()

            ' Open the presentation 
            ObjPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FilesSourceInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Open receives the full path and three tri-states, false, false and true: ReadOnly,
            ' Untitled and WithWindow in the PowerPoint interop signature. The copy therefore
            ' opens editable, keeps its file name and gets a window, which the maximise step
            ' needs.
            If Not ObjPresentation Is Nothing Then
                ' ActiveWindow is the window of the presentation just opened, because Open was
                ' asked to create one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save parameter powerpoint
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'final tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_Init_Error
            Trace.TraceError("Error : " + e.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw e
        Finally
            ' The Finally block clears the local references on every path, including after the
            ' Catch blocks rethrow.
            FilesSourceInfos = Nothing
            FilesSourceInfos1 = Nothing
            FilesDestinationInfos = Nothing
            ObjPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' After the copy, open and final tasks succeed, the base class's Init supplies the
        ' returned state.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")


        Try
            ' These steps run only when some presentation is open. They target slide 2, the slide
            ' that Test and AnalyseTableEffects later inspect, and then save through the FileSave
            ' command so the tags are stored in the working file that PreTest reopens.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Common tasks
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                'Make Normal view active
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                'Tag les objets de la slide 2 du powerpoint
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

                ' Save file
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_InitComplete_Error
            Trace.TraceError("Error : " + e.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' When no presentation is open, the base InitComplete result is still returned, without
        ' any error.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only after the previous one returns Ok, and the first non-Ok state is
    ''' returned at once. ObjPresentation is handed to GetPresentation and then to the
    ''' active-presentation, tag and slide-count checks.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ObjPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Common tasks
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Common checks come before PowerPoint is activated, so a failure here leaves the
            ' application untouched.
            ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            'Activate powerpoint application
            My.Component.ApplicationManager.Activate()

            'Open presentation from working directory
            ReadyState = My.Component.PreTest.GetPresentation(Me.Resources, ObjPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            'Test s’il y a une présentation active
            ReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, ObjPresentation)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            'Test TagOk
            ReadyState = My.Component.PreTest.TagOk(Me.Resources, ObjPresentation)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Test Nombre de Slides
            ReadyState = My.Component.PreTest.SlidesOk(Me.Resources, ObjPresentation, 5)
            ' SlidesOk receives 5 as the expected value for its slide-count check. A non-Ok result
            ' ends PreTest here.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_PreTest_Error
            Trace.TraceError("Error : " + e.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw e
        Finally
            ' Only the local reference is cleared; the presentation itself stays open for Test,
            ' which reads ActivePresentation.
            ObjPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' When every check passes, the base class's PreTest supplies the returned state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores 100 only when slide 2 holds exactly one table, the tagged shape is found,
    ''' AnalyseTableEffects returns Valid, and every cell is anchored in the middle. Each failed
    ''' check sets score 0 and a response key, then returns Ok, so a wrong answer is a graded result
    ''' rather than an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ObjPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim TagManager As New Tools.Tag()
        Dim TagResult As Tools.Tag.ShapeState = New Tools.Tag.ShapeState()
        Dim ObjTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing
        Dim NbrTable As Integer = 0


        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The result object is created before the Try, so the caller receives a fresh Result even
        ' on early returns.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Test reads the active presentation and does not reopen the file, so the working copy
        ' must be the active presentation when Test runs.
        ObjPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'Récupère le nombre de tableaux
            For i As Integer = 1 To ObjPresentation.Slides(2).Shapes.Count
                ' HasTable is compared with msoTrue because the interop property is a tri-state,
                ' not a Boolean. Example: a slide with a title, a table and a picture gives
                ' NbrTable = 1.
                If ObjPresentation.Slides(2).Shapes(i).HasTable = Microsoft.Office.Core.MsoTriState.msoTrue Then
                    NbrTable = NbrTable + 1
                End If
            Next i

            'vérifie s'il y a qu'un seul tableau ou s'il existe un tableau 
            If NbrTable <> 1 Then
                ' Zero tables and two or more tables both lead to response B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                ' Ok is returned because grading finished; the failure is reported through the
                ' score and message only.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check if tag exist in shape objects in slide
            TagResult = TagManager.CheckPresentationShape(ObjPresentation, 2, Resources.GetStringValue("Var_TagName"), True)
            ' ShapeIndex from this result is then used as the 1-based index into Shapes on slide
            ' 2. A missing tag gives the same response B as a wrong table count.
            If TagResult.ShapeFound = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Récupère dans la présentation l’objet tableau
            ObjTable = ObjPresentation.Slides(2).Shapes(TagResult.ShapeIndex).Table

            ' Appel de la fonction qui analyse les effets du tableau
            Select Case AnalyseTableEffects(ObjPresentation, ObjTable)
                ' NotCorrect and NoBiseauEffect share response C. Only the right cell material
                ' with a wrong bevel preset gives D, and Valid falls through to the alignment
                ' check.
                Case AnalyseGraphState.NotCorrect, AnalyseGraphState.NoBiseauEffect
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Case AnalyseGraphState.NotCorrectBiseauEffect
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Select

            ' Every cell of every row is visited. The first cell whose text is not anchored in the
            ' middle gives response A, so alignment is judged only after the effect checks have
            ' passed.
            For Each oRow As Microsoft.Office.Interop.PowerPoint.Row In ObjTable.Rows
                For Each cell As Microsoft.Office.Interop.PowerPoint.Cell In oRow.Cells
                    If cell.Shape.TextFrame.VerticalAnchor <> Microsoft.Office.Core.MsoVerticalAnchor.msoAnchorMiddle Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next cell
            Next oRow

            ' The full score is reached only when no earlier check returned.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_Test_Error
            Trace.TraceError("Error : " + e.ToString())
            Throw e
        Finally
            ' The Finally block clears the local references on every path, including the early
            ' Return statements above.
            ObjPresentation = Nothing
            TagManager = Nothing
            TagResult = Nothing
            ObjTable = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Every graded outcome, passed or failed, ends with an Ok ready state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When CommonTasks reports None, closing files in the working and FullTemplate
    ''' folders is still attempted before that state is returned. Any other non-Ok state is
    ''' returned straight away.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'common tasks
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyState1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

                    ' verify if all the jalralor files are closed, in the Source and FullTemplate folders
                    ReadyState1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    ' In the None path, a failed folder check takes priority, and its state is
                    ' returned instead of None.
                    If ReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return ReadyState1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' The original non-Ok state from CommonTasks is returned, so restoring settings
                ' and closing the working file are skipped.
                Return ReadyState
            End If

            ' Restore user parameters
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' Close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Close all opened Documents
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' CloseOtherFiles runs after the working file is closed. A non-Ok result skips
            ' RestoreParamApplication, the folder check and the background quit.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Restore user parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' verify if all the jalralor files are closed, in the Source and FullTemplate folders
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This folder check runs after the application settings are restored. A non-Ok result
            ' skips QuitAppForHiddenPresentation.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            ' kill the process if application is running in background
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_TestComplete_Error
            Trace.TraceError("Error : " + e.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' After cleanup succeeds, the base class's TestComplete supplies the returned state.
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Saves a copy of the presentation as a single-file XML package, finds the slide 2 part and,
    ''' in the table of its first graphic frame, counts a:cell3D elements with prstMaterial dkEdge
    ''' and a:bevel elements with prst softRound. Both counts must equal the rows times columns of
    ''' oTable. Example: a 3 by 4 table needs 12 of each, so 11 dkEdge materials give NoBiseauEffect
    ''' even when all 12 bevels are present.
    ''' </summary>
    Private Function AnalyseTableEffects(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal oTable As Microsoft.Office.Interop.PowerPoint.Table) As AnalyseGraphState
        Dim XmlDoc As New XmlDocument()
        Dim nsmgr As XmlNamespaceManager
        Dim xpathNavigator As XPath.XPathNavigator
        Dim xpathNodeIterator As XPath.XPathNodeIterator
        Dim CurrentSlide As XPath.XPathNavigator
        Dim XmlReader1 As XmlReader
        Dim NbrEffect1 As Integer
        Dim NbrEffect2 As Integer
        Dim NbrCellTable As Integer
        Dim strXMLfile As String

        ' The XML copy is written as PowerPoint.xml in the working folder. SaveCopyAs leaves the
        ' open presentation's own file and name unchanged.
        strXMLfile = Me.Paths(Resources) + "\PowerPoint.xml"
        nsmgr = Nothing
        xpathNavigator = Nothing
        xpathNodeIterator = Nothing
        CurrentSlide = Nothing
        XmlReader1 = Nothing
        NbrEffect1 = 0
        NbrEffect2 = 0

        TraceHelp.DebutTrace(Me.GetType.ToString(), "AnalyseTableEffects")

        Try
            ' Save the presentation as .xml file
            oPresentation.SaveCopyAs(strXMLfile, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)

            ' Open .xml file
            XmlDoc.Load(strXMLfile)

            ' Create Name Space Manager
            nsmgr = New XmlNamespaceManager(XmlDoc.NameTable)
            ' The namespace of the package root is registered under the prefix pkg, so XPath can
            ' pick out parts of the flat XML by their pkg:name attribute.
            nsmgr.AddNamespace("pkg", XmlDoc.DocumentElement.NamespaceURI)

            ' Create an XmlNavigator and select all the graphic frame node 
            xpathNavigator = XmlDoc.CreateNavigator()
            ' Selects the xmlData of the part named /ppt/slides/slide2.xml, the same slide 2 that
            ' Test counts tables on.
            xpathNodeIterator = xpathNavigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide2.xml']/pkg:xmlData", nsmgr)

            If xpathNodeIterator.MoveNext Then
                ' Moves the iterator's current navigator onto its first child element, the slide
                ' root, so that GetNamespace can resolve the p and a prefixes in scope there.
                xpathNodeIterator.Current.MoveToChild(XPath.XPathNodeType.Element)

                ' Update the name space list
                nsmgr.AddNamespace("p", xpathNodeIterator.Current.GetNamespace("p"))
                nsmgr.AddNamespace("a", xpathNodeIterator.Current.GetNamespace("a"))

                ' Select the node graphFrame in the .xml
                CurrentSlide = xpathNodeIterator.Current.SelectSingleNode("p:cSld", nsmgr).SelectSingleNode("p:spTree", nsmgr).SelectSingleNode("p:graphicFrame", nsmgr).SelectSingleNode("a:graphic", nsmgr).SelectSingleNode("a:graphicData", nsmgr).SelectSingleNode("a:tbl", nsmgr)
                ' A Nothing here means the first graphic frame holds no a:tbl node, which is
                ' reported as NotCorrect.
                If CurrentSlide Is Nothing Then
                    Trace.TraceInformation("Retour : NotCorrect -> oTable=Nothing")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "AnalyseTableEffects", "NotCorrect")
                    Return AnalyseGraphState.NotCorrect
                End If

                ' Create an XmlReader to read the table node
                XmlReader1 = CurrentSlide.ReadSubtree

                ' Scroll the files until reach the end of the file in the action XmlReader.Read
                While XmlReader1.Read
                    ' Name is the qualified name, so only elements written with the a prefix
                    ' match. The NodeType test excludes end elements, which carry the same name.
                    If (XmlReader1.Name = "a:cell3D") And (XmlReader1.NodeType = XmlNodeType.Element) Then
                        If (XmlReader1.GetAttribute("prstMaterial") = "dkEdge") Then
                            NbrEffect1 = NbrEffect1 + 1
                        End If
                    End If
                    If (XmlReader1.Name = "a:bevel") And (XmlReader1.NodeType = XmlNodeType.Element) Then
                        If (XmlReader1.GetAttribute("prst") = "softRound") Then
                            NbrEffect2 = NbrEffect2 + 1
                        End If
                    End If
                End While

                ' The expected count comes from the interop table's row and column counts, not
                ' from the XML.
                NbrCellTable = oTable.Rows.Count * oTable.Columns.Count

                ' Material is checked before bevel, so a table missing both effects reports
                ' NoBiseauEffect.
                If NbrEffect1 <> NbrCellTable Then
                    Trace.TraceInformation("Retour : NoBiseauEffect")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "AnalyseTableEffects", "NoBiseauEffect")
                    Return AnalyseGraphState.NoBiseauEffect
                End If

                ' Reached only when every cell has the dkEdge material, so this state isolates a
                ' wrong or missing bevel preset.
                If NbrEffect2 <> NbrCellTable Then
                    Trace.TraceInformation("Retour : NotCorrectBiseauEffect")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "AnalyseTableEffects", "NotCorrectBiseauEffect")
                    Return AnalyseGraphState.NotCorrectBiseauEffect
                End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString(), "AnalyseTableEffects", "Valid")
            Return AnalyseGraphState.Valid

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "AnalyseTableEffects")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            e.ErrorNumber = enuExceptionNumber.AU2x4410_AnalyseTableEffects_Error
            Trace.TraceError("Error : " + e.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "AnalyseTableEffects")
            Throw e
        Finally
            ' The local XML objects are cleared on every path, including the early returns and the
            ' rethrows.
            XmlDoc = Nothing
            nsmgr = Nothing
            xpathNavigator = Nothing
            xpathNodeIterator = Nothing
            CurrentSlide = Nothing
            XmlReader1 = Nothing
        End Try
    End Function

#End Region

#End Region

#Region "METHODES PRIVEES"
#End Region
#Region "ACCESSEURS"
#End Region


End Class
