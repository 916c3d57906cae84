Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Assigned unit run in phases: PreInit, Init, InitComplete, PreTest and TestComplete. Each
''' phase traces its start and end and wraps unexpected errors with a phase-specific number.
''' </summary>
Friend Class AU3x4916
    Inherits Base.V1.AssignedUnit.Manager
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' One error number per phase, consecutive from PreInit to TestComplete, so a traced
    ''' failure shows which phase raised it. Keep each value distinct from other units' numbers.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4916_PreInit_Error = &H1F6EFD ' 2022077
        AU3x4916_Init_Error = &H1F6EFE ' 2022078
        AU3x4916_InitComplete_Error = &H1F6EFF ' 2022079

        AU3x4916_PreTest_Error = &H1F6F00 ' 2022080
        AU3x4916_Test_Error = &H1F6F01 ' 2022081
        AU3x4916_TestComplete_Error = &H1F6F02 ' 2022082
    End Enum

#Region "Protected Methods"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' The backing field lives in the base class and is cast on each read. CType throws
            ' if it holds an object that is not a Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Override Methods"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
#Region "Variables & Contants"

#End Region

        ' Met dans la trace le nom de l'unité en cours de démarrage (On passe le nom de classe
        ' ainsi, elle sera toujours bonne... de toute façon elle doit être dans la table des unités 
        ' affectées à l'étape concernée dans DevSign....
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' Every exit path, including early returns and rethrows, calls FinTrace, so each
        ' DebutTrace entry gets a matching end.
        Try
            ' Vérifie que le setup est fait...
            ' Le répertoire du setup doit être accessible (disque JALRALOR)
            Dim oReadyStatePreInit As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' Any state other than Complete ends PreInit here, before the template folder is
            ' emptied and before the user settings are saved.
            If oReadyStatePreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Something wrong or warning ... Returns (sort)
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyStatePreInit
            End If

            ' On détruit le dossier s'il existe pour le recréer proprement
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Appel a la procedure partagee PreInit commun a toutes les unites
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown as is, so it keeps its own ErrorNumber
            ' and stack and is not wrapped a second time.
            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped with this phase's error number and traced before
            ' it is thrown.
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4916_PreInit_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' PreInit avec terminaison normale, initialisation de l'objet suivant
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' On declare une variable pour manipuler l'objet Document
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
#Region "Variables & Contants"
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFolderInfosMin As Base.Component.FolderInfos
#End Region

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' On prépare les informations pour la copie du fichier de travail dans le dossier de travail
            oFolderInfos = New Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name from File_DestinationName_1 is reused to open the document
            ' here and to find it in PreTest. All three paths must resolve to the same file.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' On lance la copie du fichier de travail dans le dossier de travail
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' On prépare les informations pour la copie du fichier de travail dans le dossier courant
            oFolderInfosMin = New Base.Component.FolderInfos()
            oFolderInfosMin.SourceFolder = Paths.SourceFilePath
            oFolderInfosMin.DestinationFolder = Paths.FullTemplatePath(Resources)

            ' On lance la copie du fichier de travail dans le dossier courant
            Base.Component.FileSystem.FileCopy(oFolderInfosMin)

            ' Opens the copy in the working folder, not the one in the template folder.
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()
            If Not oDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' On met certains paramètres utilisateur a des valeurs par défaut
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Effectue les tâches communes de fin de la phase d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4916_Init_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWinAppEx
        Finally
            ' destruction des variables
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosMin = Nothing
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' TFS 6054 - Sauvegarde du fichier de travail
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                ' Turns off the display of formatting marks for the active window's view.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = False
            End If
            ' Fin TFS 6054
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4916_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWinAppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Only a normal end of the phase defers to the base implementation for the returned
        ' state.
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' On declare une variable pour manipuler l'objet Document
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

#Region "Variables & Contants"
        Dim oReadyStatePreTest As AssignedUnit.ReadyState
#End Region

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' The checks run in a fixed order. The first state that is not Complete is
            ' returned, and the later checks are skipped.
            oReadyStatePreTest = My.Component.PreTest.CommonTasks(Resources)
            If oReadyStatePreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyStatePreTest
            End If

            ' On active l'application pour éviter que cela soit source d'incident 
            ' dans l'unité qui suit
            My.Component.ApplicationManager.Activate()

            ' Rebuilds the same path Init opened, from Paths.Path and File_DestinationName_1.
            oReadyStatePreTest = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyStatePreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyStatePreTest
            End If

            oReadyStatePreTest = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If oReadyStatePreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyStatePreTest
            End If

            oReadyStatePreTest = My.Component.PreTest.IsCheckBoxOK(Resources, oDocument, 3)
            If oReadyStatePreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyStatePreTest
            End If

            ' Names of the bookmarks that IsBookmarkOK checks. Each entry is checked by name.
            Dim aszBookmark As String() = {"e01"}

            oReadyStatePreTest = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, aszBookmark)
            If (oReadyStatePreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyStatePreTest
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4916_PreTest_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWinAppEx
        Finally
            ' libération de la mémoire occupée par l'objet Document
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
#Region "Variables & Contants"

#End Region

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' Effectue les tâches communes de la phase de du testcomplete
            Dim oReadyStateTestComplete As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' In the Forced state, files in the working and template folders are closed
                ' before the common-task state is returned. If closing does not complete, its
                ' own state is returned instead.
                If oReadyStateTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On ferme tous les fichiers dans les dossiers en cours et de templates
                    Dim oReadyState As AssignedUnit.ReadyState
                    oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyStateTestComplete
            End If

            ' On retablit les parametres utilisateur
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermeture des fichiers utilisés par l'unité courante
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' On ferme tous les fichiers encore ouverts
            oReadyStateTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the method returns here and the application
            ' settings saved in PreInit are never restored. RestoreParamDocument and
            ' CloseWorkingFile have already run by then.
            If (oReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyStateTestComplete
            End If

            ' On retablit les parametres utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On ferme tous les fichiers dans les dossiers en cours et de templates
            oReadyStateTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If (oReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyStateTestComplete
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4916_TestComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWinAppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete
    End Function
#End Region

End Class
