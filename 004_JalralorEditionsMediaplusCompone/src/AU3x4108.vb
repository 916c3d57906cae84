' Drives one assigned unit built around a Word document through its lifecycle phases, each an
' override of the base manager. PreInit checks the installed applications, empties the
' full-template folder, runs the configured tasks and saves the user's application parameters into
' pioUserParameters. Init copies the source file into the working folder and the full-template
' folder, opens the working copy in Word and saves document parameters. PreTest validates the
' reopened document, and TestComplete restores both parameter sets and closes files. Each phase
' returns the first non-Ok state it meets, rethrows WindowsApplicationException unchanged, and
' wraps any other exception with its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU3x4108
    Inherits AssignedUnit.Manager

    ''' <summary>
    ''' Set only in PreInit, and only once every earlier PreInit step succeeds. It is then read by
    ''' Init, by the paragraph check in PreTest and by both restores in TestComplete, so it stays
    ''' Nothing if PreInit returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Enum"

    ''' <summary>
    ''' Each phase's catch block puts its own number on the wrapping exception, so a logged error
    ''' shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4108_PreInit_Error = 2021201
        AU3x4108_Init_Error = 2021202
        AU3x4108_InitComplete_Error = 2021203
        AU3x4108_PreTest_Error = 2021204
        AU3x4108_Test_Error = 2021205
        AU3x4108_TestComplete_Error = 2021206
    End Enum

#End Region


#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

#End Region


#Region "Propriétés de configuration"

    ''' <summary>
    ''' Backed by pioPaths. Callers use it as Paths(Resources) for the working folder and
    ''' Paths.FullTemplatePath(Resources) for the packaging folder; Paths(Resources) hands Resources
    ''' to the returned object's default member.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path calls FinTrace exactly once: early return, both catch blocks and normal
        ' completion. This keeps each begin trace paired with one end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            'Vérifier que les différentes applications sont installées et paramétrées sur l'environnement
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok is returned as is. The folder is then not emptied and the
            ' user parameters are not saved.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            'Vider le répertoire FULLTEMPLATE avant le packaging
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Exécuter les tâches configurées dans le fichier config.xml
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarder les paramètres applicatifs de l'utilisateur avant l'initialisation
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oEx As WindowsApplicationException
            ' An exception already of the application type passes through untouched, because Throw
            ' keeps its original error number and stack.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped with the PreInit number, logged, then thrown. The
            ' original exception becomes the inner exception.
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4108_PreInit_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit result is returned only after every step above succeeds.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfosPackaging As Client.Plugin.Base.Component.FolderInfos
        Try

            'Gestion des fichiers et Dossiers lies à cet AU
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The single file entry maps File_SourceName_1 in the source folder to
            ' File_DestinationName_1 in the working folder, so the working copy may carry a
            ' different name.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Copie dans FULLTEMPLATE
            oFolderInfosPackaging = New Client.Plugin.Base.Component.FolderInfos()
            ' No FileInfos entry is added to this second FolderInfos, unlike the first. FileCopy
            ' therefore gets it with an empty file list.
            oFolderInfosPackaging.SourceFolder = Paths.SourceFilePath
            oFolderInfosPackaging.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosPackaging)

            ' Ouvrir le fichier
            Dim oDocuments As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
            ' The path is rebuilt from the same destination folder and destination name used for
            ' the copy. GetFullPath makes it absolute before Word opens it.
            oDocument = oDocuments.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()

            If Not oDocument Is Nothing Then
                ' The window is maximized through the application's active window, which Activate
                ' has just set to this document.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Document-level settings are saved from the parameters captured in PreInit, after the
            ' document is open and active.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4108_Init_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWinAppEx
        Finally
            ' Dropping oDocument only releases this local reference. The document stays open in
            ' Word, and PreTest later finds it again by its path.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosPackaging = Nothing
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Word raises an error when ActiveDocument is read with no document open, so the count
            ' guard skips the save in that case. Otherwise it saves whichever document is active,
            ' normally the one Init opened.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4108_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWinAppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'Exécuter les tâches relatives au fichier config.xml
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run as a chain: common tasks, activation, fetching the document, active
            ' check, paragraph check, bookmark check. Each runs only if the previous one returned
            ' Ok. The first non-Ok state is returned and the rest are skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'On active le AU
            My.Component.ApplicationManager.Activate()

            'Récupérer le document
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The document is looked up by the same working-folder path Init opened. The later
            ' checks receive oDocument after this call.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'verifier si le document est actif
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The paragraph check also receives the parameters saved in PreInit.
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'verifier si le document a les signets attendus par l'AU
            Dim oBookmarkList() As String = New String() {"e01"}
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, oBookmarkList)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4108_PreTest_Error
            Trace.TraceError("Error " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWinAppEx
        Finally
            ' Only the local reference is released; the document remains open for the test.
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'commun à tous les AU (config.xml)
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' A non-Ok state from the common tasks ends the phase. When that state is None, all
            ' files in the working and full-template folders are closed first. If that closing
            ' fails, its state is returned instead; if it succeeds, the original None is returned.
            ' Other non-Ok states return without any closing.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'cas d'ErrorNoContinue
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restauration des parametres document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture de tout autre fichier ouvert
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' CloseWorkingFile's result is not checked. Only CloseOtherFiles can stop the sequence
            ' here, and a non-Ok state returns before the application parameters are restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restauration des parametres applicatifs
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture de tout autre fichier ouvert dans le répertoire par défaut de l'JALRALOR et du packaging
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' This last sweep is the same close call used on the None path. Only when it returns
            ' Ok does the base TestComplete run.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oEx)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4108_TestComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWinAppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after document parameters were restored while the working file was still
        ' open, then the files closed and the application parameters restored in that order.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
