' Drives the Word-based phases of an assigned unit manager. PreInit checks that the application is
' installed, empties the template folder, runs the common tasks and saves the Word application
' settings into pioUserParameters. Init copies the working file, opens and maximizes it, and saves
' the document settings. PreTest checks the document, its paragraph numbering and its bookmarks.
' TestComplete restores the saved settings and closes and clears the files. Because
' pioUserParameters is filled in PreInit and read by every later phase, PreInit must run first.
' Each phase rethrows WindowsApplicationException as it is and wraps any other exception with that
' phase's own error number.
#Region "Imports"

Imports System.IO

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports interopWord = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions


#End Region

''' <summary>
''' Each overridden phase returns a ReadyState. A non-Ok state from any check ends the phase early
''' and is handed back to the caller as it stands. The base implementation's state is returned only
''' when every step has passed.
''' </summary>
Friend Class AU3x4208
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"

    ''' <summary>
    ''' These values are set as ErrorNumber on the WindowsApplicationException that a phase throws
    ''' when it wraps an unexpected exception. A caller can use them to tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4208_PreInit_Error = 2021388
        AU3x4208_Init_Error = 2021390
        AU3x4208_InitComplete_Error = 2021392
        AU3x4208_PreTest_Error = 2021394
        AU3x4208_Test_Error = 2021396
        AU3x4208_TestComplete_Error = 2021398
        AU3x4208_CountTab_Error = 2022089
    End Enum

#End Region

#Region "Variables privées"


    ''' <summary>
    ''' Set by PreInit from SaveParamApplication. Init passes it to SaveParamDocument, PreTest to
    ''' IsNumberparagraphOK, and TestComplete to both restore calls. It stays Nothing until PreInit
    ''' reaches that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private sSignetA As String = "" 'Variable contenant le nom du signet
    Private sSignetB As String = "" 'Variable contenant le nom du signet

#End Region

#Region "Variables publiques"

    'Identifiant de l'AssignedUnit
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Proprietes"

    ''' <summary>
    ''' Exposes the pioPaths field. It is used as an object for SourceFilePath and FullTemplatePath.
    ''' It is also indexed with Resources, as Paths(Resources), to give the working folder that Init
    ''' copies into and PreTest and TestComplete read from.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set

    End Property

#End Region

#Region "Fonctions et sub assignés aux évènements"

