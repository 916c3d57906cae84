Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports PluginComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Assigned-unit manager for one Word exercise. The base class drives the steps PreInit, Init,
''' InitComplete, PreTest and TestComplete in turn. Each step traces its start and end. Each step
''' rethrows WindowsApplicationException unchanged and wraps any other exception with its own error
''' number.
''' </summary>
Friend Class AU3x4917
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Only the first member has a value, and each later one adds one: PreInit 2022083, Init
    ''' 2022084 and so on up to TestComplete 2022088. Inserting or reordering members shifts every
    ''' number after that point.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4917_PreInit_Error = 2022080 + 3
        AU3x4917_Init_Error
        AU3x4917_InitComplete_Error
        AU3x4917_PreTest_Error
        AU3x4917_Test_Error
        AU3x4917_TestComplete_Error
    End Enum
    ' **********************************************************************************
    ' * PRIVATE MEMEBERS
    ' **********************************************************************************
    Private pioUserParameters As Tools.UserParameters
    '*************************************************************************************
    ' * CONSTRUCTOR
    '*************************************************************************************
    '---------------------------------------------------------------------------------------
    ' Method : New
    ' Purpose : constructeur
    ' Interface : /
    ' Dépendance(s) : /
    '---------------------------------------------------------------------------------------
    Public Sub New()
        ' Appel de la classe de base
        MyBase.New()
    End Sub

    '*************************************************************************************
    ' * PROPERTIES
    ' *************************************************************************************
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ' Classe de gestion des chemins des les 
    Protected Property Paths() As Component.Paths
        Get
            ' The base field pioPaths is converted with CType, so the conversion fails if it holds
            ' a value that cannot become Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ' *************************************************************************************
    ' * METHODS
    ' *************************************************************************************
    '*************************************************************************************
    '---------------------------------------------------------------------------------------
    ' Method : PreInit
    ' Purpose : Définit l'état de l'ordinateur en pré-installant toute les applications
    ' necessaires pour la mise à jour de l'UT.
    ' Interface : /
    ' Dépendance(s) : /
    '---------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' On vérifie d'abord si l'application est installée
            Dim preInitState As ReadyState
            ' If the application is not installed, that state is returned at once. The folder is
            ' then not emptied, no parameters are saved, and the base PreInit is not called.
            preInitState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If preInitState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            'selon les specs, on commence par vider le dossier de travail
            PluginComponent.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' The user settings saved just after this are kept in pioUserParameters. Init and
            ' TestComplete use them later, so PreInit must have run to the end first.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' (5 - 10) Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch oEx As Common.Exceptions.WindowsApplicationException
            ' Exceptions already wrapped by lower layers pass through with their own error number;
            ' Throw keeps the original stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oEx As System.Exception
            'creation de l'exception technique
            Dim myException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                oEx)
            ' Any other failure is wrapped so the caller sees this step's error number with the
            ' original exception as inner exception.
            myException.ErrorNumber = enuExceptionNumber.AU3x4917_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try
        ' The base PreInit is reached only when every step above has succeeded.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Appel de la méthode PreInit() de la classe de base
        Return MyBase.PreInit()
    End Function

    '*************************************************************************************
    '---------------------------------------------------------------------------------------
    ' Method : Init
    ' Purpose : Effectue la charge réelle des données pour la mise à jour.
    ' Interface : /
    ' Dépendance(s) : /
    '---------------------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Dim oDocumentSource As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oFolderInfoApplication As PluginComponent.FolderInfos = Nothing
        Dim oFileInfos As PluginComponent.FileInfos = Nothing
        Dim oFolderInfoDocument As PluginComponent.FolderInfos = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'lancement de l'UM avec l'application (selon specs)
            oFolderInfoApplication = New PluginComponent.FolderInfos()
            ' First copy: File_SourceName_1 from the source folder goes to Paths(Resources) under
            ' the name File_DestinationName_1. The Open below uses that same folder and name.
            oFolderInfoApplication.SourceFolder = Paths.SourceFilePath
            oFolderInfoApplication.DestinationFolder = Me.Paths(Me.Resources)
            oFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                 Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfoApplication.FileInfosList.Add(oFileInfos)
            PluginComponent.FileSystem.FileCopy(oFolderInfoApplication)

            'lancement de l'UM avec le document (selon specs)
            oFolderInfoDocument = New PluginComponent.FolderInfos()
            oFolderInfoDocument.SourceFolder = Paths.SourceFilePath
            oFolderInfoDocument.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            ' The destination is the template folder that PreInit emptied. No file list is added
            ' to this FolderInfos.
            PluginComponent.FileSystem.FileCopy(oFolderInfoDocument)

            ' The copy made above is opened, not the source file, so the learner never edits the
            ' original.
            With My.Component.ApplicationManager.Application.Documents
                ' Ouverture du fichier
                oDocumentSource = _
                    .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfoApplication.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                ' Activating makes this document the ActiveWindow maximised below and the
                ' ActiveDocument saved in InitComplete.
                oDocumentSource.Activate()
            End With

            ' Si on arrive a la creation du document
            If oDocumentSource IsNot Nothing Then
                ' Mise a jour des "window state"
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' (15)
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Appel des taches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As System.Exception
            'creation de l'exception technique
            Dim myException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                oEx)
            myException.ErrorNumber = enuExceptionNumber.AU3x4917_Init_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Only the .NET references are dropped. The document stays open in Word for the
            ' learner.
            oFolderInfoApplication = Nothing
            oFileInfos = Nothing
            oFolderInfoDocument = Nothing
            oDocumentSource = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Appel de la méthode Init() de la classe de base
        Return MyBase.Init()
    End Function

    '*************************************************************************************
    '---------------------------------------------------------------------------------------
    ' Method : InitComplete
    ' Purpose : Termine l'initialisation de l'ordinateur.
    ' Interface : /
    ' Dépendance(s) : /
    '---------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Guards ActiveDocument and ActiveWindow, which Word cannot supply when no document is
            ' open. With zero documents, nothing is saved.
            If (My.Component.ApplicationManager.Application.Documents.Count > 0) Then
                ' sauvegarde du document
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                ' masquage des textes cachés
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = False
            End If
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oEx As System.Exception
            'creation de l'exception technique
            Dim myException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                oEx)
            myException.ErrorNumber = enuExceptionNumber.AU3x4917_InitComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Appel de la méthode InitComplete() de la classe de base
        Return MyBase.InitComplete()
    End Function

    '*************************************************************************************
    '---------------------------------------------------------------------------------------
    ' Method : PreTest
    ' Purpose : Prépare l'ordinateur pour valider la mise à jour en cours.
    ' Interface : /
    ' Dépendance(s) : /
    '---------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        ' Checks run in a fixed order. The first state other than TestIsDone is returned, and the
        ' base PreTest is called only when all of them pass.
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim returnState As ReadyState

            'pretest commun
            returnState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' For these PreTest helpers, TestIsDone is the success value.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            'activation de l'application
            My.Component.ApplicationManager.Activate()

            'récupération du document à tester
            returnState = My.Component.PreTest.GetDocument(Me.Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path checked here must match the one Init opened: Paths(Resources) combined with
            ' File_DestinationName_1. If either side changes, the other must change with it.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            'On vérifie si le document est ouvert
            returnState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            ' vérifie si la case a cocher est activer (selon spec)
            returnState = My.Component.PreTest.IsCheckBoxOK(Me.Resources, oDocument, 2)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState
            End If

            'on vérifie si les signets sont présents (selon spec)
            Const cbookmarkNumber As Integer = 1
            ' VB declares the upper bound, so (cbookmarkNumber - 1) = 0 gives one slot, index 0.
            ' To check more bookmarks, raise the constant and fill every index.
            Dim aBookmarkNames(cbookmarkNumber - 1) As String
            aBookmarkNames(0) = "e01"
            returnState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, aBookmarkNames)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnState

            End If

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As System.Exception
            'creation de l'exception technique
            Dim myException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                oEx)
            myException.ErrorNumber = enuExceptionNumber.AU3x4917_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        Finally
            ' Only the reference is dropped. The learner's document is closed later in
            ' TestComplete.
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Appel de la méthode PreTest() de la classe de base
        Return MyBase.PreTest()
    End Function

    '*************************************************************************************
    '---------------------------------------------------------------------------------------
    ' Method : TestComplete
    ' Purpose : Finalise les manipulations pour la validation de la mise à jour.
    ' Interface : /
    ' Dépendance(s) : /
    '---------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'on fait les tâches communes
            Dim returnState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            'si on remonte une erreur, alors on ferme tous les fichiers 
            'dans les dossiers de travail et on retourne l'erreur
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Working-folder files are closed only when the common tasks report TestIsNotDone.
                ' Any other failing state is returned without closing. If closing fails, its state
                ' is returned instead of the original one.
                If returnState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

            'récupération des paramètres sauvegardés pour document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'On ferme le document de l'utilisateur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1) ' (21 - 26)

            'on ferme les autres documents et l'application
            returnState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings are restored before the working file is closed. Application
            ' settings are restored only after the other files and the application are closed. If
            ' this close fails, the application settings are not restored and the final folder
            ' cleanup is skipped.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

            'récupération des paramètres sauvegardés pour UM
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'on ferme les fichiers/dossiers flags
            returnState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnState
            End If

        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As System.Exception
            'creation de l'exception technique
            Dim myException As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                oEx)
            myException.ErrorNumber = enuExceptionNumber.AU3x4917_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try
        ' The base TestComplete is reached only when every close and restore above has succeeded.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Appel de la méthode TestComplete() de la classe de base
        Return MyBase.TestComplete()
    End Function

End Class
