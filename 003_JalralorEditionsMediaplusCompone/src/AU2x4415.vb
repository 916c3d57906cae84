' Drives one PowerPoint exercise through the host's assigned-unit phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase overrides the base manager and returns
' the base result when all its steps pass, except Test, which returns Ok directly. Init copies a
' template presentation into the lesson folder and opens it, and InitComplete tags slide 3 and
' saves the file. PreTest then checks that this file is loaded, active, tagged and passes the
' slide check, and Test grades the single SmartArt on slide 3 from a flat XML copy of the
' presentation. User settings captured in PreInit live in pioUserParameters and are restored in
' TestComplete, so PreInit must run before Init and TestComplete. Each phase closes its trace on
' every exit path, rethrows WindowsApplicationException unchanged and wraps any other exception
' with its own number from enuExceptionNumber.
Imports System.Xml
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Works on the file named by File_DestinationName_1 in the folder given by Paths(Resources); Init,
''' PreTest and TestComplete all build that location the same way, so a change to the name or folder
''' must be made in all of them.
''' </summary>
Friend Class AU2x4415
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Access"
    Public Overrides ReadOnly Property Guid() As System.Guid

    ''' <summary>
    ''' Chemin  du dossier de la leçon concernée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member rather than overriding it, so only code that reaches
            ' Paths through this class reads the value kept in pioPaths.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Tâches à réaliser dans la méthode PréInit du devoir et avant la méthode "ConnectInit" du composant. 
    ''' </summary>
    ''' <returns>Prêt < Enum ReadState > </returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each check below that returns a state other than Ok ends the phase at once and hands
        ' that state back without calling MyBase.PreInit; the trace is closed first so start and
        ' end entries stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            '-------------------------------------------------------------------
            'Vérification de l'installation de l'application
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The template folder is emptied only after the installation check passes and before
            ' the dialog check, so a failing dialog check still leaves the folder emptied.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            '*******************************************************************
            'Pré vidage forcé du fichier template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            '*******************************************************************
            'Vérifie si la boite de dialogue est fermée
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' The focus change and the capture of user parameters run only once the dialog box is
            ' reported closed; the captured parameters are used by Init and restored in
            ' TestComplete.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            '*******************************************************************
            'Désactive le focus sur le document.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            '*******************************************************************
            'Sauvegarde les paramètres 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions of this type are rethrown with their original stack, after the trace is
            ' closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped so callers see a single exception type, tagged with
            ' this phase's number and logged before it leaves the method.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and no exception occurred.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' copie des fichiers template
    ''' </summary>
    ''' <returns>Prêt<Enum readystate></returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos, oAdditionalFolderInfos As Client.Plugin.Base.Component.FolderInfos
        ' Starts as Nothing so the test after Open can tell whether a presentation came back.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '*******************************************************************
            'Copie les fichiers template dans le dossier de mon stagiaire

            '*******************************************************************
            'Structure dossier source et dossier de destination
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Builds one copy job: a folder pair that holds a single file pair, so
            ' File_SourceName_1 from Paths.SourceFilePath is copied as File_DestinationName_1.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' This lesson folder is where PreTest, StyleSmartArtOk and TestComplete look later, so
            ' the destination name copied here must match the one they read.
            oFolderInfos.DestinationFolder = Paths(Resources)
            '*******************************************************************
            'Structure Fichier Source et destination
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            '*******************************************************************
            'Copy des fichiers templates 
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            '*******************************************************************
            'Activate Application
                My.Component.ApplicationManager.Application.Activate()
                ' Opens the copied file by full path with ReadOnly and Untitled off and WithWindow
                ' on, so it stays editable, keeps its file name for later saves and gets a window.
                oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                If Not oPresentation Is Nothing Then
                    ' Maximizes the application's active window only when Open returned a
                    ' presentation.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
                End If
            '*******************************************************************
            'Sauvegarde les paramètres 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '*******************************************************************
            'Tâches de fin de la phase de lancement de la leçon 
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            'libérer la mémoire des objets 
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oAdditionalFolderInfos = Nothing
            ' Clearing these locals only drops this method's references; the presentation stays
            ' open for the following phases.
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Base Init runs only after the copy, the open, the presentation settings and the final
        ' tasks have all completed.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Tâches à réalisées dans la méthode InitComplete et après la méthode "ConnectInit" du composant.
    ''' </summary>
    ''' <returns>Ok<Enum ReadyState></returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '*******************************************************************
            'Sauvegarde du fichier dans son état initial 
                ' With no presentation open, nothing is tagged or saved and the base result is
                ' returned.
                If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                    ' Works on whichever presentation is active; slide index 3 here is the same
                    ' slide that IsSmartArtPresent counts and that Test looks up tags on.
                    My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                    My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
                    ' Tagging runs before the FileSave command, so the saved state already
                    ' includes the tags.
                    My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

                    ' Save the presentation
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
                End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Returns the base result whether or not a presentation was open.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Tâches à réaliser dans la méthode PréTest et avant la méthode Test du devoir.
    ''' </summary>
    ''' <returns>Ok<Enum ReadyState></returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order and the first non-Ok state is returned as is, so
            ' each later check runs only after the earlier ones passed; the application is
            ' activated only after CommonTasks passes.
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Vérification des tâches prédéfinies à réaliser.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '*******************************************************************
            'Activation de l'application
            My.Component.ApplicationManager.Activate()
            '*******************************************************************
            'Vérification du chargement de l'objet 
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation receives the full path built exactly as in Init, the lesson folder
            ' joined with File_DestinationName_1, and oPresentation is then handed to each later
            ' check.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '*******************************************************************
            'Vérification que la présentation est bien active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '*******************************************************************
            'Vérification que le tag est bien place
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            '*******************************************************************
            'Vérification du nombre de slides
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            ' SlidesOk is the last gate and receives the value 5; control reaches MyBase.PreTest
            ' only after it returns Ok.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Drops only the local reference; the presentation stays open for Test.
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Tâches à réaliser dans la méthode Test du devoir et avant la méthode Testcomplete
    ''' Permet de réaliser le test de réussite (ou pas) du stagiaire à ce devoir.
    ''' </summary>
    ''' <param name="result">  Résultat du test [Score,Message] </param>
    ''' <returns>Ok<Enum ReadyState></returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oShapeSmartArt As New Tag.ShapeState
        Dim oStyleSmartArt As New StyleSmartArtValid
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned on every call, so the caller's variable is replaced rather than
        ' updated.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Grading reads the active presentation, not the path checked in PreTest, and stops at the
        ' first failed criterion: no single tagged SmartArt, wrong layout, wrong colours, then
        ' wrong quick style, giving responses A to D with a score of 0.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Failing the presence check returns before StyleSmartArtOk, so no XML copy is written
            ' in that case.
            If Not IsSmartArtPresent(oPresentation, oShapeSmartArt) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' The returned state is Ok even for a score of 0: the outcome is carried in
                ' result, and the state only reports that the test ran.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All three style flags come from one XML read, so a single SaveCopyAs serves every
            ' remaining criterion.
            oStyleSmartArt = StyleSmartArtOk(oPresentation)

            ' Checked in the order layout, colours, style; for example a diagram with the right
            ' layout but wrong colours and wrong style gets Html_Response_C, not Html_Response_D.
            If Not oStyleSmartArt.TypeDiagramOk Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not oStyleSmartArt.ColorOk Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not oStyleSmartArt.StyleOk Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the presence check and all three style flags passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oPresentation = Nothing
            oShapeSmartArt = New Tag.ShapeState
            oStyleSmartArt = New StyleSmartArtValid
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test does not call the base method and returns Ok directly.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tâches à réaliser dans la méthode TestComplete
    ''' </summary>
    ''' <returns>Ok<Enum ReadyState></returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the lesson and template folders are closed before
                ' None is returned, and if that close fails its own state is returned instead; any
                ' other non-Ok state is returned without closing anything.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '*******************************************************************
            'Restaure les paramètres
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '*******************************************************************
            'Close document 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '*******************************************************************
            'Vérifie si d'autres présentations sont ouvertent
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' Presentation parameters are restored and the working file is closed before other
            ' open presentations are checked; a non-Ok state here returns before the application
            ' parameters are restored.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            '*******************************************************************
            'Restaure les paramètres
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '*******************************************************************
            'Vérification que les présentations sont fermées 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' This last sweep over the lesson and template folders must pass before
            ' QuitAppForHiddenPresentation runs.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '*******************************************************************
            ' Quitte l'application si toutes les présentations
            ' sont fermées et si l'application était cachée.
            ' Elle ne quitte pas l'application si une présentation
            ' est ouverte ou bien si il y a une autre application visible.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Base TestComplete runs only after every restore and close step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méthodes privés"

    ''' <summary>
    ''' Vérifie si le smartArt est présent 
    ''' </summary>
    ''' <returns>True|False</returns>
    Private Function IsSmartArtPresent(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef oShapeSmartArt As Tag.ShapeState) As Boolean

        Dim oTag As New Tag, oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        ' Counts SmartArt on slide 3 in two forms, a placeholder whose contained type is SmartArt
        ' and a shape whose own type is SmartArt, and requires exactly one; for example a title
        ' placeholder plus one SmartArt gives 1 and passes, while two SmartArt diagrams give 2 and
        ' fail.
        Dim iNbrShape As Integer = 0, i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsSmartArtPresent")
        Try

            ' Slides is 1-based; with fewer than three slides this line throws, and the catch
            ' below wraps the error with the IsSmartArtPresent number.
            oSlide = oPresentation.Slides(3)

            For i = 1 To oSlide.Shapes.Count
                ' Shapes is also 1-based, hence the loop from 1 to Count; AndAlso makes
                ' PlaceholderFormat be read only for shapes that are placeholders.
                If oSlide.Shapes(i).Type = MsoShapeType.msoPlaceholder _
                AndAlso oSlide.Shapes(i).PlaceholderFormat.ContainedType = MsoShapeType.msoSmartArt Then
                    iNbrShape += 1
                End If

                If oSlide.Shapes(i).Type = MsoShapeType.msoSmartArt Then
                    iNbrShape += 1
                End If
            Next

            If iNbrShape <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsSmartArtPresent", "False")
                Return False
            End If

            ' Even with exactly one SmartArt, a shape must also be found on slide 3 through the
            ' tag named by Var_TagName; the lookup result is passed back to the caller through
            ' oShapeSmartArt.
            oShapeSmartArt = oTag.CheckPresentationShape(oPresentation, 3, Resources.GetStringValue("Var_TagName"), True)

            If Not oShapeSmartArt.ShapeFound Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsSmartArtPresent", "False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "IsSmartArtPresent", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSmartArtPresent")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du IsSmartArtPresent de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_IsSmartArtPresent_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsSmartArtPresent")
            Throw oEx
        Finally
            oTag = Nothing
            oSlide = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Analise le style du smartArt
    ''' </summary>
    ''' <returns>OK|KO</returns>
    Private Function StyleSmartArtOk(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As StyleSmartArtValid

        Dim oXmlDoc As XmlDocument = New XmlDocument()
        Dim oNavigator As XmlNamespaceManager = Nothing
        Dim oDoc As XPath.XPathNavigator = Nothing
        Dim oIterator As XPath.XPathNodeIterator = Nothing
        Dim oNode As XPath.XPathNavigator = Nothing
        Dim ofileStream As XmlReader = Nothing
        ' Starts with all three flags True; each failing comparison at the end clears only its own
        ' flag, so the caller can report the first failing criterion.
        Dim oStyleSmarArt As New StyleSmartArtValid(True)
        ' The XML copy goes into the lesson folder; SaveCopyAs leaves the open presentation and
        ' its file name as they were.
        Dim sDocumentXMLPath As String = Paths(Resources) & "\PowerPoint.xml"
        Dim sLayoutPath As String = "", sColorsPath As String = "", sQuickstylePath As String = ""
        Dim sLayoutType As String = "", sLayoutURI As String = "", sColorsURI As String = "", sColorsType As String = ""
        Dim sQuickstyleURI As String = "", sQuickstyleType As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "StyleSmartArtOk")

        Try
            oPresentation.SaveCopyAs(sDocumentXMLPath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)

            ' With no resolver, Load does not fetch external resources such as a DTD while reading
            ' the copy.
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(sDocumentXMLPath)
            'initialisation du namespace manager
            oNavigator = New XmlNamespaceManager(oXmlDoc.NameTable)
            ' The pkg prefix is bound to the root element's own namespace, so the package queries
            ' below work with whatever URI the root uses.
            oNavigator.AddNamespace("pkg", oXmlDoc.DocumentElement.NamespaceURI)

            oDoc = oXmlDoc.CreateNavigator()

            'selection des relations du slide 3
            oIterator = oDoc.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", oNavigator)

            ' Only the relationships of slide3.xml are read, the same slide IsSmartArtPresent
            ' counted; if that part is missing, all three part paths keep their initial values.
            If oIterator.MoveNext Then

                'on recupere les fichiers du smartArt
                ofileStream = oIterator.Current.ReadSubtree()

                'on cherche les trois relations dans les relations du slide
                ' diagramLayout
                'diagramQuickStyle
                ' diagramColor
                While ofileStream.Read
                    ' Only Relationship elements are considered, each matched by its Type; a later
                    ' relationship of the same type overwrites the path found earlier.
                    If ofileStream.NodeType = XmlNodeType.Element AndAlso ofileStream.Name = "Relationship" Then

                        'on lit le type des fichiers du smartArt :
                        '--------------layout
                        'http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout
                        ' --------------------colors  
                        'http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramColors
                        '--------------------------quickstyle 
                        'http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramQuickStyle
                        Select Case ofileStream.GetAttribute("Type")
                                'cas du layout
                            Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout"
                                ' Targets are relative to the slides folder, so replacing ../ with
                                ' /ppt/ turns for example ../diagrams/layout1.xml into
                                ' /ppt/diagrams/layout1.xml, the form used in pkg:name.
                                sLayoutPath = ofileStream.GetAttribute("Target").Replace("../", "/ppt/")
                                'cas des couleurs
                            Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramColors"
                                sColorsPath = ofileStream.GetAttribute("Target").Replace("../", "/ppt/")
                                'cas des styles
                            Case "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramQuickStyle"
                                sQuickstylePath = ofileStream.GetAttribute("Target").Replace("../", "/ppt/")
                        End Select
                    End If
                End While

            End If

            'on recupere le layout  
            oIterator = oDoc.Select("/pkg:package/pkg:part[@pkg:name='" & sLayoutPath & "']/pkg:xmlData", oNavigator)
            If oIterator.MoveNext Then

                ' MoveToChild steps from pkg:xmlData to the part's root element, which holds the
                ' uniqueId attribute and the catLst child; dgm is then bound from that root's
                ' in-scope namespaces, so catLst is matched in the namespace the part itself
                ' declares.
                oIterator.Current.MoveToChild(XPath.XPathNodeType.Element)

                'On récupére la variable dgm qui est le namespace du fichier XML Complet
                oNavigator.AddNamespace("dgm", oIterator.Current.GetNamespace("dgm"))

                'on recupere l'uniquedid pour recuperer le nom du layout
                sLayoutURI = oIterator.Current.GetAttribute("uniqueId", "")
                ' Removing the fixed layout prefix leaves the short layout name compared at the
                ' end, for example orgChart1.
                sLayoutURI = sLayoutURI.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")

                'récuperation de l'attribut @type de catLst/cat
                oNode = oIterator.Current.SelectSingleNode("dgm:catLst", oNavigator)
                If Not oNode Is Nothing Then
                    ' Only the first child element of catLst is read, so only the first category
                    ' type takes part in the comparison.
                    If oNode.MoveToChild(XPath.XPathNodeType.Element) Then
                        sLayoutType = oNode.GetAttribute("type", "")
                    End If
                End If
            End If

            'couleurs
            oIterator = oDoc.Select("/pkg:package/pkg:part[@pkg:name='" & sColorsPath & "']/pkg:xmlData", oNavigator)

            If oIterator.MoveNext Then

                oIterator.Current.MoveToChild(XPath.XPathNodeType.Element)

                'On récupére la variable dgm 
                If oNavigator.HasNamespace("dgm") = False Then
                    ' The colours and quick-style parts reuse the dgm binding when the layout part
                    ' already set it, and bind it themselves otherwise.
                    oNavigator.AddNamespace("dgm", oIterator.Current.GetNamespace("dgm"))
                End If

                'on recupere l'uniquedid pour recuperer le nom des couleurs
                sColorsURI = oIterator.Current.GetAttribute("uniqueId", "")
                ' Same stripping as for the layout, leaving the colour variation name, for example
                ' accent1_5.
                sColorsURI = sColorsURI.Replace("urn:microsoft.com/office/officeart/2005/8/colors/", "")

                'récuperation de l'attribut @type de catLst/cat
                oNode = oIterator.Current.SelectSingleNode("dgm:catLst", oNavigator)
                If Not oNode Is Nothing Then
                    If oNode.MoveToChild(XPath.XPathNodeType.Element) Then
                        sColorsType = oNode.GetAttribute("type", "")
                    End If
                End If
            End If

            'style theme
            'la variable dgm a deja ete set 
            oIterator = oDoc.Select("/pkg:package/pkg:part[@pkg:name='" & sQuickstylePath & "']/pkg:xmlData", oNavigator)

            If oIterator.MoveNext Then
                oIterator.Current.MoveToChild(XPath.XPathNodeType.Element)
                'On récupére la variable dgm 
                If oNavigator.HasNamespace("dgm") = False Then
                    oNavigator.AddNamespace("dgm", oIterator.Current.GetNamespace("dgm"))
                End If

                'on recupere l'uniquedid pour recuperer le nom du style
                'urn:microsoft.com/office/officeart/2005/8/quickstyle/    
                sQuickstyleURI = oIterator.Current.GetAttribute("uniqueId", "")
                ' The quick style is read the same way, leaving a name such as 3d1.
                sQuickstyleURI = sQuickstyleURI.Replace("urn:microsoft.com/office/officeart/2005/8/quickstyle/", "")

                'récuperation de l'attribut @type de catLst/cat
                oNode = oIterator.Current.SelectSingleNode("dgm:catLst", oNavigator)
                If Not oNode Is Nothing Then
                    If oNode.MoveToChild(XPath.XPathNodeType.Element) Then
                        sQuickstyleType = oNode.GetAttribute("type", "")
                    End If
                End If
            End If

            'Vérifie si le type de diagramme est l'organigramme et si l'Id est orgChart1
            If sLayoutType <> "hierarchy" Or sLayoutURI <> "orgChart1" Then
                ' Each criterion needs both its category type and its short name to match:
                ' hierarchy with orgChart1, accent1 with accent1_5, and 3D with 3d1; a mismatch in
                ' either one clears the flag.
                oStyleSmarArt.TypeDiagramOk = False
            End If

            'vérifie si le style de couleur est accent1 et  accent1_5
            If sColorsType <> "accent1" Or sColorsURI <> "accent1_5" Then
                oStyleSmarArt.ColorOk = False
            End If

            'Vérifie si le style est  3d1
            If sQuickstyleType <> "3D" Or sQuickstyleURI <> "3d1" Then
                oStyleSmarArt.StyleOk = False
            End If

            ' The trace logs the literal text oReturn, not the flag values.
            TraceHelp.FinTrace(Me.GetType.ToString, "StyleSmartArtOk", "oReturn")
            Return oStyleSmarArt

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "StyleSmartArtOk")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4415_StyleSmartArtOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "StyleSmartArtOk")
            Throw oEx
        Finally
            ' Nulling these locals does not delete the PowerPoint.xml copy; it remains in the
            ' lesson folder.
            oXmlDoc = Nothing
            oNavigator = Nothing
            oDoc = Nothing
            oIterator = Nothing
            oNode = Nothing
            ofileStream = Nothing
        End Try

    End Function

#End Region

#Region "Members"

    ''' <summary>
    ''' Set by SaveParamApplication at the end of PreInit, passed to SaveParamPresentation and
    ''' FinalTasks in Init and restored from in TestComplete; it stays Nothing if PreInit returned
    ''' before reaching that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enumerations"

    'Numeros des exceptions gérées par code: Plage [2031861 – 2032080]
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each value tags the wrapped exception thrown by the method of the same name, so a logged
        ''' number identifies the failing phase.
        ''' </summary>
        AU2x4415_PreInit_Error = 2031861
        AU2x4415_Init_Error = 2031862
        AU2x4415_InitComplete_Error = 2031864
        AU2x4415_PreTest_Error = 2031865
        AU2x4415_Test_Error = 2031866
        AU2x4415_TestComplete_Error = 2031867
        AU2x4415_IsSmartArtPresent_Error = 2031868
        AU2x4415_StyleSmartArtOk_Error = 2031869
    End Enum

#End Region

#Region "Structures"

    Private Structure StyleSmartArtValid

        ''' <summary>
        ''' The three flags map to Test's responses B, C and D, in that order.
        ''' </summary>
        Dim TypeDiagramOk As Boolean
        Dim ColorOk As Boolean
        Dim StyleOk As Boolean

        ''' <summary>
        ''' New(True) sets every flag to True so StyleSmartArtOk can clear them one by one;
        ''' New(False) and the parameterless form used in Test leave all three False, as for any
        ''' structure's default value.
        ''' </summary>
        Public Sub New(ByVal InitTrue As Boolean)
            If InitTrue Then
                TypeDiagramOk = True
                ColorOk = True
                StyleOk = True
            End If
        End Sub

    End Structure

#End Region


End Class
