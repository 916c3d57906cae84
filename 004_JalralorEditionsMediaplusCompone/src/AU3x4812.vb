' Drives one assigned unit through its lifecycle around a Word working document. PreInit checks
' that the application is installed, empties the template folder and records the user's
' application settings. Init copies the source files into the working and template folders, opens
' the working copy maximized and applies document settings. InitComplete saves the active
' document, and PreTest checks the document and its bookmarks. TestComplete restores the recorded
' settings and closes the files. The saved settings in pioUserParameters tie the phases together,
' so PreInit has to run before Init and TestComplete.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports sysIO = System.IO
Imports sysTrace = System.Diagnostics.Trace
Imports wordInterop = Microsoft.Office.Interop.Word

Partial Friend Class AU3x4812
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    'typer les variables avec les classes correspondantes au composant de l'unité affectée
#Region "Variables"
    ''' <summary>
    ''' Set in PreInit by SaveParamApplication and read by Init and TestComplete. If PreInit failed
    ''' or was skipped, it is still Nothing when those phases use it.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
#End Region

#Region "Prédicats"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Shadows the base Paths by signature and reads and writes pioPaths. Calls use it both as an
    ''' object (SourceFilePath, FullTemplatePath) and indexed by Resources, which gives the working
    ''' folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal pParameters As Component.Paths)
            pioPaths = pParameters
        End Set
    End Property
#End Region

#Region "Méthodes"
    ''' <summary>
    ''' A non-Ok install check is returned before anything on disk is touched. Otherwise the
    ''' template folder is emptied, common tasks run and the settings are saved, and the base
    ''' PreInit result becomes the answer.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Dim SubLogTrace As String = "PreInit"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, SubLogTrace)
        Try
            Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' If the application is missing, its ReadyState goes back to the caller unchanged and
            ' the rest of PreInit is skipped.
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

            'Enlever tous les fichiers Jalralor situés dans le Dossier TemplatePath
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' tâches communes à tous les composants
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarder les paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own number, so it is only traced
            ' out and rethrown with Throw, which keeps the original stack.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, given the PreInit
            ' number, logged through Trace.TraceError and thrown.
            Dim PreInitError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            PreInitError.ErrorNumber = enuExceptionNumber.AU3x4812_PreInit_Error
            sysTrace.TraceError("Error : " + PreInitError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw PreInitError
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
        ' Reached only when every step above succeeded and none returned early.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the working file and the template files, then opens the working copy in Word. The
    ''' document is left open for the later phases, and the settings captured in PreInit are applied
    ''' to it.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim objFolderInfos As Base.Component.FolderInfos
        Dim objFolderInfosTemplate As Base.Component.FolderInfos
        Dim objFileInfos As Base.Component.FileInfos
        Dim objDoc As wordInterop.Document
        Dim SubLogTrace As String = "Init"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, SubLogTrace)
        Try

            ' copier les fichiers de templates
            objFolderInfos = New Base.Component.FolderInfos
            ' The working copy lives in Paths(Resources). PreTest and TestComplete rebuild this
            ' same folder, so it must not change between phases.
            objFolderInfos.SourceFolder = Paths.SourceFilePath

            ' The copied file is renamed to File_DestinationName_1, the same resource key used
            ' below to open it and in PreTest to find it.
            objFolderInfos.DestinationFolder = Paths(Resources)

            'pour l'Unités de Média et de Non Média
            objFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                              Resources.GetStringValue("File_DestinationName_1"))
            ' There is exactly one source and destination pair, so this copy moves only the
            ' working file.
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' FileCopy reads the source folder, destination folder and FileInfosList from this
            ' object.
            Base.Component.FileSystem.FileCopy(objFolderInfos)

            'Pour l'Unités de Média et de Non Média

            objFolderInfosTemplate = New Base.Component.FolderInfos
            ' The second copy targets the template folder that PreInit emptied. Unlike the first
            ' copy, no file pairs are added to its FileInfosList.
            objFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            objFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            Base.Component.FileSystem.FileCopy(objFolderInfosTemplate)


            ' ouvrir le document
            objDoc = My.Component.ApplicationManager.Application.Documents.Open(sysIO.Path.GetFullPath(sysIO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The opened document is made active, so ActiveWindow below refers to its window.
            objDoc.Activate()


            ' Afficher la fenêtre MAXIMISEE
            If Not (objDoc Is Nothing) Then
                ' Maximizes the window of the document just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = wordInterop.WdWindowState.wdWindowStateMaximize
            End If

            '------------------------ PARAMETRES DE L'APPLICATION WORD ----------------------------------

            'Désactivation de la gestion des modes DOS dans Word lors de la frappe au clavier
            'Désactivation de la gestion des modes DOS dans Word lors des clics à la souris
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Initialiser les détails du Travail en cours
            'Initialiser les détails de la Gestion de fichiers
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Same rule as in PreInit: errors already numbered pass through untouched.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw
        Catch ex As Exception
            Dim InitError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            InitError.ErrorNumber = enuExceptionNumber.AU3x4812_Init_Error
            sysTrace.TraceError("Error : " + InitError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw InitError
        Finally
            ' The Finally block runs on success and failure alike. It only drops the local
            ' references, and the document itself stays open in Word.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objFolderInfosTemplate = Nothing
            objDoc = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
        ' The base Init result becomes the answer once the copy, open and settings steps are done.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim SubLogTrace As String = "InitComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, SubLogTrace)
        Try
            ' Reading ActiveDocument with no open document raises an error in Word, so the save
            ' happens only when at least one document is open. With zero documents, the method
            ' goes straight to the base InitComplete.
            If (My.Component.ApplicationManager.Application.Documents.Count > 0) Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw
        Catch ex As Exception
            Dim InitCompleteError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            InitCompleteError.ErrorNumber = enuExceptionNumber.AU3x4812_InitComplete_Error
            sysTrace.TraceError("Error : " + InitCompleteError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw InitCompleteError
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs four checks in order and returns the first non-Ok ReadyState. If all pass, the result
    ''' of the base PreTest is returned instead.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objDoc As wordInterop.Document
        Dim parameters As String()
        Dim SubLogTrace As String = "PreTest"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, SubLogTrace)
        Try
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

            ' Word is activated before the document lookup, so the checks below act on the running
            ' application.
            My.Component.ApplicationManager.Activate()

            ' The path is built exactly as in Init: working folder plus File_DestinationName_1.
            ' objDoc goes through GetDocument and is then given to the active and bookmark checks.
            objReadyState = My.Component.PreTest.GetDocument(Resources, objDoc, sysIO.Path.GetFullPath(sysIO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

            ' A found document that is not the active one still stops PreTest with the state this
            ' check returns.
            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, objDoc)
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

            'Paramètres à retourner
            parameters = New String() {"s01", _
                                                Resources.GetStringValue("Var_NameBookmark"), _
                                                Resources.GetStringValue("Var_NameBookmark1"), _
                                                Resources.GetStringValue("Var_NameBookmark2"), _
                                                Resources.GetStringValue("Var_NameBookmark3")}
            ' The first entry of the array is the literal "s01", followed by the four bookmark
            ' names read from resources, in that order.
            objReadyState = My.Component.PreTest.IsBookmarkOK(Resources, objDoc, parameters)
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw
        Catch ex As Exception
            Dim PreTestError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            PreTestError.ErrorNumber = enuExceptionNumber.AU3x4812_PreTest_Error
            sysTrace.TraceError("Error : " + PreTestError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw PreTestError
        Finally
            'libérer les objets
            objDoc = Nothing
        End Try
        ' Reached only when every check returned Ok.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Restores document settings, closes the working file without saving, closes the other files,
    ''' restores application settings, then closes everything left in the working and template
    ''' folders. A non-Ok result at any checked step stops the sequence there.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim SubLogTrace As String = "TestComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, SubLogTrace)
        Try
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                ' A None result still triggers cleanup of both folders. For example, if
                ' CommonTasks gives None and the close gives Ok, None is returned. If the close
                ' fails, its own state is returned instead. Any other non-Ok state is returned
                ' with no cleanup.
                If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    objCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not (objCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                        Return objCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

            'Remettre les paramètres du document dans l'état initial
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)


            'Fermer le fichier de travail sans sauvegarder
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            'Fermeture des autres fichiers
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' An early return here skips RestoreParamApplication and the final folder close.
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

            'Remettre les paramètres de l'application Modèle dans l'état initial
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermer tous les fichiers de Templates
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This last close covers both the working folder and the template folder, the same two
            ' folders that Init filled.
            If Not (objReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
                Return objReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw
        Catch ex As Exception
            Dim TestCompleteError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            TestCompleteError.ErrorNumber = enuExceptionNumber.AU3x4812_TestComplete_Error
            sysTrace.TraceError("Error : " + TestCompleteError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
            Throw TestCompleteError
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, SubLogTrace)
        ' The base TestComplete result is returned only after settings are restored and every
        ' close succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
