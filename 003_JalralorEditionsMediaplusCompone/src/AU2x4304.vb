Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component

Friend Class AU2x4304

    Inherits V1.AssignedUnit.Manager
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#Region "Enumerations "
    ''' <summary>
    ''' Enumération des numéros d'erreur 
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1304_PreInit_Error = 2031496 'Déclenchée lors de la phase de PreInit
        AU2x1304_Init_Error = 2031497 'Déclenchée lors de la phase d'Initiation
        AU2x1304_InitComplete_Error = 2031498 'Déclenchée lors de la phase d'InitialisationComplete
        AU2x1304_PreTest_Error = 2031499 'Déclenchée lors de la phase de PréTest
        AU2x1304_Test_Error = 2031500 'Déclenchée lors de la phase de Test
        AU2x1304_TestComplete_Error = 2031501 'Déclenchée lors de la phase de TestComplete
        AU2x1304_NewShapeOK_Error = 2031502 'Déclenchée lors de la vérification de la forme créée
    End Enum
#End Region

#Region "Guid du point "
    ''' <summary>
    ''' La propriété Guid 
    ''' </summary>
    ''' <returns>Guid du point</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return GUID
        End Get
    End Property

#End Region

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' CType throws if the base field holds a Paths object of another type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Aprés et Pré Test "
    ''' <summary>
    ''' La méthode PreInit permet de vérifier que l'application cible est installé sur le poste 
    ''' et vérifie que la boite de dialogue de PowerPoint 2007 est fermée avant le testcomplete.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        Dim oReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' The template folder is emptied only after the application is confirmed installed. An
            ' early return leaves it untouched.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Vide le dossier template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The settings saved here are the only copy kept by this class. Init and TestComplete
            ' both use them, so PreInit must run first or they receive Nothing.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw 'Un remontée de l’Exception WindowsApplicationException
        Catch e As Exception
            Dim WindowsApplicationException As WindowsApplicationException = _
            New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : ") + (Me.GetType.ToString), e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_PreInit_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' La méthode Init permet de copier les fichiers, ouvrir les fichiers nécessaires au test du point, les activer et 
    ''' vérifie qu'ils sont bien ouverts.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oFolderInfosList As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)

            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The source file is copied into the working folder before it is opened, so the
            ' learner always edits a fresh copy.
            FileSystem.FileCopy(oFolderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' The arguments after the path are ReadOnly = False, Untitled = False and WithWindow =
            ' True. The file has to open editable and in a window, or the learner cannot draw and
            ' ActiveWindow below has nothing to maximize.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, Me.pioUserParameters)

        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw 'Un remontée de l’Exception WindowsApplicationException
        Catch e As Exception
            Dim WindowsApplicationException As WindowsApplicationException = _
            New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : ") + (Me.GetType.ToString), e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_Init_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsApplicationException
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosList = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' La méthode Initcomplete permet de passer la page de pages de garde au cas où elle est encore présente
    '''Puis sauvegarde le fichier
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no presentation open, the slide activation, tagging and save are all skipped
            ' silently, and the phase still completes.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' On vérifie que tous les onglets communs soient fermés
                My.Component.InitComplete.CommonTasks(oPresentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)                ' activer la page de garde
                ' Tagging must come before the save so that the tags are stored in the file.
                ' PreTest checks them and NewShapeOK uses them to tell template shapes from the
                ' learner's shapes.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)     'Taggage des shapes au cas ou ils ont pas été taggés auparavant
                ' The save goes through the ribbon command, so it acts on the active presentation.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave") 'Sauvegarde le document 

            End If

        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw 'Un remontée de l’Exception WindowsApplicationException
        Catch e As Exception
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_InitComplete_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' La méthode PreTest permet de vérifier que le document soumis à la correction est présent dans le bon dossier 
    ''' et qu'il n'est pas taggé.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check stops the phase at the first state that is not Ok and returns that
            ' state unchanged.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()
            ' The presentation is looked up by the same folder and destination file name that Init
            ' copied to, so both resource keys must stay in step.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw 'Un remontée de l’Exception WindowsApplicationException
        Catch e As Exception
            Dim WindowsApplicationException As WindowsApplicationException = _
           New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : ") + (Me.GetType.ToString), e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_PreTest_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsApplicationException
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test et testComplete "

    ''' <summary>
    ''' La méthode Test permet de vérifier que l'étudiant a crée un rectangle qui est différent des formes d'organigramme
    ''' suivantes : 
    ''' 1- 61 - Organigramme : processus 
    ''' 2- 62 - Organigramme : processus alternatif
    ''' 3- 65 - Organigramme : processus prédéfini
    ''' 4- 66 - Organigramme : stockage interne 
    ''' Le point fait office de point barrière est échoue si la shape crée n'est pas conforme.
    ''' </summary>
    ''' <param name="result">Result : score + message à afficher à l'élève</param>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim NewShape As New NewShape
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result
        ' This is read outside the Try, so a failure here propagates without the
        ' AU2x1304_Test_Error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Shapes are judged only on the first slide. Any shape there that is not tagged
            ' counts, so extra shapes drawn elsewhere in the deck are ignored.
            NewShape = NewShapeOK(oPresentation)
            ' The order of checks decides which message the learner sees. More than one new shape
            ' gives response A even when one of them is a group or a flowchart shape.
            If NewShape.CountNewShape > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A group passes the count test above because it counts as one shape. It must be
            ' rejected here, before the type checks, since a group is never an AutoShape and would
            ' otherwise fall through to response C.
            If NewShape.GroupShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Zero new shapes reaches this point only because neither test above can fire without
            ' a shape.
            If NewShape.CountNewShape = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If NewShape.OrganigrammShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This also catches a single new shape that is not an AutoShape at all, such as a
            ' picture or a text box. For those shapes RectangleShape stays False.
            If NewShape.RectangleShape = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The point is all or nothing: every failing branch gives a score of 0, and each one
            ' still returns Ok so the run goes on to TestComplete.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw 'Un remontée de l’Exception WindowsApplicationException
        Catch e As Exception
            Dim WindowsApplicationException As WindowsApplicationException = _
            New WindowsApplicationException(("Une erreur est survenue durant la phase du test de la classe : ") + (Me.GetType.ToString), e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_Test_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WindowsApplicationException
        Finally
            oPresentation = Nothing
            ' NewShape is a Structure, so this only resets the fields to their defaults.
            NewShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' La méthode TestComplete fait les vérifications des shapes créés par l'élève puis restaure les paramètres de l'application
    ''' et des présentations Powerpoint 2007(paramètres l'étudiant + paramètres de l'application 
    ''' L'ensemble des fichiers qui ne sont pas taggés sont fermés.
    ''' </summary>
    ''' <returns> ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' En cas d'erreur non bloquante, on effectue un Test Complete pour garder les propriétés en l'état initial
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Presentation settings are restored before the working file is closed. Application
            ' settings are restored only after the other files have been closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' This comes last, after every file in the working folders has been closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw 'Un remontée de l’Exception WindowsApplicationException
        Catch e As Exception
            Dim WindowsApplicationException As WindowsApplicationException = _
           New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : ") + (Me.GetType.ToString), e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_TestComplete_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Fonctions privées "

    ''' <summary>
    ''' Result of scanning the first slide. Test reads the fields in a fixed order to choose a
    ''' message.
    ''' </summary>
    Private Structure NewShape
        Public GroupShape As Boolean
        Public OrganigrammShape As Boolean
        Public CountNewShape As Integer
        Public RectangleShape As Boolean
    End Structure
    ''' <summary>
    ''' Méthode créée afin de compter le nombre de shapes crées par l'étudiant, savoir si c'est un groupe, 
    ''' si c'est une forme d'organigramme ou si c'est un rectangle.
    ''' </summary>
    ''' <param name="oPresentation">Type de document de l'étudiant Powerpoint 2007</param>
    ''' <returns>oReturn</returns>
    ''' <remarks></remarks>
    Private Function NewShapeOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As NewShape

        Dim oReturn As New NewShape
        Dim i As Integer
        Dim iShapeType As Integer
        Dim oTag As New Tools.Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "NewShapeOK")

        Try
            ' Initialisation des variables de retour de la fonction
            oReturn.CountNewShape = 0
            oReturn.GroupShape = False
            oReturn.OrganigrammShape = False
            oReturn.RectangleShape = False

            ' On parcourt toutes les shapes de la première page de la présentation
            For i = 1 To oPresentation.Slides(1).Shapes.Count
                ' Si la shape n'est pas taguée, c'est la shape crée par l'utilisateur
                If oTag.CheckTag(oPresentation.Slides(1).Shapes(i), "") Then
                    ' On vérifie que la shape n'est pas un groupe
                    If oPresentation.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        oReturn.GroupShape = True
                    End If

                    ' Every shape that passes the tag check is counted, whatever its kind, so the
                    ' count covers groups, pictures and text boxes too.
                    oReturn.CountNewShape = oReturn.CountNewShape + 1

                    ' Vérification du type de la forme automatique créée
                    If oPresentation.Slides(1).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape Then
                        ' AutoShapeType is read only for AutoShapes. A flowchart shape sets
                        ' OrganigrammShape and never RectangleShape, so for a single shape at most
                        ' one of the two flags is True.
                        iShapeType = oPresentation.Slides(1).Shapes(i).AutoShapeType
                        If iShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartProcess Or iShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartAlternateProcess Or iShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartPredefinedProcess Or iShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeFlowchartInternalStorage Then
                            oReturn.OrganigrammShape = True
                        End If

                        If iShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                            oReturn.RectangleShape = True
                        End If
                    End If
                End If
            Next i

            TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK", "oReturn")
            Return oReturn
        Catch WAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw 'Un remontée de l'Exception WindowsApplicationException
        Catch e As Exception
            ' Capture des erreurs inattendues
            Dim WindowsApplicationException As WindowsApplicationException = _
                New WindowsApplicationException(("Une erreur est survenue durant la vérification de la fonction NewShapeOK du point : ") + (Me.GetType.ToString), e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1304_NewShapeOK_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "NewShapeOK")
            Throw WindowsApplicationException
        Finally
            oTag = Nothing
        End Try
    End Function
#End Region

End Class
