#Region " Imports (importation de namespace) "


Imports System.IO
Imports System
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.MediaplusType
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports msWord = Microsoft.Office.Interop.Word
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.Windows.Forms

#End Region
#Region " Namespace "

#End Region

Friend Class AU3x4306

    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Identification number of the component within the Enicode framework"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Filled in PreInit and read again in every later phase. It stays Nothing if PreInit returned
    ''' early or failed.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Records whether the Find/Replace dialog was open when PreTest started, so PreTest can reopen
    ''' it.
    ''' </summary>
    Private bFindDialog As Boolean

#Region " Exception Numbers (Numero d'erreurs de ce module)"

    ''' <summary>
    ''' There is one number per phase, in consecutive order. Each is set on the wrapping exception
    ''' so the failing phase can be told from the error alone.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4306_PreInit_Error = 2021375
        AU3x4306_Init_Error = 2021376
        AU3x4306_InitComplete_Error = 2021377
        AU3x4306_PreTest_Error = 2021378
        AU3x4306_Test_Error = 2021379
        AU3x4306_TestComplete_Error = 2021380
    End Enum

#End Region

#Region "Properties (proprietés de ce module)"

#Region "Gestion des variables locales"
    ''' <summary>
    ''' Shadows hides the base member of the same name. Reads and writes here go through pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region "Public Methods (methodes de ce module)"

#Region "Module De Traitement Du Produit"

#Region "PreInit (préinitialisation de la classe)"

    ''' <summary>
    ''' Prepares the exercise. It checks that the application is installed, empties the working
    ''' template folder, runs the common tasks and saves the user's application settings. A state
    ''' other than Yes is returned at once, and MyBase.PreInit is then never reached.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim prsReadyState As AssignedUnit.ReadyState
        Dim poDialogbox As DialogBox = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

        Try

            'Vérifie si l'application est installée
            prsReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return prsReadyState
            End If

            'Vide le répertoire de travail
            BaseComponent.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Effectue les taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des parametres de configuration de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

            ' Exceptions already of this type are rethrown with Throw, which keeps their stack and
            ' error number. Any other exception is wrapped below with this phase's own number.
            Throw 'On remonte l'erreur

        Catch ex As Exception
            Dim poExceptionWA As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.[GetType]().ToString(), ex)
            poExceptionWA.ErrorNumber = enuExceptionNumber.AU3x4306_PreInit_Error    'numéro d'erreur propre a la methode générant l'erreur   
            Trace.TraceError("Error : " + poExceptionWA.ToString())
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")  'Pour la fin de fonction

            Throw poExceptionWA 'On remonte l'erreur

        Finally
            poDialogbox = Nothing
        End Try

        'Logger la trace
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

        'Passer au composant suivant
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init (initialisation de la classe)"
    ''' <summary>
    ''' Copies the model file into the working folder, fills the template folder, then opens,
    ''' activates and maximizes the copied document.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim poModelDocument As msWord.Document = Nothing

        'Logger la trace
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")

        Dim poFileInfos As BaseComponent.FileInfos
        Dim poFolderInfosSource As BaseComponent.FolderInfos
        Dim poFolderInfosTemplate As BaseComponent.FolderInfos

        Try

            'Copie du fichier modèle dans le dossier de travail non WEB
            poFolderInfosSource = New BaseComponent.FolderInfos()
            poFolderInfosSource.SourceFolder = Paths.SourceFilePath
            poFolderInfosSource.DestinationFolder = Paths.Item(Resources)

            ' The destination name here must match the name used to open the document below and
            ' the path PreTest rebuilds.
            poFileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            poFolderInfosSource.FileInfosList.Add(poFileInfos)

            BaseComponent.FileSystem.FileCopy(poFolderInfosSource)

            'Copie des fichiers source qui ne sont pas des modèles dans le dossier de travail stocké sur le serveur 
            poFolderInfosTemplate = New BaseComponent.FolderInfos()
            poFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            poFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            BaseComponent.FileSystem.FileCopy(poFolderInfosTemplate)

            'Chargement du fichier modèle dans le context du client
            poModelDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(poFolderInfosSource.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Activation du fichier modèle pour que le client en prenne la propriété : le document en question sera fermé par le client dès la fin du test
            poModelDocument.Activate()

            If Not poModelDocument Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            'Restaure le paramétrage du modele : début
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Effectue les taches communes
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init") 'Pour la fin de fonction

            Throw 'On remonte l'erreur

        Catch ex As Exception
            Dim poExceptionWA As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), ex)
            poExceptionWA.ErrorNumber = enuExceptionNumber.AU3x4306_Init_Error    'numéro d'erreur propre a la methode générant l'erreur   
            Trace.TraceError("Error : " + poExceptionWA.ToString())
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init") 'Pour la fin de fonction

            Throw poExceptionWA 'On remonte l'erreur

        Finally

            poFolderInfosSource = Nothing
            poFileInfos = Nothing
            poFolderInfosTemplate = Nothing
            poModelDocument = Nothing
        End Try

        'Logger la trace
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")

        'Passer au composant suivant
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete (complete l'initialisation de la classe)"

    ''' <summary>
    ''' Saves the active document, then resets the selection's Find criteria to an empty text with
    ''' case-insensitive matching.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oFind As Object = Nothing

        'Logger la trace
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")

        Try

            ' ActiveDocument and Selection are read only when at least one document is open. With
            ' none open, nothing is saved or reset.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'Sauvegarde du document actif (document modèle)
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

                ' Find is reached by late binding through reflection. The property get takes no
                ' arguments, hence the empty array.
                oFind = My.Component.ApplicationManager.Application.Selection.GetType.InvokeMember("Find", Reflection.BindingFlags.GetProperty, Nothing, My.Component.ApplicationManager.Application.Selection, New Object() {})

                oFind.GetType.InvokeMember("Text", Reflection.BindingFlags.SetProperty, Nothing, oFind, New Object() {""})
                oFind.GetType.InvokeMember("MatchCase", Reflection.BindingFlags.SetProperty, Nothing, oFind, New Object() {False})
            End If


        Catch ex As WindowsApplicationException
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete") 'Pour la fin de fonction

            Throw 'On remonte l'erreur

        Catch ex As Exception
            Dim poExceptionWA As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), ex)
            poExceptionWA.ErrorNumber = enuExceptionNumber.AU3x4306_InitComplete_Error    'numéro d'erreur propre a la methode générant l'erreur   
            Trace.TraceError("Error : " + poExceptionWA.ToString())
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete") 'Pour la fin de fonction

            Throw poExceptionWA 'On remonte l'erreur

        Finally
            oFind = Nothing
        End Try

        'Logger la trace
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

        'Passer au composant suivant
        Return MyBase.InitComplete()
    End Function

