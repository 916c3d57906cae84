Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core

''' <summary>
''' Classe assignée aux unités d'apprentissage '2x4521', domaine : "Utilisation du diaporama en mode automatique"
''' </summary>
''' <remarks>Hérite de la classe 'AssignedUnit.Manager' du 'Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1'</remarks>
''' <history>
'''		10/10/2006 Version initiale
''' </history>
Friend Class AU2x4521
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ' champs privés
    Private pioUserParameters As Tools.UserParameters

    ' propriétés publiques
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ' propriétés protégées
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field pioPaths is exposed with the component's Paths type. CType raises an
            ' error if the field holds another type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ' méthodes publiques
    ''' <summary>
    ''' Pré-initialisation de la classe
    ''' </summary>
    ''' <returns>Variable de type ReadyState.EnuReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/10/2006 Version initiale
    ''' 05/12/2006 Modification
    ''' </history>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim iocReadyState As AssignedUnit.ReadyState

            iocReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each early return calls FinTrace first, so every DebutTrace is paired with a
            ' FinTrace on every exit path.
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iocReadyState
            End If

            ' vider le dossier template
            ' il le faut sinon la suite échoue
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            iocReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iocReadyState
            End If

            ' tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'récupérer les paramètres utilisateurs de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager))

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' WindowsApplicationException is rethrown unchanged, so it keeps the error number set
            ' where it was raised. Only other exceptions get this phase's number.
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped with the original as inner exception and traced as an
            ' error before being thrown.
            Dim wae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x4521_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every check above returned Ok. The parameters
        ' saved here are restored in TestComplete.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>Variable de type ReadyState.EnuReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/10/2006 Version initiale
    ''' 10/10/2006 Reprise de la gestion des erreur
    ''' </history>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iocFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim iocFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim iocFolderInfosTmp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim iocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Création de l'objet FolderInfos
            iocFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            'Affectation de la valeursà l'objet FolderInfos
            iocFolderInfos.SourceFolder = Paths.SourceFilePath()
            ' The copy target and the folder later opened, looked up and closed are all derived
            ' from DestDir(Resources).
            iocFolderInfos.DestinationFolder = Paths(Resources)

            '---------------------------------------------------------------------------------
            'Création des objets FileInfos : Gestion des fichiers à copier
            '---------------------------------------------------------------------------------
            iocFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            'Ajout des objets FileInfos dans l'objet FolderInfos
            iocFolderInfos.FileInfosList.Add(iocFileInfos)

            'La méthode FileCopy permet de copier les fichiers.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(iocFolderInfos)

            ' CHARGEMENT DU FICHIER
            ' On active la fenêtre d'Application
            My.Component.ApplicationManager.Application.Activate()

            ' Open arguments: not read-only, not untitled, with a window. The learner edits the
            ' copy under its own name. This path must match the path PreTest builds from DestDir
            ' and File_DestinationName_1.
            iocPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(iocFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' ActiveWindow is taken to be the window of the presentation just opened. When Open
            ' returns Nothing, the window is left as it is.
            If (Not (iocPresentation Is Nothing)) Then
                ' afin que la présentation soit visible
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' sauvegarder les paramètres utilisateurs de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Tâches communes
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim wae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x4521_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Clearing the locals drops these references only; it does not close the presentation.
            iocFolderInfos = Nothing
            iocFileInfos = Nothing
            iocFolderInfosTmp = Nothing
            iocPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init is reached only when the copy, open and parameter steps all completed
        ' without an exception.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Finalise l'initialisation de la classe
    ''' </summary>
    ''' <returns>Variable de type ReadyState.EnuReadyState</returns>
    ''' <remarks></remarks>
    ''' <history> 
    ''' 02/10/2006 Version initiale
    ''' 10/10/2006 Reprise de la gestion des erreurs
    ''' </history>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim iowaExcept As Exceptions.WindowsApplicationException
        Dim ioException As System.Exception
        Dim wae As Exceptions.WindowsApplicationException

        Try
            ' When no presentation is open, nothing is done here and the base InitComplete still
            ' runs.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Tâches communes
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Affichage de la première diapositive en mode normal
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                ' This runs the built-in Save command on the active presentation, after slide 1 is
                ' shown in Normal view.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch iowaExcept
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ioException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioException)
            wae.ErrorNumber = enuExceptionNumber.AU2x4521_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Méthode de pré-test de la classe
    ''' </summary>
    ''' <returns>Variable de type ReadyState.EnuReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/10/2006 Version initiale
    ''' 10/10/2006 Reprise de la gestion des erreurs
    ''' </history>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim iocReadyState As AssignedUnit.ReadyState

            ' Tâches communes
            iocReadyState = My.Component.PreTest.CommonTasks(Resources)
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            My.Component.ApplicationManager.Activate()
            ' on recherche la présentation grâce au nom stocké dans la ressource 'File_DestinationName_1'
            iocReadyState = My.Component.PreTest.GetPresentation(Resources, iocPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            ' indique si la présentation est la présentation active
            iocReadyState = My.Component.PreTest.IsPresentationActive(Resources, iocPresentation)
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            ' recherche le tag JALRALOR pour voir si le fichier est bon
            iocReadyState = My.Component.PreTest.TagOk(Resources, iocPresentation)
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

            ' test sur le nombre et la position des diapositives
            iocReadyState = My.Component.PreTest.SlidesOk(Resources, iocPresentation, 7)
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iocReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim wae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x4521_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            iocPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>Variable de type ReadyState.EnuReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 02/10/2006 Version initiale
    ''' 10/10/2006 Reprise de la gestion des erreurs
    ''' </history>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iocPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Result is assigned first, so the caller's reference holds a fresh Result even if grading
        ' then throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' The slideshow settings are read from whichever presentation is active, not from the file
        ' path. The path, tag and slide count checks in PreTest are what tie this to the copied
        ' practice file.
        iocPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Question 10 - Lancement de la présentation
            If (iocPresentation.SlideShowSettings.NamedSlideShows.Count) > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                ' The ready state stays Ok even with a score of 0. The ready state reports whether
                ' grading ran, and the score reports the learner's answer.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf (iocPresentation.SlideShowSettings.RangeType = Microsoft.Office.Interop.PowerPoint.PpSlideShowRangeType.ppShowAll) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                'Question 11 - Diapositives à afficher
            ElseIf (iocPresentation.SlideShowSettings.EndingSlide <> 4) Or (iocPresentation.SlideShowSettings.StartingSlide <> 1) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                'Question 12  - Délai d'affichage
            Else
                ' This is reached only when the range is exactly 1 to 4, so only those slides are
                ' checked for Hidden. Slides is indexed from 1. If an index is missing, the error
                ' is wrapped below with AU2x4521_Test_Error.
                For i As Integer = 1 To 4
                    ' Only msoTrue counts as hidden. Any other value is treated as shown.
                    If iocPresentation.Slides(i).SlideShowTransition.Hidden = MsoTriState.msoTrue Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If
            ' This is reached only when no branch returned, so the score is always either 0 or
            ' 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim wae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x4521_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            iocPresentation = Nothing
        End Try

        ' The "Ok" trace is written only on the success path. Failing branches trace their message
        ' key instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Tâches communes
            Dim iocReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, the practice files are closed before returning. Other non-Ok states
                ' return without closing anything. If closing fails, its state is returned instead
                ' of None.
                If iocReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' fermeture d'une éventuelle instance du TP de JALRALOR
                    ' dans 'KillTPs'/Dossiers JALRALOR
                    Dim iocCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' The close result replaces the None only when it is itself not Ok.
                    If iocCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return iocCloseReadyState
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState

            End If

            ' récupérer les paramètres utilisateurs de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' fermeture du document actuel
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture de tous les documents avant affectation du template
            iocReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here stops before the application parameters are restored and before
            ' QuitAppForHiddenPresentation runs.
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState
            End If

            ' récupérer les paramètres utilisateurs de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' fermeture d'une éventuelle instance du TP de JALRALOR
            ' dans 'KillTPs'/Dossiers JALRALOR
            iocReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure here returns before QuitAppForHiddenPresentation, so the application is
            ' not quit on this path.
            If iocReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iocReadyState
            End If

            ' quitte l'application, si elle a été lancée pour ouvrir un fichier caché
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim wae As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x4521_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ' numéros d'erreur
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own number, in the order the phases run, so a logged error shows
        ''' which phase failed.
        ''' </summary>
        AU2x4521_PreInit_Error = 2032010
        AU2x4521_Init_Error = 2032011
        AU2x4521_InitComplete_Error = 2032012
        AU2x4521_PreTest_Error = 2032013
        AU2x4521_Test_Error = 2032014
        AU2x4521_TestComplete_Error = 2032015
    End Enum

End Class ' AU2x4521
