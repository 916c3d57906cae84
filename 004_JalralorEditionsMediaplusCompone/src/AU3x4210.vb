' Runs one assigned unit through the plugin lifecycle around a Word exercise. PreInit checks the
' application, empties the template folder, starts the process and saves the application options.
' Init copies the working file and template, opens the working file and saves its document
' options. PreTest checks the numbering and four bookmarks in that file, and TestComplete restores
' the options and closes files. pioUserParameters carries the saved options from PreInit through
' every later phase, so PreInit must run first. Each phase returns a non-Ok ReadyState early,
' wraps foreign exceptions with a phase-specific error number, and otherwise defers to the base
' class.
#Region "Imports"

Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


#End Region

'Exemple d'utilisation d'UserParameters
Friend Class AU3x4210
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Enumerations"

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions. Members without a value follow the previous
    ''' one, so Init_Error is 2021416, PreTest_Error is 2021418 and TestComplete_Error is 2021420.
    ''' IsFirstTab2CmModified_Error is set explicitly to 2021425, so 2021421 to 2021424 are not
    ''' assigned here.
    ''' </summary>
    Friend Enum enuExceptionNumber

        ''' <summary>Erreur lors de PreInit</summary>
        AU3x4210_PreInit_Error = 2021415

        ''' <summary>Erreur lors de l'init</summary>
        AU3x4210_Init_Error

        ''' <summary>Erreur lors de l'init complete</summary>
        AU3x4210_InitComplete_Error

        ''' <summary>Erreur lors du Pre test</summary>
        AU3x4210_PreTest_Error

        ''' <summary>Erreur lors du test</summary>
        AU3x4210_Test_Error

        ''' <summary>Erreur lors du test complete </summary>
        AU3x4210_TestComplete_Error

        ''' <summary>Erreur lors du test IsFirstTab2CmModified</summary>
        AU3x4210_IsFirstTab2CmModified_Error = 2021425
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Options saved by PreInit and extended by Init, read by the numbering check in PreTest and
    ''' written back by TestComplete; it stays Nothing until PreInit reaches its save step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


    Private sSignetA As String = ""
    Private ssignetB As String = ""

#End Region


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim ItemOID As Guid
            Return ItemOID
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so Paths inside this class reads and writes
    ''' pioPaths. Because this property takes no argument, calls written Paths(Resources) pass
    ''' Resources to the returned object's default member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit below closes the trace opened here with a matching FinTrace call, whether it
        ' is an early return, a rethrow or success.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Is word installed ?
            Dim ioState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If the application is not installed or not ready, its state is returned as is,
            ' before the template folder is emptied or the process is launched.
            If ioState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioState
            End If


            'Suppression des fichiers
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            'Launch process
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)


            'Save word application options
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch Ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged rather than wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception becomes the inner exception of a new one tagged with the PreInit
            ' number, and it is logged before being thrown.
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4210_PreInit_Error

            'Manage trace
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class then supplies the returned ready
        ' state.
        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioFolders As FolderInfos = Nothing
        Dim ioFile As FileInfos = Nothing
        Dim ioFolders2 As FolderInfos = Nothing


        Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Copy des chapitres
            ioFolders = New FolderInfos
            ' The chapter file is copied from the source folder into the working folder under
            ' File_DestinationName_1. The Open call below builds its path from the same
            ' destination folder and name, so the two must stay in step.
            ioFolders.SourceFolder = Paths.SourceFilePath
            ioFolders.DestinationFolder = Paths(Resources)
            ioFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolders.FileInfosList.Add(ioFile)
            FileSystem.FileCopy(ioFolders)

            'Copy du template
            ioFolders2 = New FolderInfos
            ' This second copy targets the template folder that PreInit emptied; no file entry is
            ' added to its list here.
            ioFolders2.SourceFolder = Paths.SourceFilePath
            ioFolders2.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(ioFolders2)


            'Ouverture du document de travail
            ioDoc = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The document is activated and its window maximized before the document options are
            ' saved and the final tasks run.
            ioDoc.Activate()
            If ioDoc IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If


            'Save document parameters
            My.Component.Init.SaveParamDocument(pioUserParameters)


            'Final tasks
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4210_Init_Error

            'Manage trace
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinEx
        Finally
            ' Releases only the local references, on every path. The Word document is not closed
            ' here; PreTest looks it up again by path.
            ioFolders = Nothing
            ioFile = Nothing
            ioFolders2 = Nothing
            ioDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Each check below returns its state at the first non-Ok result, so later checks only
            ' run on a document that passed the earlier ones.
            Dim iostate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostate
            End If
            ' Brings the application forward, then looks up the working file by the same full path
            ' that Init opened. ioDoc starts as Nothing and is passed to GetDocument before any
            ' check that reads it.
            My.Component.ApplicationManager.Activate()

            'Get document
            iostate = My.Component.PreTest.GetDocument(Resources, ioDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostate
            End If


            ' The numbering check that follows compares the document against pioUserParameters, so
            ' it relies on the options saved during PreInit and Init.
            iostate = My.Component.PreTest.IsDocumentActive(Resources, ioDoc)
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostate
            End If

            'teste si la numerotation est OK
            iostate = My.Component.PreTest.IsNumberparagraphOK(Resources, ioDoc, pioUserParameters)
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostate
            End If

            'Test des signets
            Dim oBk(3) As String
            ' oBk(3) declares four slots, indexes 0 to 3, one for each bookmark name handed to
            ' IsBookmarkOK.
            oBk(0) = "e01"
            oBk(1) = "s01"
            oBk(2) = "s02"
            oBk(3) = "t01"

            iostate = My.Component.PreTest.IsBookmarkOK(Resources, ioDoc, oBk)
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iostate
            End If


        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4210_PreTest_Error

            'Manage trace
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinEx
        Finally
            ' Only the local reference is cleared; the document stays open for TestComplete.
            ioDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim iostate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still gets cleanup: files in the working and template folders are
                ' closed, and if that fails its state is returned instead of the original one. Any
                ' other non-Ok state is returned without cleanup.
                If iostate.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostate
            End If


            'Restore param
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)


            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            'Close other files
            iostate = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' By this point the document options have been restored while the working file was
            ' still open, and that file has been closed. If closing the other files fails, the
            ' application options are left unrestored and the folders are not swept.
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostate
            End If


            'Restore parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'Close all files in my target folders
            iostate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The last step sweeps both the working folder and the template folder, after every
            ' saved option has been written back.
            If iostate.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iostate
            End If


        Catch Ex As WindowsApplicationException
            ' As in the other phases, an exception that already has its own number passes through
            ' unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            ' Other exceptions are wrapped with the TestComplete number. Unlike Init and PreTest,
            ' this phase has no Finally block.
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4210_TestComplete_Error

            'Manage trace
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinEx

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when cleanup and both restores succeeded; the base class then supplies the
        ' final state.
        Return MyBase.TestComplete()


    End Function

End Class