#End Region

#End Region

#Region " PreTest de la classe"

    ''' <summary>
    ''' Checks the learner's document in order: document found, active, paragraph count, bookmarks.
    ''' The first state other than Yes is returned and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim poModelDocument As msWord.Document = Nothing
        Dim prsReadyState As AssignedUnit.ReadyState
        Dim poDialogbox As DialogBox = Nothing

        'Logger la trace
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")

        Dim poBookmarksList() As String


        Try
            poDialogbox = New DialogBox
            ' The dialog is closed before the common tasks and reopened only after the application
            ' is activated. This keeps it open for the learner as it was.
            bFindDialog = poDialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            If bFindDialog = True Then
                poDialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            prsReadyState = My.Component.PreTest.CommonTasks(Resources)
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return prsReadyState
            End If

            'Active l'application
            My.Component.ApplicationManager.Activate()

            'Réouvre la boite de dialogue si elle était ouverte
            If bFindDialog = True Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FindDialog")
            End If

            ' This path must be the same one Init built from Paths.Item and
            ' File_DestinationName_1. GetDocument fills poModelDocument for the checks below.
            prsReadyState = My.Component.PreTest.GetDocument(Resources, poModelDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return prsReadyState
            End If

            prsReadyState = My.Component.PreTest.IsDocumentActive(Resources, poModelDocument)
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return prsReadyState
            End If

            ' Uses the parameters saved in PreInit.
            prsReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, poModelDocument, pioUserParameters)
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return prsReadyState
            End If

            ' The names of the bookmarks IsBookmarkOK checks in the document.
            poBookmarksList = New String() {"e01", "s01"}
            prsReadyState = My.Component.PreTest.IsBookmarkOK(Resources, poModelDocument, poBookmarksList)
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return prsReadyState
            End If
        Catch ex As WindowsApplicationException
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest") 'Pour la fin de fonction

            Throw


        Catch ex As Exception
            Dim poExceptionWA As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.[GetType]().ToString(), ex)
            poExceptionWA.ErrorNumber = enuExceptionNumber.AU3x4306_PreTest_Error    'numéro d'erreur propre a la methode générant l'erreur   
            Trace.TraceError("Error : " + poExceptionWA.ToString())
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest") 'Pour la fin de fonction

            Throw poExceptionWA 'On remonte l'erreur

        Finally
            poDialogbox = Nothing
            poModelDocument = Nothing
        End Try

        'Logger la trace
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

        'Passer au composant suivant
        Return MyBase.PreTest()
    End Function
#End Region

#Region " TestComplete (finalisation du test de la classe) "
    ''' <summary>
    ''' Closes the exercise files and restores the user's settings. The dialog is closed here
    ''' without being reopened.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim prsReadyState As AssignedUnit.ReadyState
        Dim prsRestoreReadyState As AssignedUnit.ReadyState
        Dim poDialogbox As DialogBox = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")

        Try
            poDialogbox = New DialogBox
            If poDialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle) = True Then
                poDialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            prsReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Only the No state forces every file in both working folders closed. Any other state
            ' except Yes returns without closing them.
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fermeture forcée de tous les fichiers jalralor en cours
                If prsReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'fermeture de tous les fichiers des dossiers jalralor
                    prsRestoreReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                        Paths.Item(Resources),
                        Paths.FullTemplatePath(Resources),
                        Resources
                        )
                    If prsRestoreReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Logger la trace
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        ' If the forced close itself fails, its state is returned in place of the
                        ' common tasks' state.
                        Return prsRestoreReadyState
                    End If
                End If
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return prsReadyState 'on retourne l'état initial des tâches propre à ce test
            End If

            ' Restore le paramétrage du modele : fin
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Ferme le document actif au démarrage de Office
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des documents jalralor se trouvant dans les dossiers jalralor
            prsReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return prsReadyState
            End If

            'Restaure les parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'fermeture de tous les fichiers jalralor en cours
            prsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            If prsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Logger la trace
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return prsReadyState
            End If

        Catch ex As WindowsApplicationException
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete") 'Pour la fin de fonction

            Throw

        Catch ex As Exception
            Dim poExceptionWA As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.[GetType]().ToString(), ex)
            poExceptionWA.ErrorNumber = enuExceptionNumber.AU3x4306_TestComplete_Error    'numéro d'erreur propre a la methode générant l'erreur   
            Trace.TraceError("Error : " + poExceptionWA.ToString())
            'Logger la trace
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete") 'Pour la fin de fonction

            Throw poExceptionWA 'On remonte l'erreur

        Finally
            poDialogbox = Nothing
        End Try

        'Logger la trace
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

        'Passer au composant suivant
        Return MyBase.TestComplete
    End Function
#End Region

#End Region


End Class

#Region " End Namespace "
#End Region
