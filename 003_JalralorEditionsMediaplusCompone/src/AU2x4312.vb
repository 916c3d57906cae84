Option Strict On
Option Explicit On

Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Friend Class AU2x4312
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des variables"

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of PreInit, then used by Init and restored in
    ''' TestComplete. It stays Nothing until PreInit reaches that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Declaration des membres"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Informations
            ' Guid identifiant l'unité
            Return New System.Guid()
        End Get

    End Property

    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Les événements"

    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Only the first member has an explicit value and each later one adds 1: PreInit_Error
        ''' 2031571, Init_Error 2031572, up to TestComplete_Error 2031576. Inserting a member in
        ''' the middle shifts every number after it.
        ''' </summary>
        AU2x1312_PreInit_Error = 2031571
        AU2x1312_Init_Error
        AU2x1312_InitComplete_Error
        AU2x1312_PreTest_Error
        AU2x1312_Test_Error
        AU2x1312_TestComplete_Error
    End Enum

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérification si l'application est installée et active
            Dim ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state returns before the temp folder is emptied, processes are
            ' handled or settings are saved, so nothing is changed when the application is not
            ' ready.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
                Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ReadyState

            ' On vide le dossier temp contenant les fichiers temporaires
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' On vérifie qu'aucune dialogue box est ouverte
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
                Then TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return ReadyState

            ' Tueur de processus
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch e As WindowsApplicationException

            ' An exception that is already a WindowsApplicationException is rethrown with
            ' Throw, so it keeps its own ErrorNumber and stack. Any other exception is wrapped
            ' with the number for this phase.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x1312_PreInit_Error)
            Trace.TraceError("Error : " + e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' This is reached only when every check above returned Ok. The base result then
        ' becomes the state of the unit.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Copie des fichiers temporaires necessaires à l'execution
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Ouverture d'une présentation
            My.Component.ApplicationManager.Application.Activate()

            ' The full path here must match the one PreTest passes to GetPresentation:
            ' Paths(Resources) combined with File_DestinationName_1.
            pPresentation = My.Component.ApplicationManager.Application.Presentations.Open(FileName:=Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), ReadOnly:=MsoTriState.msoFalse, Untitled:=MsoTriState.msoFalse, WithWindow:=MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation. ActiveWindow is
            ' then the window of that presentation.
            If Not pPresentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            ' Sauvegarde des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' Taches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x1312_Init_Error)
            Trace.TraceError("Error : " + e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            ' This drops only the local reference. The presentation stays open for the
            ' learner.
            pPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' With no presentation open, tagging and saving are skipped and the base result is
        ' still returned. FileSave comes after TagShapes so that the tags are written to the
        ' file that TagOk later reads.
        Try

            ' Si il y a au moins une presentation instancié on est en mode ouverture d'un document existant
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Taches communes
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Selectionne l'onglet normal
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

                ' Tag des éléments de la présentation
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' Sauvegarde du fichier
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x1312_InitComplete_Error)
            Trace.TraceError("Error : " + e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Taches communes
            Dim ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its own non-Ok state at once. Later checks therefore run
            ' only after earlier ones passed, for example TagOk and SlidesOk only once a
            ' presentation was found and is active.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ReadyState

            My.Component.ApplicationManager.Activate()

            ' Recupere l'objet presentation
            ReadyState = My.Component.PreTest.GetPresentation(Resources, pPresentation, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ReadyState

            ' Vérifie que la presentation est active
            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, pPresentation)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ReadyState

            ' Vérifie le tag de la présentation active
            ReadyState = My.Component.PreTest.TagOk(Resources, pPresentation)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ReadyState

            ' Vérifie le nombre de diapos
            ReadyState = My.Component.PreTest.SlidesOk(Resources, pPresentation, 4)
            ' SlidesOk receives 4 as the expected number of slides.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return ReadyState

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x1312_PreTest_Error)
            Trace.TraceError("Error : " + e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            pPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Variables
        Dim iShapeIndex As Integer
        Dim pPresentation As Presentation = Nothing
        Dim oResult As Tools.Tag.ShapeState
        Dim txtTag As New Tools.Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' This lookup is outside the Try, so an exception here propagates as is, without the
        ' Test_Error number.
        pPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' On verifie que la forme a été modifiée
            oResult = txtTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTitle"), True)
            ' iShapeIndex is only used after LessShape has been checked. When shapes are
            ' missing, the method returns before any Shapes.Item lookup.
            iShapeIndex = oResult.ShapeIndex
            ' A wrong answer is still a completed test. Score 0 is returned with an Ok
            ' state, and only exceptions report a failure of the unit itself.
            If oResult.LessShape = True Then
                'Erreur- Manque des formes dans la diapositive
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie que le texte de la forme a été modifée
            If pPresentation.Slides.Item(1).Shapes.Item(iShapeIndex).TextFrame.HasText = MsoTriState.msoFalse Then
                'Erreur- Texte vide
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie l'effet de texte appliqué à la forme
            If pPresentation.Slides.Item(1).Shapes.Item(iShapeIndex).TextEffect.PresetTextEffect <> MsoPresetTextEffect.msoTextEffect24 Then
                'Erreur-Mauvais style
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si c'est ok : 
            result.Score = 100
            ' This is reached only when all three checks passed, so a score of 100 always
            ' comes with HtmlWellDone.
            result.Message = Resources.HtmlWellDone

        Catch e As WindowsApplicationException
            Throw
        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x1312_Test_Error)
            Trace.TraceError("Error : " + e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            pPresentation = Nothing
            oResult = Nothing
            txtTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Taches communes
            Dim ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Only a None state closes the files in the Jalralor folders before returning.
            ' Any other non-Ok state returns without closing anything.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If ReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Fermeture de tous les fichiers (Et sauvegarde des données utilisateurs)
                    Dim returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If closing fails, its state is returned instead of the None from
                    ' CommonTasks.
                    If returnState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
                        Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return returnState
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Restituer les parametres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' Fermeture du fichier traité
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers qui peuvent, éventuellement, avoir été ouverts par l'utilisateur
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The presentation parameters are restored before the working file closes. The
            ' application parameters are restored only after CloseOtherFiles succeeds, so
            ' returning here leaves them unrestored.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
                Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return ReadyState

            ' Restituer les parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' On vérifie qu'aucun fichier de type presentation n'est ouvert dans un dossier Jalralor
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The sweep of the Jalralor folders runs after the settings are restored. A
            ' non-Ok state here returns before QuitAppForHiddenPresentation runs.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
                Then TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return ReadyState

            ' Si une presentation cachée est ouverte on quite l'appli
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU2x1312_TestComplete_Error)
            Trace.TraceError("Error : " + e.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class
