' Drives a Word-based assigned unit through the base Manager's lifecycle hooks: PreInit checks the
' application and snapshots user parameters, Init copies the source files and opens the working
' document, PreTest checks that this document is open, active and has its bookmarks, and
' TestComplete restores the parameters and closes files. The parameters saved in PreInit are kept
' in pioUserParameters and read again by Init and TestComplete. Every hook pairs
' TraceHelp.DebutTrace with a FinTrace on each return or throw path. A WindowsApplicationException
' is rethrown as is, while any other exception is wrapped with a phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4218
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers stamped onto wrapped exceptions. Each catch uses its own phase value, so a
    ''' logged number such as AU3x4218_PreTest_Error shows which hook raised an exception that was
    ''' not already a WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4218_PreInit_Error = 2021510
        AU3x4218_Init_Error = 2021511
        AU3x4218_InitComplete_Error = 2021512
        AU3x4218_PreTest_Error = 2021513
        AU3x4218_Test_Error = 2021514
        AU3x4218_TestComplete_Error = 2021515
    End Enum

    ''' <summary>
    ''' Snapshot returned by SaveParamApplication in PreInit. Init passes it to SaveParamDocument
    ''' and TestComplete passes it to both restore calls. It stays Nothing until PreInit reaches its
    ''' compliant branch.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " Class Creator "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Exposes pioPaths. Code here uses it two ways: as an object (SourceFilePath,
    ''' FullTemplatePath) and as Paths(Me.Resources), which calls the default member of the returned
    ''' object to get the working-file folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Pre-Initialization "
    ''' <summary>
    ''' Returns the application check's own state when it is not Ok. Otherwise it prepares the
    ''' template folder and parameters and returns the base class result.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim initialization As ReadyState

            'Check Initial Application 
            initialization = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' An early return here leaves pioUserParameters unset, so the later hooks see no saved
            ' parameters.
            If initialization.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'The Application is not compliant
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' FinTrace is called just before this return because the final FinTrace at the end
                ' of the method is skipped on this path.
                Return initialization
            Else
                'the Application is compliant

                'Empty Template Path
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

                'Taches de pre-initialisation commune
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

                'Save Initial Parameters
                pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
            End If

        Catch cwaeCurrent As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps with a French message to match the other phases, keeping the original
            ' exception as the inner exception and logging it through Trace.TraceError before
            ' throwing.
            Dim cwaeNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            cwaeNew.ErrorNumber = enuExceptionNumber.AU3x4218_PreInit_Error
            Trace.TraceError("Error : " & cwaeNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw cwaeNew
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The local initialization state is discarded on success; the caller receives whatever the
        ' base PreInit returns.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Initialization "
    ''' <summary>
    ''' Copies files into the working and template folders, then opens the copied document in Word.
    ''' The opened path is the one PreTest rebuilds, so both sides must use the same folder and
    ''' File_DestinationName_1 resource.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wdDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim wafisDocument As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim wafodsInitDocument As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim wafodsDocument As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

            ' The inner Try wraps exceptions and rethrows. The outer Finally then drops the local
            ' references whether or not an exception occurred.
            Try
                'Document
                wafodsInitDocument = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
                wafodsInitDocument.SourceFolder = Me.Paths.SourceFilePath
                wafodsInitDocument.DestinationFolder = Me.Paths(Me.Resources)
                ' The source and destination names come from resources, so the working copy can
                ' have a different name from the source file.
                wafisDocument = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
                wafodsInitDocument.FileInfosList.Add(wafisDocument)
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(wafodsInitDocument)

                'Template
                wafodsDocument = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
                ' This FolderInfos gets no FileInfos entry, so what lands in the template folder
                ' is decided by FileCopy. PreInit has already emptied that folder.
                wafodsDocument.SourceFolder = Me.Paths.SourceFilePath
                wafodsDocument.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(wafodsDocument)

                'Open Working documents
                wdDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(wafodsInitDocument.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
                wdDocument.Activate()
                If Not wdDocument Is Nothing Then
                    ' Maximizes the application's active window, which at this point is the window
                    ' of the document activated above.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                'Last Initialization Tasks
                'Set Document Parameters
                My.Component.Init.SaveParamDocument(pioUserParameters)

                'Taches de pre-initialisation Finales
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

            Catch cwaeCurrent As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim cwaeNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                cwaeNew.ErrorNumber = enuExceptionNumber.AU3x4218_Init_Error
                Trace.TraceError("Error : " & cwaeNew.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw cwaeNew
            End Try
        Finally

            'Release of directories
            wafodsInitDocument = Nothing
            ' Only the local references are cleared. The document is not closed here and stays
            ' open in Word for PreTest and TestComplete.
            wafisDocument = Nothing
            wafodsDocument = Nothing

            'Desallocation of Word Document
            wdDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Runs four checks in order and returns the first state that is not Ok: common application
    ''' check, locating the working document, checking that it is active, then checking for
    ''' bookmarks. Only when all pass does it return the base PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wdDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ready As ReadyState

            Try
                'Check Initial Application 
                ready = My.Component.PreTest.CommonTasks(Me.Resources)
                If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    'The Application doesn't answer
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ready
                Else

                    'Assure that the application is activate
                    My.Component.ApplicationManager.Activate()

                    ' Uses the same folder and File_DestinationName_1 path that Init opened. The
                    ' wdDocument passed here is then handed to the activity and bookmark checks.
                    ready = My.Component.PreTest.GetDocument(Resources, wdDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
                    If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                        Return ready
                    End If

                    'Assure that the document is the Activated Document
                    ready = My.Component.PreTest.IsDocumentActive(Me.Resources, wdDocument)
                    If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'The document is not Activate
                        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                        Return ready
                    End If

                    'Assure that the bookmark is present
                    Dim bookmarkNames(2) As String
                    ' bookmarkNames(2) declares indices 0 to 2, so exactly these three names are
                    ' checked. A fourth name would need the bound raised to 3.
                    bookmarkNames(0) = "e01"
                    bookmarkNames(1) = "s01"
                    bookmarkNames(2) = "t01"
                    ready = My.Component.PreTest.IsBookmarkOK(Me.Resources, wdDocument, bookmarkNames)
                    If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                        Return ready
                    End If


                End If

            Catch cwaeCurrent As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim cwaeNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                cwaeNew.ErrorNumber = enuExceptionNumber.AU3x4218_PreTest_Error
                Trace.TraceError("Error : " & cwaeNew.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw cwaeNew
            End Try
        Finally
            'Release Word Objects
            wdDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test Complete "
    ''' <summary>
    ''' Closes down the unit when the common check is Ok. Otherwise it may run a folder cleanup and
    ''' returns early, skipping the parameter restores.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ready As ReadyState

            'Check de l'initialisation common
            ready = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Si on n'est pas pret
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'Si le Common TestComplete propose qu'on effectue un cleanup complet
                If ready.ReadyState = ReadyState.EnuReadyState.None Then

                    'Verification de la presence de fichiers dans les dossiers "Templates et WorkingFile"
                    Dim cleanup As ReadyState
                    ' If CommonTasks returns None and this cleanup returns Ok, the method still
                    ' returns the None state. A failing cleanup state takes priority and is
                    ' returned instead.
                    cleanup = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If cleanup.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return cleanup
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'Restore Document Paramaters
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close all other files
            ready = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure closing the other files returns early, so application parameters are not
            ' restored on that path.
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'Restore Application Parameters
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Verification de la presence de fichiers dans les dossiers "Templates et WorkingFile"
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch cwaeCurrent As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim cwaeNew As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            cwaeNew.ErrorNumber = enuExceptionNumber.AU3x4218_TestComplete_Error
            Trace.TraceError("Error : " & cwaeNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw cwaeNew
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reaching this line means every check above was Ok, and the base TestComplete result is
        ' returned.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
