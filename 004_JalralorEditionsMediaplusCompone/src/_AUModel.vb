''' <summary>
''' Runs one assigned-unit lifecycle around a Word document, where the framework calls PreInit,
''' Init, InitComplete, PreTest, Test and TestComplete in turn. PreInit empties the template folder
''' and captures the user's settings in pioUserParameters. Init copies the source file into the
''' working and template folders, opens it and records document settings, and TestComplete restores
''' those settings and closes the files, so PreInit must run before the rest. PreTest chains checks
''' that stop at the first non-OK state, and Test always awards full marks. Each phase passes
''' WindowsApplicationException through, wraps any other exception, and returns the base result on
''' success.
''' </summary>
Class _AUModel
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' Set only in PreInit from SaveParamApplication, then read by Init, PreTest and TestComplete,
    ''' so it stays Nothing if PreInit has not run first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Backing store for the folders used by every phase; Me.Paths(Me.Resources) gives the working
    ''' folder and FullTemplatePath gives the template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#Region "Preinit"
    ''' <summary>
    ''' Steps run in order: empty the template folder, run the shared tasks for the application
    ''' process, then capture the application settings.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreInit")
        Trace.Indent()
        Try
            '===================================================
            '=== 2 - Corps du traitement
            '===================================================
            'Effacement du contenu du dossier template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Captured before Init opens anything, so TestComplete's RestoreParamApplication can
            ' put back the settings as they were on entry.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch woExcept As Common.Exceptions.WindowsApplicationException
            ' Exceptions already wrapped are rethrown as they are, so they are not wrapped twice;
            ' any other exception is traced and wrapped with this class's name.
            Throw
        Catch oExcept As Exception
            Dim woExceptR As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)

            Trace.TraceError("Error : " & woExceptR.ToString)
            Throw woExceptR
        Finally
            '===================================================
            '=== 3 - Finalisations
            '===================================================
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        ' Reached only when the Try block finished; every failure leaves through a Throw instead.
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the working file, keeps a second copy in the template folder, opens and maximizes the
    ''' working copy, records document settings, then runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Init")
        Trace.Indent()
        Dim oComFileInfosList As Client.Plugin.Base.Component.FileInfos
        Dim woSourceFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim woTemplateFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkingFile As Microsoft.Office.Interop.Word.Document = Nothing
        Try
            '===================================================
            '=== 1 - Bloc principal
            '===================================================
            'Récupération du fichier
            woSourceFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source folder is shared by both copies; the file names come from the resource
            ' keys File_SourceName_1 and File_DestinationName_1.
            woSourceFolderInfos.SourceFolder = Me.Paths.SourceFilePath()
            woSourceFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The destination name must match the name Init opens below and the path PreTest looks
            ' up, or the later phases will not find the file.
            oComFileInfosList = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            woSourceFolderInfos.FileInfosList.Add(oComFileInfosList)
            Client.Plugin.Base.Component.FileSystem.FileCopy(woSourceFolderInfos)

            'Garde le ficheier uniquement pour éviter que celui ci soit retiré par la désinstallation
            woTemplateFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' This copy goes into the template folder that PreInit emptied, and it gets no
            ' FileInfos entry of its own.
            woTemplateFolderInfos.SourceFolder = Me.Paths.SourceFilePath()
            woTemplateFolderInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(woTemplateFolderInfos)

            '===================================================
            '=== 2 - Ouverture du fichier
            '===================================================
            oWorkingFile = My.Component.ApplicationManager.Application.Documents.Open( _
                Filename:=System.IO.Path.GetFullPath(System.IO.Path.Combine(woSourceFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating first makes ActiveWindow on the next lines refer to the window of the
            ' file just opened.
            oWorkingFile.Activate()
            If oWorkingFile IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            ' Recorded once the working file is open; TestComplete restores these settings with
            ' RestoreParamDocument before it closes that file.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            '===================================================
            '=== 3 - Bloc Final
            '===================================================
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch woExcept As Common.Exceptions.WindowsApplicationException
            Throw
        Catch oExcept As Exception
            Dim woExceptR As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)

            Trace.TraceError("Error : " & woExceptR.ToString)
            Throw woExceptR
        Finally
            '===================================================
            '=== 4 - Finalisation
            '===================================================
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Init")
            ' Clearing the locals drops the references to the copy descriptors and the Word
            ' document once the phase ends.
            woSourceFolderInfos = Nothing
            oComFileInfosList = Nothing
            woTemplateFolderInfos = Nothing
            oWorkingFile = Nothing
        End Try

        Return MyBase.Init
    End Function
#End Region

#Region "Initcomplete"
    ''' <summary>
    ''' Saves the active document so the copied file holds its current state before testing starts.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".InitComplete")
        Trace.Indent()
        Try
            '===================================================
            '=== 2 - Corps du traitement
            '===================================================
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The document count guard keeps this from reading ActiveDocument when Word has no
                ' document open.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch woExcept As Common.Exceptions.WindowsApplicationException
            Throw
        Catch oExcept As Exception
            Dim woExceptR As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)

            Trace.TraceError("Error : " & woExceptR.ToString)
            Throw woExceptR
        Finally
            '===================================================
            '=== 3 - Finalisations
            '===================================================
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".InitComplete")
        End Try

        Return MyBase.InitComplete
    End Function
