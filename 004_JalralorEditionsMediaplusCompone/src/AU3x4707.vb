' Runs one graded Word mail-merge exercise through a series of lifecycle overrides. PreInit checks
' the application and saves the user's settings, Init copies the working files and opens the main
' document, and InitComplete refreshes its fields. PreTest verifies the document and its "e01"
' bookmark, Test scores it, and TestComplete restores the settings and closes files. The phases
' share state through pioUserParameters, which is filled in PreInit and read in Init and
' TestComplete, and through the files that Init copies into the folder given by
' Me.Paths(Me.Resources). Any phase that meets a non-Ok ready state returns it at once and skips
' its base implementation.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word
Imports CommonException = Jalralor.Editions.Common.Exceptions

Class AU3x4707
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des variables et constantes"

    ''' <summary>
    ''' User settings captured by PreInit and handed back by Init and TestComplete, so PreInit must
    ''' run before either of them or they receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "À propos"

    ''' <summary>Unique identifier of the object AU (Guid format)</summary>
    ''' <remarks>Unique identifier of the object AU (Guid format)</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Récupère ou assigne la valeur de Paths
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Gives the inherited pioPaths field the Word-specific Paths type. CType throws an
            ' InvalidCastException if the stored object is of another type.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes d'évenements"

    ''' <summary>
    ''' Checks that the application is installed, empties the template folder before Init copies
    ''' into it, runs the common tasks for the application process, and saves the application
    ''' settings into pioUserParameters.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A non-Ok state from the installation check stops the phase here, so the folder
                ' is not emptied and no settings are saved.
                TraceHelp.Fintrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            'Component FileSystem.EmptyFolder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            'CustomTasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save User environment and set environment
            'Application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch wae As CommonException.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged with
            ' Throw, which keeps their stack and their error number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped so callers see one exception type, tagged with this
            ' phase's number and logged before it is thrown.
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_PreInit_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw myEX
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the two source files into the working folder under their destination names, runs
    ''' FileCopy for the template folder, opens destination file 1 in Word, maximizes its window,
    ''' and then runs the document-settings and final-task steps.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oDestinationDocument As Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfosSource As Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfosTemplate As Client.Plugin.Base.Component.FolderInfos
        Try

            ' Files are copied from SourceFilePath into the working folder, the same folder that
            ' PreTest and Test later build their paths from.
            oFolderInfosSource = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfosSource.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfosSource.DestinationFolder = Me.Paths(Me.Resources)

            'Component FileSystem.FileCopy
            'Copie des fichiers sources dans le répertoire de travail "Executable", Fichier Word + Fichier Excel
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Each FileInfos pairs a source name with the name the copy gets, so the copy of file
            ' 1 is the document that is opened below.
            oFolderInfosSource.FileInfosList.Add(oFileInfos)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            ' The second pair copies file 2, whose full destination path Test later requires as
            ' the mail-merge data source.
            oFolderInfosSource.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosSource)

            ' No FileInfos entries are added to this folder info. What FileCopy copies for it is
            ' decided inside that method.
            oFolderInfosTemplate = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfosTemplate.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfosTemplate.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

            'Component FileSystem.FileCopy
            'Copie du fichier de correction
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosTemplate)

            'Component My.Component.ApplicationManager.Open
            'Ouverture dans le contexte applicatif du document
            oDestinationDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfosSource.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The document is activated so that the later phases, which reach it through
            ' ActiveDocument, find this document.
            oDestinationDocument.Activate()

            'Component ApplicationManager.Maximize
            If Not oDestinationDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Document settings are saved only after the document is open and active, using the
            ' parameters captured in PreInit.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)


            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch wae As CommonException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_Init_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw myEX
        Finally
            ' Clearing these locals only drops the references. The opened document stays open in
            ' Word for the later phases.
            oFolderInfosSource = Nothing
            oFileInfos = Nothing
            oFolderInfosTemplate = Nothing
            oDestinationDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Refreshes all fields in the active document's main content and saves it. This is skipped
    ''' when Word has no documents open, because ActiveDocument would fail then.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'To update merge fields
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                ' Saving writes the refreshed merge fields to disk before PreTest opens the
                ' document by its path.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch wae As CommonException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_InitComplete_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw myEX
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the common checks, activates Word, obtains the working copy of file 1 through
    ''' GetDocument, and then checks that this document is active and holds the "e01" bookmark. The
    ''' first non-Ok state is returned and the base PreTest is skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim osDocuments As Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' An array with upper bound 0, so it holds exactly one bookmark name.
            Dim aBookmarkNames(0) As String

            'CommonTasks
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()
            'ouverture du document de test dans le contexte applicatif
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, osDocuments, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Test si le document est actif
            oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, osDocuments)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' This must match the bookmark name that isCorrectMerge checks, or PreTest and Test
            ' judge different bookmarks.
            aBookmarkNames(0) = "e01"

            'Test si les signets existent
            oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, osDocuments, aBookmarkNames)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If
        Catch wae As CommonException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_PreTest_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw myEX
        Finally
            ' Clearing the variable only drops the reference, so the document stays open for Test.
            osDocuments = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the active document as 0 or 100 and writes the matching message into result. Every
    ''' graded outcome returns an Ok ready state, so a failed exercise is reported through result,
    ''' not through the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim osDocuments As Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is replaced on every call, so nothing from an earlier attempt carries over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' ActiveDocument is read outside the Try, so a failure here propagates without the
        ' Test_Error wrapping.
        osDocuments = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' Wrong document name, a missing bookmark, or a normal or main-with-source-and-header
            ' merge state all give response A.
            If Not isCorrectMerge(osDocuments) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.Fintrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Main-document-only means a merge type was chosen but no data source was attached,
            ' which gives response B.
            If osDocuments.MailMerge.State = Microsoft.Office.Interop.Word.WdMailMergeState.wdMainDocumentOnly Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.Fintrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both full paths are lowercased before comparing, so "Exec\Base.XLSX" and
            ' "exec\base.xlsx" count as the same file. A data source in any other folder fails
            ' even if it has the right file name.
            If osDocuments.MailMerge.DataSource.Name.ToLower() <> System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2"))).ToLower Then
                result.Score = 0
                ' "#1" in the message is replaced with the data source path the learner actually
                ' attached.
                result.Message = Me.Resources.GetStringValue("Html_Response_C").Replace("#1", osDocuments.MailMerge.DataSource.Name)
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only form letters pass. Any other main document type, such as labels or envelopes,
            ' gives response E.
            If osDocuments.MailMerge.MainDocumentType <> Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.Fintrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Result OK
            result.Score = 100
            ' Reached only when all four checks pass. For example, a form-letter merge in the
            ' main-and-data-source state, attached to file 2 in the working folder, scores 100.
            result.Message = Me.Resources.HtmlWellDone
        Catch wae As CommonException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_Test_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw myEX
        Finally
            osDocuments = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the common tasks, then restores document settings, closes the working file and the
    ''' other files, restores application settings, and finally closes any remaining files found in
    ''' the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers a cleanup sweep of both folders. If that sweep
                ' fails, its own state is returned instead of the original one.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' on essaye de fermer tout ce qui ne l'est pas
                    Dim oReadyStateCloseCompletAFile As Client.Plugin.Base.AssignedUnit.ReadyState
                    oReadyStateCloseCompletAFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If oReadyStateCloseCompletAFile.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.Fintrace(Me.GetType.ToString(), "TestComplete")
                        Return oReadyStateCloseCompletAFile
                    End If

                End If
                TraceHelp.Fintrace(Me.GetType.ToString(), "TestComplete")
                ' Any non-Ok result from the common tasks ends the phase here, so the user's
                ' settings are not restored on this path.
                Return oReadyState
            End If

            'Restore User parameters
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'CloseWorkingFile
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'CloseOtherFiles
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings are restored above while the working file is still open. If
            ' closing the other files fails, the application settings are left unrestored.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restore User parameters
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Component My.Component.ApplicationManager.CloseAllFilesInJalralorFolders()
            'Ferme tous les documents restants ouverts dans l'application s'ils sont localisés 
            'dans les répertoires d'execution et source
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            ' This last sweep closes documents from the working and template folders that the
            ' earlier close steps left open.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If
        Catch wae As CommonException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_TestComplete_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw myEX
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base TestComplete runs only when every close and restore step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Returns True only when the document's name matches destination file 1, ignoring case, it
    ''' contains the "e01" bookmark, and its merge state is neither a normal document nor
    ''' main-with-source-and-header. Test checks the main-document-only state and the data source
    ''' separately.
    ''' </summary>
    Private Function isCorrectMerge(ByVal odocument As Microsoft.Office.Interop.Word.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isCorrectMerge")

        Try
            'On verifie si le document actif est le bon
            If odocument.Name.ToLower() <> Resources.GetStringValue("File_DestinationName_1").ToLower() Then
                ' The name is compared without a path, so a same-named file opened from another
                ' folder passes this check, and Test's data-source path check is then what ties
                ' the result to the working folder.
                TraceHelp.Fintrace(Me.GetType.ToString(), "isCorrectMerge", "False")
                Return False
            End If

            'On verifie l'existence d'un signet
            If Not odocument.Bookmarks.Exists("e01") Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "isCorrectMerge", "False")
                Return False
            End If

            ' The Or operator evaluates both operands, so MailMerge.State is read twice. Either
            ' match rejects the document.
            If odocument.MailMerge.State = Microsoft.Office.Interop.Word.WdMailMergeState.wdNormalDocument Or _
               odocument.MailMerge.State = Microsoft.Office.Interop.Word.WdMailMergeState.wdMainAndSourceAndHeader Then
                TraceHelp.Fintrace(Me.GetType.ToString(), "isCorrectMerge", "False")
                Return False
            End If

            TraceHelp.Fintrace(Me.GetType.ToString(), "isCorrectMerge", "True")
            ' For example, a document in the main-and-data-source state reaches this point and
            ' returns True.
            Return True

        Catch wae As CommonException.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectMerge")
            Throw
        Catch ex As Exception
            Dim myEX As New CommonException.WindowsApplicationException("Une erreur est survenue durant la phase du isCorrectMerge de la classe : " & Me.GetType.ToString, ex)
            myEX.ErrorNumber = enuExceptionNumber.AU3x4707_isCorrectMerge_Error

            Trace.TraceError("Error : " & myEX.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isCorrectMerge")
            Throw myEX
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Each phase and isCorrectMerge has its own distinct code, so a logged
    ''' WindowsApplicationException shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4707_PreInit_Error = 2021864
        AU3x4707_Init_Error = 2021865
        AU3x4707_InitComplete_Error = 2021866
        AU3x4707_PreTest_Error = 2021867
        AU3x4707_Test_Error = 2021868
        AU3x4707_TestComplete_Error = 2021869
        AU3x4707_isCorrectMerge_Error = 2021878
    End Enum

End Class
