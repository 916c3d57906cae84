''' <summary>
''' Runs a Word-based exercise through the base manager's lifecycle phases, overriding PreInit,
''' Init, InitComplete, PreTest and TestComplete. PreInit checks the application, empties the
''' template folder and stores the user parameters in pioUserParameters. Init copies the working
''' file and the template folder, then opens and maximizes the copied document. InitComplete saves
''' it, PreTest runs a chain of checks on it, and TestComplete restores the saved parameters and
''' closes the files. Each of the five phases traces its start and end, rethrows
''' WindowsApplicationException as it is, and wraps any other exception with its own error number.
''' </summary>
Friend Class AU3x4705
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumeration "
    ''' <summary>
    ''' The numbers start at 2021805 and rise by one per member: PreInit 2021805, Init 2021806,
    ''' InitComplete 2021807, PreTest 2021808, Test 2021809, TestComplete 2021810. Inserting or
    ''' reordering members shifts every number after that point.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4705_PreInit_Error = 2021805
        AU3x4705_Init_Error
        AU3x4705_InitComplete_Error
        AU3x4705_PreTest_Error
        AU3x4705_Test_Error
        AU3x4705_TestComplete_Error
    End Enum
#End Region

#Region " Variables membres "
    ''' <summary>
    ''' PreInit fills this field. Init, PreTest and TestComplete then read it, so PreInit has to
    ''' complete first. If PreInit returns early because the application is not ready, the field is
    ''' never assigned.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' This property shadows the inherited Paths member and reads and writes pioPaths.
    ''' Paths(Resources) gives the folder of the working file, and FullTemplatePath(Resources) gives
    ''' the template folder.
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

#Region " Méthodes "

    ''' <summary>
    ''' The result comes from the installation check if that check is not Ok. Otherwise it comes
    ''' from the base PreInit, once the folder cleanup, the common tasks and the parameter save have
    ''' all run.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' On a non-Ok state the method returns at once, before the folder is emptied or the
            ' parameters are saved.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ioReadyState
            End If

            ' The template folder is emptied here so that the copy made later in Init starts from
            ' an empty folder.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder((Paths.FullTemplatePath(Resources)))

            'Appel des tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde les paramètres constructeur de la classe du composant
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original exception and its error number, so an exception that
            ' is already wrapped is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with a phase-specific message and number, logged
            ' through Trace.TraceError, and then thrown after the end trace.
            Dim iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = _
              New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
              "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            iexAbsException.ErrorNumber = enuExceptionNumber.AU3x4705_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & iexAbsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw iexAbsException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is reached only when no step above returned early or threw.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Init makes two copies from SourceFilePath. The first sends the single named file to
    ''' Paths(Resources), and the second sends the folder to the template path. It then opens the
    ''' copied file in Word and saves the document parameters. Finally it calls FinalTasks to
    ''' position the software window.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim iFilesource As Client.Plugin.Base.Component.FolderInfos
        Dim izTemplateSource As Client.Plugin.Base.Component.FolderInfos
        Try
            iFilesource = New Client.Plugin.Base.Component.FolderInfos
            iFilesource.SourceFolder = Paths.SourceFilePath
            ' PreTest later finds the document in this same destination folder, combined with
            ' File_DestinationName_1.
            iFilesource.DestinationFolder = Paths(Resources)

            ' Copie du fichier word
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
              Resources.GetStringValue("File_DestinationName_1"))
            ' This first copy lists only the one file whose source and destination names come from
            ' the resources.
            iFilesource.FileInfosList.Add(ioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(iFilesource)

            izTemplateSource = New Client.Plugin.Base.Component.FolderInfos
            izTemplateSource.SourceFolder = Paths.SourceFilePath
            izTemplateSource.DestinationFolder = Paths.FullTemplatePath(Resources)
            ' This second copy uses a FolderInfos with no file added to its list.
            Client.Plugin.Base.Component.FileSystem.FileCopy(izTemplateSource)

            'ouvre le document dans Word
            ioDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(iFilesource.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The path opened here is the destination folder combined with File_DestinationName_1,
            ' which is the file copied above under that name.
            ioDocument.Activate()

            'agrandit la fenêtre de l'appli Word
            If ioDocument IsNot Nothing Then
                ' The Word window is maximized only when a document object came back from the open
                ' call.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramètres constructeur de la classe du composant
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Positionne la fenetre du logiciel par rapport a la nouvelle
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = _
              New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
              "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            iexAbsException.ErrorNumber = enuExceptionNumber.AU3x4705_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & iexAbsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw iexAbsException
        Finally
            ' The Finally block runs on success and on failure alike. It only clears the local
            ' references and does not close the opened document.
            iFilesource = Nothing
            ioFileInfos = Nothing
            izTemplateSource = Nothing
            ioDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' The active document is saved only when Word has at least one document open. When the count
    ''' is zero, nothing is saved and the base result is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' This message repeats the wording of the Init phase, but the error number is
            ' InitComplete's 2021807, which tells the two phases apart.
            Dim iexAbsException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            iexAbsException.ErrorNumber = enuExceptionNumber.AU3x4705_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & iexAbsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw iexAbsException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: common tasks, then the document lookup, the active-document
    ''' check, paragraph numbering and bookmarks. The first non-Ok state is returned and every later
    ''' check is skipped. ioDocument is passed to GetDocument and then to each check that follows.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Appel des tâches communes
            Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' When the common tasks are not Ok, the method returns before Word is activated or the
            ' document is looked up.
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            'Activate l'application
            My.Component.ApplicationManager.Activate()
            'Récupération du document de test
            iReadyState = My.Component.PreTest.GetDocument(Resources, ioDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
            'Test si Document est actif
            iReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDocument)
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            'Test si la numérotation des paragraphes est ok
            iReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, ioDocument, pioUserParameters)
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If

            'Test si Signet Présent
            Dim izTableauBookmark() As String = {"e01", "s01"}
            ' The bookmarks checked here are exactly the two names listed in izTableauBookmark,
            ' "e01" and "s01".
            iReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioDocument, izTableauBookmark)
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iReadyState
            End If
        Catch iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException = _
                New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            iexAbsException.ErrorNumber = enuExceptionNumber.AU3x4705_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & iexAbsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw iexAbsException
        Finally
            ' Only the local reference is released here, and the document stays open in Word.
            ioDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' The base PreTest result is returned only when all five checks came back Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' After the common tasks, cleanup runs in order: restore the document parameters, close the
    ''' working file, close other files, restore the application parameters, then close everything
    ''' in the Jalralor folders. Only the last two closing steps can stop the sequence by returning
    ''' a non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Appel des tâches communes
            Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still closes the files in both folders. If
                ' that close is not Ok, its own state is returned in place of the None state.
                If iReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim iReadyStateFolders As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If iReadyStateFolders.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return iReadyStateFolders
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Any non-Ok state from the common tasks, None included, skips the restore and
                ' close steps below.
                Return iReadyState
            End If

            'Restaure les parametres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du Document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres documents ouverts 
            iReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If closing the other files fails, the method returns here, so the application
            ' parameters are not restored and the folder files are not closed.
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iReadyState
            End If

            'Restaure les parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture de tous les fichiers des repertoires JALRALOR si ouverts
            iReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The folder cleanup comes last, after both parameter sets have been restored.
            If iReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iReadyState
            End If

        Catch iexAbsException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim iexAbsException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            iexAbsException.ErrorNumber = enuExceptionNumber.AU3x4705_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & iexAbsException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw iexAbsException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete result is reached only after every restore and close step has
        ' completed.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