#End Region

#Region "Pretest"
    ''' <summary>
    ''' Each check returns a ReadyState, and the first one that is not OK is returned at once,
    ''' skipping the later checks; the Finally block still runs on those early returns.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Dim oActiveDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Try
            '===================================================
            '=== 1 - Controle
            '===================================================
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' The application is brought forward before the document lookup and the
            ' active-document check that depend on it.
            My.Component.ApplicationManager.Activate()

            'Récupération du document
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, oActiveDocument, _
                                                        System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built from Me.Paths(Me.Resources) and File_DestinationName_1, the same
            ' folder and name Init used to open the file, so both phases refer to one file.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            'Controle que le document Word est actif
            oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oActiveDocument)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' The paragraph check is given the parameters captured in PreInit.
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oActiveDocument, pioUserParameters)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            'Insertion d'un signet
            Dim oBookmarksList() As String = New String() {"e01"}
            oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oActiveDocument, oBookmarksList)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

        Catch woExcept As Common.Exceptions.WindowsApplicationException
            Throw
        Catch oExcept As Exception
            Dim woExceptR As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcept)

            Trace.TraceError("Error : " & woExceptR.ToString)
            Throw woExceptR
        Finally
            '===================================================
            '=== 3 - Finalisations
            '===================================================
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
            ' Drops the document reference that GetDocument filled in.
            oActiveDocument = Nothing
        End Try

        ' Reached only when every check returned OK.
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' The caller's result is replaced by a new object with score 100 and the well-done message,
    ''' whatever the document holds.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Test")
        Trace.Indent()

        Dim oActiveDocument As Microsoft.Office.Interop.Word.Document = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oActiveDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch woExcept As Common.Exceptions.WindowsApplicationException
            Throw
        Catch oExcept As Exception
            Dim woExceptR As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExcept)

            Trace.TraceError("Error : " & woExceptR.ToString)
            Throw woExceptR

        Finally
            'Bloc Final
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".Test")
            oActiveDocument = Nothing
        End Try

        ' Returns a fresh OK state directly instead of the base implementation's result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function
#End Region

#Region "Testcomplete"
    ''' <summary>
    ''' Cleans up in a fixed order: restore document settings, close the working file, close other
    ''' files, restore application settings, then close everything in the working and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            '===================================================
            '=== 1 - Bloc principal
            '===================================================
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then

                ' A None state from the shared tasks still triggers folder cleanup before
                ' returning; if that cleanup is not OK, its state is returned in place of the
                ' original one.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        Return oCloseReadyState
                    End If
                End If
                Return oReadyState
            End If

            ' Runs while the working file is still open, before CloseWorkingFile below.
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)


            ' Its return value is ignored, so a failure to close here does not stop the later
            ' steps.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If

            ' Application settings from PreInit are restored only after the other files are
            ' closed.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Last step, which closes any files still open from the working folder and the
            ' template folder.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Return oReadyState
            End If


        Catch woExcept As Common.Exceptions.WindowsApplicationException
            Throw
        Catch oExcept As Exception
            'Bloc Exception
            Dim woExceptR As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcept)

            Trace.TraceError("Error : " & woExceptR.ToString)
            Throw woExceptR

        Finally
            'Bloc Final
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".TestComplete")
        End Try

        ' Reached only when every step returned OK, and then the base implementation's result is
        ' returned.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
