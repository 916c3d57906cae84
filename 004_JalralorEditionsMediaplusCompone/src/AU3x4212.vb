' Runs one assigned unit through the plugin lifecycle around a Word working document. PreInit
' checks the application, empties the templates folder and captures user parameters. Init copies
' template files, opens and maximizes the working document and backs up galleries, and
' InitComplete saves it. PreTest validates the document, and TestComplete restores settings,
' closes files, quits Word and restores galleries. The parameters captured in PreInit live in a
' field reused by Init, PreTest and TestComplete, so PreInit must run first.
Imports MSWord = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common

Friend Class AU3x4212 : Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Variables "

    ''' <summary>
    ''' Filled only by PreInit from SaveParamApplication, then handed to SaveParamDocument,
    ''' IsNumberparagraphOK, RestoreParamDocument and RestoreParamApplication; until PreInit runs it
    ''' is Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Constructeur "

    Public Sub New()
        MyBase.New()
    End Sub


#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Calls written as Paths(Resources) index the returned Component.Paths through its default
    ''' parameterized property, since this property itself takes no argument.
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

#Region " Méthodes "


    ''' <summary>
    ''' Stops at the installation check when it is not Ok, before anything is emptied or saved;
    ''' otherwise clears the templates folder, runs the common tasks, captures parameters and
    ''' returns the base class result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie que l'application est installée
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returns the failing state as is, so the caller receives the exact code produced
                ' by the check.
                Return ReadyState
            End If

            'Vide le dossier AppData\Roaming\Microsoft\Templates
            Client.Plugin.[Base].Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Crée un backup du fichier de configuration de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the already-typed exception with its stack trace and error
            ' number intact; only the trace is closed here.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with a phase-specific error number and logged, so
            ' callers only ever see WindowsApplicationException from this phase.
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x4212_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the final state comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the template into the Paths(Resources) folder under File_DestinationName_1, runs a
    ''' second copy toward FullTemplatePath, opens the copied file in Word, then stores parameters,
    ''' backs up galleries and runs the final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim docTemplate As MSWord.Document = Nothing
        Dim mFiles As Client.Plugin.Base.Component.FolderInfos
        Dim mFIItem As Client.Plugin.Base.Component.FileInfos
        Dim mDotmFiles As Client.Plugin.Base.Component.FolderInfos
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Copie du template dans le dossier 'AppData\Roaming\Microsoft\Templates'
            mFiles = New Client.Plugin.Base.Component.FolderInfos
            mFiles.SourceFolder = Me.Paths.SourceFilePath
            ' This destination is the indexed Paths folder, not FullTemplatePath, so the working
            ' copy lands apart from the folder PreInit emptied.
            mFiles.DestinationFolder = Me.Paths(Me.Resources)
            mFIItem = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            mFiles.FileInfosList.Add(mFIItem)
            Client.Plugin.Base.Component.FileSystem.FileCopy(mFiles)

            'Copie des fichiers dans le dossier 'AppData\Roaming\Microsoft\Templates'
            mDotmFiles = New Client.Plugin.Base.Component.FolderInfos
            ' No FileInfos are added to this second FolderInfos, so its list is left as
            ' constructed before FileCopy receives it.
            mDotmFiles.SourceFolder = Me.Paths.SourceFilePath
            mDotmFiles.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(mDotmFiles)

            'Ouvre le document de travail
            docTemplate = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(mFiles.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path opened above is built from the destination folder and
            ' File_DestinationName_1; PreTest rebuilds the same path from Paths(Resources) and
            ' that resource, so both must keep pointing at the same file.
            docTemplate.Activate()
            If Not docTemplate Is Nothing Then
                ' Maximizing applies to the application's active window, which is the document
                ' just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSWord.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramètres utilisateur dans le document
            Call My.Component.Init.SaveParamDocument(pioUserParameters)

            'Crée un backup des galeries Word
            Call My.Component.Init.CreateBackupGalleries(Me.Resources, Me.Paths)

            'Tâches communes
            Call My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x4212_Init_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc
        Finally
            ' Clearing the locals only drops this method's references, including the Word document
            ' proxy; the document stays open for InitComplete to save.
            mFiles = Nothing
            mFIItem = Nothing
            mDotmFiles = Nothing
            docTemplate = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whichever document is active at this point, normally the working document opened by
    ''' Init.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Enregistre the document en mode normal
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Documents.Count is checked first because Word's ActiveDocument raises an error
                ' when no document is open; with zero documents nothing is saved.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x4212_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state, so later checks never
    ''' run on a document that failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mDoc As MSWord.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Tâches communes 
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Active l'application
            My.Component.ApplicationManager.Activate()

            'Récupère le document où est ancré la table des matières
            ReadyState = My.Component.PreTest.GetDocument(Resources, mDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' mDoc starts as Nothing; the active-document, numbering and bookmark checks all
            ' receive whatever GetDocument left in it.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Est ce que le document de travail est bien actif
            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, mDoc)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérifie que les styles "numéro", "encadré texte numéro", "encadré listing numéro" sont numérotés
            ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, mDoc, pioUserParameters)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'le document doit contenir les signets 'e01','s01' pour le lien hypertexte 'erreur'
            Dim mBookmarkName As String() = {"e01", "s01"}
            ' The bookmark names are passed as one array, so a single call covers both.
            ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, mDoc, mBookmarkName)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x4212_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc
        Finally
            ' Only the local reference is released; the document is not closed here.
            mDoc = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Restores document and application settings, closes the working and other files, closes files
    ''' in the component folders, quits Word and finally restores galleries; any non-Ok state from a
    ''' step that reports one ends the method early.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Tâches communes
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Ferme les fichiers contenus dans les dossiers du composant
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rsCloseFiles As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(Resources), Me.Resources)
                    If rsCloseFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' A failure while closing those files takes precedence over the original
                        ' state from the common tasks.
                        Return rsCloseFiles
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' When the file closing succeeded, the original non-Ok state from the common tasks
                ' is still returned, so the restore steps below never run.
                Return ReadyState
            End If

            'Remet le bon niveau de macro et supprime le modèle
            Call My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'ferme le document de travail
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'ferme tous les aures fichiers
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Remet les bon niveau de sécurité
            Call My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Ferme tous les fichiers qui sont dans les dossiers du composant
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(Resources), Me.Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'ferme l'application
            My.Component.ApplicationManager.QuitApplication()

            'Restore les galeries
            Call My.Component.TestComplete.RestoreGallery(Me.Resources, Me.Paths)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x4212_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step above succeeded; the final state comes from the base class.
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Only the first member has an explicit value; the rest count up by one: Init 2021457,
    ''' InitComplete 2021458, PreTest 2021459, Test 2021460, TestComplete 2021461. Inserting a
    ''' member shifts every later number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4212_PreInit_Error = 2021456
        AU3x4212_Init_Error
        AU3x4212_InitComplete_Error
        AU3x4212_PreTest_Error
        AU3x4212_Test_Error
        AU3x4212_TestComplete_Error
    End Enum

#End Region

End Class
