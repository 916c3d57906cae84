Imports office = Microsoft.Office.Core
Imports pwp = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.IO

''' <summary>
''' Cette classe créée une nouvelle présentation et crée un message sur la première diapositive
''' </summary>
Friend Class AU2x4317
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Je déclare mon enumération
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' There is one number per phase, in consecutive order, and each is set on the
        ''' WindowsApplicationException that wraps an unexpected error of that phase.
        ''' </summary>
        AU2x1317_PreInit_Error = 2031626
        AU2x1317_Init_Error = 2031627
        AU2x1317_InitComplete_Error = 2031628
        AU2x1317_PreTest_Error = 2031629
        AU2x1317_Test_Error = 2031630
        AU2x1317_TestComplete_Error = 2031631
    End Enum

    ''' <summary>
    ''' Je déclare mon objet de sauvegarde des paramètres utilisateurs
    ''' </summary>
    ''' <remarks>
    ''' J'isole tous ce qui concerne la sauvegarde des paramètres
    ''' </remarks>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Cette propriété renvoit le Guid de l'unité assignée
    ''' </summary>
    ''' <returns>System.Guid</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Je redéfinis la propriété Paths du composant pour lui mettre les propriétés de cette AU
    ''' </summary>
    ''' <value>Powerpoint.Component.Paths</value>
    ''' <returns>Powerpoint.Component.Paths</returns>
    Protected Shadows Property Paths() As V2007.Powerpoint.Component.Paths
        Get
            ' The base field is cast on every read, so it must hold a V2007 Paths object or
            ' the getter throws.
            Return CType(pioPaths, V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As V2007.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Procedure à faire avant que l'unité soit mise en place
    ''' </summary>
    ''' <remarks>
    ''' Cette procédure n'est pas appelée pour une unité assignée utilisateur
    ''' </remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim lcoReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'J'initialise l'objet de sauvegarde des paramètres utilisateurs
            'Je vérifie que Powerpoint est installé
            lcoReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If the application is not installed, the method returns before the working
            ' folder is emptied.
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return lcoReadyState
            End If
            'Je vide le répertoire de travail
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Je teste si la boite de dialogue a été fermée
            lcoReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' The working folder has already been emptied when this check can stop the method.
            If Not lcoReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return lcoReadyState
            End If
            'Je ferme le fichier tutorial
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The user settings are saved only when every check above returned Ok. On an early
            ' return the field keeps its previous value, yet Init and TestComplete read it
            ' later.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Throw without an argument keeps the stack trace and the error number set by the
            ' helper. Only other exceptions are wrapped below with this phase's number.
            Throw
        Catch ex As Exception
            Dim lcException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            lcException.ErrorNumber = AU2x4317.enuExceptionNumber.AU2x1317_PreInit_Error
            Trace.TraceError("Error : " & lcException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw lcException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base result is returned only after every check above returned Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Procedure de mise en place de l'unité 
    ''' </summary>
    ''' <remarks>Initialisation des composants propres à l'unité assignée, et de la présentation utilisateur</remarks>
    ''' <remarks>Cette procédure n'est pas appelée pour une unité assignée utilisateur</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos, pioFInfos As FolderInfos
        Dim pioPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            pioFolderInfos = New FolderInfos
            'Je déclare les dossiers source et destination
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)
            'Je créé le lien vers le fichier source et le fichier destination
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Je remplis donc mes propriétés avec le contenu récupéré dans mes ressources
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            'Je lance la copie de mes fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)
            ' Presentations.Open shows a window by default, so ActiveWindow at the maximize
            ' step is the presentation just opened.
            My.Component.ApplicationManager.Application.Activate()
            'J'ouvre la présentation
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Path.GetFullPath((Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))))
            'Je redimensionne la fenêtre de présentation
            If Not pioPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = pwp.PpWindowState.ppWindowMaximized
            End If

            'Je sauvegarde les paramètres
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ' The same settings object saved in PreInit and updated above is handed on here,
            ' and TestComplete later restores from it.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim lcException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            lcException.ErrorNumber = AU2x4317.enuExceptionNumber.AU2x1317_Init_Error
            Trace.TraceError("Error : " & lcException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw lcException
        Finally
            ' Clearing the variables drops only these references; the working presentation
            ' stays open for the learner.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFInfos = Nothing
            pioPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Procedure de mise en place du test
    ''' </summary>
    ''' <remarks>Modification des objets dans le document utilisateur</remarks>
    ''' <remarks>Cette procédure n'est pas appelée pour une unité assignée utilisateur</remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' With no open presentation nothing is tagged or saved, and the base result is
            ' still returned. Slide 1 is shown before tagging, and the FileSave comes last so
            ' the tags are written to the file that PreTest checks.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                'Je traite les éléments généraux
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                'J'affiche de preference la diapositive sur laquelle je veux travailler
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
                'Je persiste mes tags
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
                'Je sauvegarde la présentation pour tout mémoriser
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim lcException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            lcException.ErrorNumber = AU2x4317.enuExceptionNumber.AU2x1317_InitComplete_Error
            Trace.TraceError("Error : " & lcException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw lcException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Procedure à faire avant que le test soit lancé
    ''' </summary>
    ''' <remarks>
    ''' Cette procedure vérifie que le fichier est là avant qu'il ne soit lancé
    ''' </remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lpoPresentation As Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Dim lcoReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            'Je vérifie que la premiere diapositive de ma présentation de projet existe
            lcoReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first non-Ok state unchanged, and the later checks are
            ' skipped.
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lcoReadyState
            End If
            'J'active le logiciel
            My.Component.ApplicationManager.Activate()
            'Je teste si la présentation est ouverte
            lcoReadyState = My.Component.PreTest.GetPresentation(Resources, lpoPresentation, Path.GetFullPath((Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))))
            ' The checks below receive lpoPresentation after this call; until then it is
            ' Nothing, so this check must stay ahead of them.
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lcoReadyState
            End If
            'Je vérifie si la présentation attendue est la présentation active
            lcoReadyState = My.Component.PreTest.IsPresentationActive(Resources, lpoPresentation)
            If Not lcoReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lcoReadyState
            End If
            'Je vérifie si les tags sont présents sur toutes les diapositives
            'Je vérifie si mes objets utiles sont toujours sur les bons tags
            lcoReadyState = My.Component.PreTest.TagOk(Resources, lpoPresentation)
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lcoReadyState
            End If
            'Je vérifie que le nombre de diapositives est toujours conforme
            lcoReadyState = My.Component.PreTest.SlidesOk(Resources, lpoPresentation, 4)
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lcoReadyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim lcException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            lcException.ErrorNumber = AU2x4317.enuExceptionNumber.AU2x1317_PreTest_Error
            Trace.TraceError("Error : " & lcException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw lcException
        Finally
            ' Only the reference is released; the presentation is not closed here.
            lpoPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Procedure de test
    ''' </summary>
    ''' <param name="result">Résultat du test : donne un score (sur 100) et un message d'analyse</param>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim lvarTriangle As Integer = 0
        Dim lvarTitre As Integer = 0
        Dim lcoTools As New Tools.Common
        Dim lpoPresentation As Presentation = Nothing
        Dim lpoInfosTag As Tools.Tag.ShapeState
        Dim lpoTag As New Tools.Tag

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The result passed in by the caller is always replaced, so its earlier score and
        ' message are dropped.
        result = New Interfaces.AssignedUnit.Result()

        ' This read is outside the Try, so a failure here is not wrapped with Test_Error. The
        ' shape lookups read ActivePresentation again, while the measures are read through
        ' this variable.
        lpoPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Je teste si les éléments sont présents sur la diapositive 
            lpoInfosTag = lpoTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)
            lvarTriangle = lpoInfosTag.ShapeIndex
            ' When LessShape is set, the returned ShapeIndex is not used.
            If lpoInfosTag.LessShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' Every scoring outcome, pass or fail, returns an Ok state. The state only
                ' says the test ran, and the verdict is carried by result.Score and
                ' result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Je teste si le calque triangle est bien placé dans l'ordre des calques
            If lpoInfosTag.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_Z")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Je teste si le calque titre existe
            lpoInfosTag = lpoTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTitle"), False)
            lvarTitre = lpoInfosTag.ShapeIndex
            If lpoInfosTag.LessShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Je teste si les valeurs d'alignement sont bonnes
            If Not Math.Round(lpoPresentation.Slides(1).Shapes(lvarTriangle).Left, 2) = Convert.ToDouble(lcoTools.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTriangle"))) Or _
                Not Math.Round(lpoPresentation.Slides(1).Shapes(lvarTriangle).Top, 2) = Convert.ToDouble(lcoTools.convertDecimalSeparator(Resources.GetStringValue("Var_TopTriangle"))) Or _
                Not Math.Round(lpoPresentation.Slides(1).Shapes(lvarTriangle).Width, 2) = Convert.ToDouble(lcoTools.convertDecimalSeparator(Resources.GetStringValue("Var_WidthTriangle"))) Or _
                Not Math.Round(lpoPresentation.Slides(1).Shapes(lvarTriangle).Height, 2) = Convert.ToDouble(lcoTools.convertDecimalSeparator(Resources.GetStringValue("Var_HeightTriangle"))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' For the title only Left and Top are compared, so its width and height may be
            ' anything.
            If Not Math.Round(lpoPresentation.Slides(1).Shapes(lvarTitre).Left, 2) = Convert.ToDouble(lcoTools.convertDecimalSeparator(Resources.GetStringValue("Var_LeftTitle"))) Or _
                 Not Math.Round(lpoPresentation.Slides(1).Shapes(lvarTitre).Top, 2) = Convert.ToDouble(lcoTools.convertDecimalSeparator(Resources.GetStringValue("Var_TopTitle"))) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Je teste si ma Shape Triangle est positionnée en dessous du Titre
            If (lvarTitre < lvarTriangle) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The full score is given only when all the checks above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            ' Exceptions that already carry an error number are rethrown unchanged.
            Throw
        Catch ex As Exception
            Dim lcException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            lcException.ErrorNumber = AU2x4317.enuExceptionNumber.AU2x1317_Test_Error
            Trace.TraceError("Error : " & lcException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw lcException
        Finally
            'Je libére la mémoire
            lpoPresentation = Nothing
            lpoTag = Nothing
            lpoInfosTag = Nothing
            lcoTools = Nothing
        End Try
        ' This point is reached only after a full pass, because every failing check returned
        ' earlier.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Procedure à faire après que le test soit terminé, avant que le test ne soit définitivement lancé
    ''' </summary>
    ''' <remarks>
    ''' Cette procedure vérifie que le fichier n'est plus ouvert
    ''' </remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim lcoReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Je vérifie si l'utilisateur a bien terminé et enregistré la présentation
            'Ferme le fichier en enregistrant les modifications
            lcoReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers closing the files in the working folders, and None is
                ' then returned unless that closing fails. Any other non-Ok state is returned
                ' without closing anything.
                If lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lcoReadyStateClose As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not lcoReadyStateClose.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return lcoReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lcoReadyState
            End If

            'Je restaure les paramètres
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            lcoReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips RestoreParamApplication, the folder cleanup and the quit
            ' below.
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lcoReadyState
            End If
            'Je restaure la présentation d'Office
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' The working folders are closed once more after the restore; a non-Ok state here
            ' skips quitting the application.
            lcoReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not lcoReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lcoReadyState
            End If
            'Je ferme l'application
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim lcException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            lcException.ErrorNumber = AU2x4317.enuExceptionNumber.AU2x1317_TestComplete_Error
            Trace.TraceError("Error : " & lcException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw lcException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
