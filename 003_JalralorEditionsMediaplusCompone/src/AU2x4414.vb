' Runs one graded exercise in a PowerPoint presentation through the phases the base Manager
' exposes: PreInit, Init, InitComplete, PreTest, Test and TestComplete. Setup copies a source
' presentation into a working folder, opens it, activates slide 3, tags its shapes and saves the
' file. The tests then require that file to be open, active and tagged, and check slide 3. Test
' grades slide 3 by three things: it must hold exactly one tagged SmartArt, the layout in an XML
' copy must be the hierarchy orgChart1 layout, and the diagram group's item count is checked.
' pioUserParameters is filled in PreInit and used through TestComplete, so PreInit must run first;
' every method rethrows WindowsApplicationException unchanged and wraps any other exception with
' its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath


''' <summary>
''' Each phase returns a ReadyState. A non-Ok state from a helper is returned at once and skips the
''' rest of that phase, while the phases other than Test end by returning the base class result.
''' </summary>
Friend Class AU2x4414
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Attributes"

    ''' <summary>
    ''' Settings saved before the exercise. PreInit fills it, Init hands it to SaveParamPresentation
    ''' and FinalTasks, and TestComplete gives it to both Restore calls. It stays Nothing when
    ''' PreInit returns early on a non-Ok state.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Constante "
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase or check. Members after the first
    ''' take consecutive values, so Init_Error is 2031847 and IsOrganigram_Error is 2031853.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4414_PreInit_Error = 2031846
        AU2x4414_Init_Error
        AU2x4414_InitComplete_Error
        AU2x4414_PreTest_Error
        AU2x4414_Test_Error
        AU2x4414_TestComplete_Error
        AU2x4414_IsDiagramInitial_Error
        AU2x4414_IsOrganigram_Error
    End Enum
#End Region


#Region "Properties"

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the inherited Paths member and reads and writes pioPaths directly. Paths(Resources)
    ''' gives the working folder the presentation is copied to, and FullTemplatePath(Resources)
    ''' gives the template folder that PreInit empties and IsOrganigram writes its XML copy into.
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

#Region "Public Methods"

    ''' <summary>
    ''' Four gates run in order and the first non-Ok state is returned as it is: the application
    ''' check, then the dialog box check after the template folder is emptied, then the common tasks
    ''' together with saving the application settings.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            Dim oResultPreInit As ReadyState

            ' The template folder is only emptied once the application is found installed. A
            ' non-Ok state returns before anything on disk changes.
            oResultPreInit = My.Component.PreInit.isApplicationInstalled(Resources)

            If oResultPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return oResultPreInit

            End If

            'Vide le dossier
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' This runs after the folder is emptied, so a non-Ok result here returns with the
            ' template folder already cleared.
            oResultPreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If oResultPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return oResultPreInit

            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Kept in the field for Init and TestComplete. Its restore in TestComplete only
            ' happens when every close before it reports Ok.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex2 As WindowsApplicationException

            ' A WindowsApplicationException already carries its number, so it only closes the
            ' trace and is rethrown untouched.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw

        Catch ex As System.Exception

            ' Any other exception is wrapped with the class name and this phase's number, then
            ' logged and thrown in place of the original, which stays reachable as the inner
            ' exception.
            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_PreInit_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw oExc_

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when every gate was Ok. The caller sees the base class result, not
        ' oResultPreInit.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder and opens it. Unlike the other phases, no
    ''' helper here returns a ReadyState, so any failure surfaces only as an exception.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            Dim oFolderInfos As FolderInfos
            Dim oFiles As FileInfos
            ' Receives the result of Presentations.Open, called with ReadOnly and Untitled false
            ' and WithWindow true. The copy therefore opens editable, under its own name, in a
            ' window, and the active window is maximised only when this is not Nothing.
            Dim oDestPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

            oFolderInfos = New FolderInfos

            'Création des méta données nécessaires pour la copie de fichier
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest rebuilds the same full path from Paths(Resources) and File_DestinationName_1
            ' to find the opened file, so both must stay in step with this copy.
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' A single source and destination name pair, both read from resources, so the copy can
            ' carry a different name from its source.
            oFiles = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' FileCopy gets only this folder description, so the pair has to be in the list before
            ' the call.
            oFolderInfos.FileInfosList.Add(oFiles)


            'Copie du fichier
            FileSystem.FileCopy(oFolderInfos)

            'Active l'application
            My.Component.ApplicationManager.Application.Activate()

            'Ouvre la présentation
            oDestPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, _
                                                                                                 Resources.GetStringValue("File_DestinationName_1"))), _
                                                                                                 MsoTriState.msoFalse, MsoTriState.msoFalse, _
                                                                                                 MsoTriState.msoTrue)

            'Affiche la fenêtre de présentation s'il y a une présentation
            If Not oDestPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            'Sauvegarde les paramètres de la presentation
            My.Component.Init.SaveParamPresentation( _
                    pioUserParameters)

            'Choisit la disposition des masques des pages
            'Masque le volet latéral des styles rapides
            My.Component.Init.FinalTasks( _
                    Resources, _
                    Paths, _
                    pioUserParameters)

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw

        Catch ex As System.Exception

            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_Init_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw oExc_

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Works on the active presentation: it activates slide 3 in normal view, tags that slide's
    ''' shapes and saves the file through the FileSave command. The slide number 3 must match the
    ''' one PreTest and Test inspect.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' When no presentation is open, the whole block is skipped without error and the base
            ' result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                My.Component.InitComplete.CommonTasks(oPresentation)

                'Active la diapositive
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

                'Tagge l'objet de la diapositive
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

                'Enregistre le fichier
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_InitComplete_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw oExc_

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Five gates run in a fixed order, each returning its non-Ok state at once: common tests, the
    ''' working file being open at its full path, being active, carrying the tag, and the slide
    ''' check on slide 3. The last three gates all receive the same oPresentation variable.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Shared by the gates below; it is cleared in Finally, so the local reference is dropped
        ' on every exit.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            Dim oReadyState As ReadyState

            'Effectue les tests
            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return oReadyState

            End If

            ' The application is brought forward before any presentation check runs.
            My.Component.ApplicationManager.Activate()

            'Vérifie que la présentation est ouverte
            oReadyState = My.Component.PreTest.GetPresentation(Resources, _
                                         oPresentation, _
                                         IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return oReadyState

            End If

            'Vérifie que la présentation est active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, _
                                                  oPresentation)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return oReadyState

            End If

            'Vérifie que la présentation est tagguée
            oReadyState = My.Component.PreTest.TagOk(Resources, _
                                   oPresentation)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return oReadyState

            End If

            'Vérifie que la bonne diapositive est présente
            oReadyState = My.Component.PreTest.SlidesOk(Resources, _
                                      oPresentation, _
                                      3)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return oReadyState

            End If

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw

        Catch ex As System.Exception

            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_PreTest_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw oExc_

        Finally

            oPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades slide 3 and returns Ok unless an exception escapes. The verdict travels in
    ''' result.Score (0 or 100) and result.Message, and the first failing check chooses the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' IsDiagramInitial fills this with the tagged SmartArt's lookup result. Its ShapeIndex is
        ' then used by the item count checks as the shape index on slide 3.
        Dim oShapeSmarArt As Tag.ShapeState = New Tag.ShapeState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A fresh Result is assigned before any check, so values from an earlier call never leak
        ' into this one.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This is read before Try, so a failure here is not wrapped with the Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            'La Shape Diagramme est-elle toujours affiché ?
            If IsDiagramInitial(oPresentation, oShapeSmarArt) = False Then

                ' A wrong answer still ends with Ok and a feedback message. Exceptions
                ' are kept for failures of the check itself.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Ajoute un autre organigramme ?
            If IsOrganigram(oPresentation) = False Then

                ' Reached when the layout found in the XML copy is not the hierarchy orgChart1
                ' layout.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' The tagged SmartArt's group item count decides the last two answers. Example: 12
            ' items gives Html_Response_C, exactly 9 gives Html_Response_D, and 7 goes on to the
            ' full score. The greater-than test comes first, and 9 is caught only by the equality
            ' test.
            If oPresentation.Slides(3).Shapes(oShapeSmarArt.ShapeIndex).GroupItems.Count > 9 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            If oPresentation.Slides(3).Shapes(oShapeSmarArt.ShapeIndex).GroupItems.Count = 9 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Only reached when every check above passed, which means fewer than 9 group items.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw

        Catch ex As System.Exception

            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_Test_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw oExc_

        Finally

            ' Local references are dropped whether the method returns early, finishes or throws.
            oPresentation = Nothing
            oShapeSmarArt = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: presentation settings restored, working file 1 closed, other
    ''' files closed, application settings restored, files in the working and template folders
    ''' closed, and finally QuitAppForHiddenPresentation. Each step that returns a state stops the
    ''' sequence when it is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' None gets a different path from the other non-Ok states, as the comment below
            ' describes.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Only None leads to closing the files in the working folders
                ' before returning. Any other non-Ok state returns as it is.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    'S'il reste un document JalralorWord ouvert on doit le fermer sans enregistrer
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                Paths.FullTemplatePath(Resources), _
                                                Resources)

                    ' A failed close takes precedence over None, and its own state is returned
                    ' instead.
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                        Return oCloseReadyState

                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return oReadyState

            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamPresentation( _
                                               pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return oReadyState

            End If

            ' Application settings come back only after the other files closed Ok, and before the
            ' folders are cleared of open files.
            My.Component.TestComplete.RestoreParamApplication( _
                                               pioUserParameters)
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), _
                                                Paths.FullTemplatePath(Resources), _
                                                Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return oReadyState

            End If

            ' Runs only after every close above reported Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw

        Catch ex As System.Exception

            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_TestComplete_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw oExc_

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True only when slide 3 holds exactly one SmartArt and the tag lookup finds the
    ''' tagged shape; oShapeSmarArt receives that lookup for Test. SmartArt shapes and placeholders
    ''' holding SmartArt both count. Example: one SmartArt shape plus one SmartArt placeholder gives
    ''' a count of 2 and returns False before the lookup runs.
    ''' </summary>
    Private Function IsDiagramInitial(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                       ByRef oShapeSmarArt As Tag.ShapeState) As Boolean

        Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim oTag As Tag = New Tag
        Dim iCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType().ToString, "IsDiagramInitial")

        Try

            oSlide = oPresentation.Slides(3)

            Dim iShape As Integer

            'Recherche les organigrammes existant et si il y en a déjà un différent de celui à insérer
            'il ne pourra pas en créer un second
            For iShape = 1 To oSlide.Shapes.Count

                ' A placeholder is counted by what it contains and a plain shape by its own type.
                ' Type can equal only one of the two values, so each shape adds at most 1.
                If oSlide.Shapes(iShape).Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder AndAlso _
                    oSlide.Shapes(iShape).PlaceholderFormat.ContainedType = Microsoft.Office.Core.MsoShapeType.msoSmartArt Then
                    iCount += 1
                End If

                If oSlide.Shapes(iShape).Type = Microsoft.Office.Core.MsoShapeType.msoSmartArt Then
                    iCount += 1
                End If

            Next

            ' An empty slide and a slide with two or more diagrams both fail here; only a count of
            ' exactly 1 reaches the tag lookup.
            If iCount = 0 Or iCount > 1 Then

                TraceHelp.FinTrace(Me.GetType().ToString, "IsDiagramInitial", "False")

                Return False

            End If


            ' Searches slide 3 for the shape carrying the tag named by Var_TagName. ShapeFound
            ' alone decides the result.
            oShapeSmarArt = oTag.CheckPresentationShape(oPresentation, _
                                                        3, _
                                                        Resources.GetStringValue("Var_TagName"), True)
            If oShapeSmarArt.ShapeFound = False Then

                TraceHelp.FinTrace(Me.GetType().ToString, "IsDiagramInitial", "False")

                Return False

            Else

                TraceHelp.FinTrace(Me.GetType().ToString, "IsDiagramInitial", "True")

                Return True

            End If

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "IsDiagramInitial")

            Throw

        Catch ex As System.Exception

            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase IsDiagramInitial de la classe : " & Me.GetType().ToString(), ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_IsDiagramInitial_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "IsDiagramInitial")

            Throw oExc_

        Finally

            oSlide = Nothing
            oTag = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads the diagram type from a flat XML copy of the presentation rather than from the object
    ''' model. It finds slide 3's diagramLayout relationship, then the layout part that relationship
    ''' targets. It returns True only when that part's uniqueId reduces to orgChart1 and its first
    ''' category is hierarchy.
    ''' </summary>
    Private Function IsOrganigram(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean

        Dim bIsHierarchyOk As Boolean
        Dim bIsOrganigramOk As Boolean

        Dim oDom As XmlDocument = New XmlDocument
        Dim oNsmgr As XmlNamespaceManager = Nothing
        Dim oXNav As XPathNavigator = Nothing
        Dim oXNavIt As XPathNodeIterator = Nothing
        Dim oXNavCursor As XPathNavigator = Nothing
        Dim oXReader As XmlReader = Nothing

        ' The XML copy goes into the template folder, which PreInit empties; the copy is left
        ' there after this method ends.
        Dim csPathXmlFile As String = Paths.FullTemplatePath(Resources) & "\Microsoft.Office.Interop.PowerPoint.xml"
        Dim sDiagramId As String = ""
        Dim sDiagramCat As String = ""

        ' With no resolver, Load does not fetch external resources referenced by the saved file.
        oDom.XmlResolver = Nothing

        bIsHierarchyOk = False
        bIsOrganigramOk = False

        TraceHelp.DebutTrace(Me.GetType().ToString, "IsOrganigram")

        Try
            ' ppSaveAsXMLPresentation writes the whole package as one XML document. In it, each
            ' part is a pkg:part element named by its package path, which is what the XPath
            ' queries below rely on.
            oPresentation.SaveCopyAs(csPathXmlFile, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)
            oDom.Load(csPathXmlFile)

            oNsmgr = New XmlNamespaceManager(oDom.NameTable)
            ' The pkg prefix is bound to whatever namespace the root element uses, so the queries
            ' match without a hard-coded URI.
            oNsmgr.AddNamespace("pkg", oDom.DocumentElement.NamespaceURI)

            oXNav = oDom.CreateNavigator()

            ' Selects the relationships part of slide 3 only, the same slide IsDiagramInitial and
            ' Test inspect.
            oXNavIt = oXNav.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", oNsmgr)

            'Lecture du fichier slide3.xml.rels pour identifier le fichier diagramme
            Dim sChartXmlName As String = ""

            'Récupération du fichier diagramme
            If oXNavIt.MoveNext() Then
                ' ReadSubtree limits reading to this part's xmlData, so Relationship elements of
                ' other parts are never seen.
                oXReader = oXNavIt.Current.ReadSubtree()

                Do While oXReader.Read()

                    'Recherche la balise chart
                    If oXReader.NodeType = XmlNodeType.Element AndAlso oXReader.Name = "Relationship" Then

                        ' Only a diagramLayout relationship is used, and the loop stops at the
                        ' first one. Its Target is relative to the slides folder, so a target like
                        ' ../diagrams/name.xml becomes /ppt/diagrams/name.xml, the form used in
                        ' pkg:name.
                        If oXReader.GetAttribute("Type") = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout" Then
                            sChartXmlName = oXReader.GetAttribute("Target")
                            sChartXmlName = sChartXmlName.Replace("../", "/ppt/")
                            Exit Do
                        End If

                    End If

                Loop

            End If

            ' Without a diagramLayout relationship, sChartXmlName stays empty. This query then
            ' finds no part named by a package path, both diagram values stay empty, and the
            ' result is False.
            oXNavIt = oXNav.Select(String.Concat("/pkg:package/pkg:part[@pkg:name='", sChartXmlName, "']/pkg:xmlData"), oNsmgr)

            'Lecture du fichier diagram.xml pour déterminer s'il s'agit d'un diagramme organigramme ou hiérarchique
            If oXNavIt.MoveNext() Then
                ' Moves from xmlData down to its first element child, the root of the layout part,
                ' where uniqueId and catLst are read.
                oXNavIt.Current.MoveToChild(XPathNodeType.Element)
                ' The dgm prefix is taken from the namespaces in scope on that root element, so
                ' catLst is looked up in the namespace the file itself declares.
                oNsmgr.AddNamespace("dgm", oXNavIt.Current.GetNamespace("dgm"))

                'Type de diagramme
                sDiagramId = oXNavIt.Current.GetAttribute("uniqueId", "")
                'Récupère le terme qui nous intéresse
                sDiagramId = sDiagramId.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")

                oXNavCursor = oXNavIt.Current.SelectSingleNode("dgm:catLst", oNsmgr)
                If Not oXNavCursor Is Nothing Then
                    ' Only the first child of catLst is read, so a layout that lists hierarchy in
                    ' a later category does not count.
                    If oXNavCursor.MoveToChild(XPathNodeType.Element) Then
                        'Catégorie du diagramme
                        sDiagramCat = oXNavCursor.GetAttribute("type", "")
                    End If
                End If

            End If

            ' Example: a uniqueId ending in /layout/orgChart1 becomes orgChart1 once the prefix is
            ' removed, and a first category of type hierarchy sets the other flag; both must hold.
            bIsHierarchyOk = sDiagramCat = "hierarchy"
            bIsOrganigramOk = sDiagramId = "orgChart1"

            TraceHelp.FinTrace(Me.GetType().ToString, "IsOrganigram", "bHierarchyOk And bOrganigramOk")


            ' Both flags are already computed, so And here gives the same result as AndAlso.
            Return (bIsHierarchyOk And bIsOrganigramOk)

        Catch ex2 As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "IsOrganigram")
            TraceHelp.FinTrace(Me.GetType().ToString, "IsOrganigram")

            Throw

        Catch ex As System.Exception

            ' Unlike the other wrappers, this message omits the class name; the error number still
            ' identifies IsOrganigram.
            Dim oExc_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            oExc_.ErrorNumber = enuExceptionNumber.AU2x4414_IsOrganigram_Error

            Trace.TraceError("Error : " & oExc_.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "IsOrganigram")

            Throw oExc_

        Finally

            ' Cleared on every exit path; only the local references go, not the XML file on disk.
            oDom = Nothing
            oNsmgr = Nothing
            oXNav = Nothing
            oXNavIt = Nothing
            oXNavCursor = Nothing
            oXReader = Nothing

        End Try

    End Function

#End Region

End Class