#Region "PreInit"

    ''' <summary>
    ''' The installation check runs first, so nothing is deleted or saved when the application is
    ''' missing. The template folder is emptied before Init copies into it. The application settings
    ''' are captured before Init opens a document, so TestComplete can put them back.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        ' Opens the trace for this phase. A matching FinTrace call comes before the early return,
        ' both rethrows and the final return.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try


            Dim monReadyState As AssignedUnit.ReadyState

            'Test de l'installation des applications
            monReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' On a non-Ok state the method returns before emptying the folder or saving settings,
            ' so pioUserParameters keeps its previous value.
            If monReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return monReadyState
            End If

            'Suppression de tous les fichiers se trouvant dans le répertoire des templates
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramêtres de word
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Already-wrapped exceptions are rethrown with Throw. This keeps their stack trace and
            ' their original ErrorNumber instead of replacing it with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged through Trace before
            ' it is thrown.
            Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4208_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"


    ''' <summary>
    ''' Copies the source file into the working folder under its destination name, then opens that
    ''' copy in Word. The source and destination names come from the File_SourceName_1 and
    ''' File_DestinationName_1 resource keys.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim monDoc As interopWord.Document
        Dim mesFoldersInfos As FolderInfos
        Dim mesFoldersInfos2 As FolderInfos
        Dim mioFileInfo As FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Suite lors de la création de l'article, ajout du template dans le dossier spécifique de celui-ci ainsi que l'ouverture du document au démarrage.

            'Copie du ou des fichiers XML dans le dossier de travail
            mesFoldersInfos = New FolderInfos
            mesFoldersInfos.SourceFolder = Paths.SourceFilePath
            mesFoldersInfos.DestinationFolder = Paths(Resources)
            ' A single FileInfos pairs the source name with the destination name. The file is
            ' renamed as it is copied from SourceFilePath into the working folder.
            mioFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            mesFoldersInfos.FileInfosList.Add(mioFileInfo)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(mesFoldersInfos)

            'Copie du ou des fichiers XML dans le dossier template
            mesFoldersInfos2 = New FolderInfos
            ' The second copy uses the same source folder but targets the template folder that
            ' PreInit emptied. No FileInfos entries are added to its list.
            mesFoldersInfos2.SourceFolder = Paths.SourceFilePath
            mesFoldersInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(mesFoldersInfos2)

            'Ouverture du document
            monDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(mesFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The document is opened from the working folder plus File_DestinationName_1, the same
            ' name used for the first copy, so the two must stay in step. Activating it makes
            ' ActiveWindow below refer to this document's window.
            monDoc.Activate()

            'Agrandissement de la fenêtre de l'application
            If Not monDoc Is Nothing Then
                ' Maximizes the Word window only when a document object came back from Open.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = interopWord.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramêtres de word
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tâches communes
            My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4208_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally

            ' Runs on success and on failure, clearing the local references to the folder, file
            ' and Word document objects.
            mesFoldersInfos = Nothing
            mioFileInfo = Nothing
            mesFoldersInfos2 = Nothing
            monDoc = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function


#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs its checks in a fixed order: common tasks, activating Word, fetching the working
    ''' document by the same path Init opened, then the active-document, numbering and bookmark
    ''' checks. The first non-Ok state is returned and the later checks are skipped. The numbering
    ''' check relies on the settings PreInit saved.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim monDoc As interopWord.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


            Dim OReadyState As AssignedUnit.ReadyState
            Dim monTableauBoomarkNames() As String

            ''''''''''''''''''''''''''''' OPERATIONS COMMUNES ''''''''''''''''''''''''''''''

            'Tâches communes
            OReadyState = My.Component.PreTest.CommonTasks(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OReadyState
            End If


            ''''''''''''''''''''''''''''' OPERATIONS SPECIFIQUES ''''''''''''''''''''''''''''''

            My.Component.ApplicationManager.Activate()

            ' Récupération du document pour les tests ultérieurs
            OReadyState = My.Component.PreTest.GetDocument(Resources, monDoc, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument fills monDoc through its argument. The following checks use that
            ' instance, so this result must be Ok before they run.
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OReadyState
            End If

            ' Test de l'activation du document

            OReadyState = My.Component.PreTest.IsDocumentActive(Resources, monDoc)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OReadyState
            End If

            'Test de la numérotation du paragraphe'
            OReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, monDoc, pioUserParameters)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return OReadyState
            End If

            'Test des signets
            monTableauBoomarkNames = New String(3) {"e01", "s01", "s02", "t01"}
            OReadyState = My.Component.PreTest.IsBookmarkOK(Resources, monDoc, monTableauBoomarkNames)

            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return OReadyState
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4208_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            ' Clears the local document reference whatever the outcome of the checks.
            monDoc = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function


#End Region


#Region "TestComplete"

    ''' <summary>
    ''' Undoes what PreInit and Init set up. Document settings are restored before the working file
    ''' is closed, other open files are closed next, application settings are restored after that,
    ''' and finally the working and template folders are cleared.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        Try


            Dim OReadyState As AssignedUnit.ReadyState

            ''''''''''''''''''''''''''''' OPERATIONS COMMUNES ''''''''''''''''''''''''''''''

            OReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state still triggers the folder cleanup before the method returns.
                ' If that cleanup fails, its state is returned instead of the original one. Any
                ' other non-Ok state returns at once with no cleanup.
                If OReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Passes the working folder and the template folder, the same two folders that
                    ' Init copied into.
                    Dim OCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If OCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return OCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OReadyState
            End If

            ' Restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers ouverts
            OReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' RestoreParamDocument and CloseWorkingFile return nothing that is checked here. Only
            ' CloseOtherFiles can stop the sequence, and if it does, the application settings are
            ' not restored and the folders are not cleared.
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OReadyState
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Suppression de tous les fichiers contenu dans les répertoires Jalralor
            OReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Runs last, after every file has been closed and the application settings restored.
            If OReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4208_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every cleanup step returned Ok, and the base class then supplies the
        ' final state.
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

End Class
