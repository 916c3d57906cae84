' Runs a Word-based assigned unit through its stages. PreInit checks that the application is
' installed, empties the template folder and saves the user's application settings. Init copies
' the working file, opens and maximises it, and saves the document settings. PreTest checks that
' the document is open, active and carries four bookmarks, and TestComplete restores the settings
' and closes files. pioUserParameters, filled in PreInit, is read by Init and TestComplete, so
' PreInit must run first. Unexpected exceptions are wrapped in a WindowsApplicationException with
' a stage-specific error number, while a WindowsApplicationException passes through unchanged.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x4206
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set from SaveParamApplication in PreInit. It is then handed to SaveParamDocument in Init and
    ''' to both restore calls in TestComplete, and it stays Nothing until PreInit reaches that step.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    Private sSignetA As String = ""
    ''' <summary>
    ''' These error numbers are stamped on wrapping exceptions so the failing stage can be told
    ''' apart from the number alone.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4206_PreInit_Error = 2021365
        AU3x4206_Init_Error = 2021367
        AU3x4206_InitComplete_Error = 2021369
        AU3x4206_PreTest_Error = 2021372
        AU3x4206_Test_Error = 2021373
        AU3x4206_TestComplete_Error = 2021374
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Gives access to pioPaths, which supplies the source path, the working folder (Item) and the
    ''' template folder (FullTemplatePath) used by every stage here.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ioReadyState As ReadyState
            ' If the application is not installed, its non-Ok state is returned before the file
            ' system or user settings are touched.
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If
            ' Emptying the template folder first means Init copies into a folder without files
            ' left from an earlier run.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Tasks common to all the AssignedUnits.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            'Save the users application parameters 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ioEeaAppEx As WindowsApplicationException
            ' A bare Throw keeps the original stack trace and error number, so an exception
            ' already wrapped is not wrapped twice.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExc As Exception
            ' Any other failure is wrapped with the PreInit error number, and its trace is closed
            ' before the throw.
            Dim ioEeaAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExc)
            ioEeaAppEx.ErrorNumber = enuExceptionNumber.AU3x4206_PreInit_Error
            Trace.TraceError("Error : " & ioEeaAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioEeaAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This is reached only when every step above has succeeded, so the base class decides the
        ' final ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim ioFolderInfos2 As Client.Plugin.Base.Component.FolderInfos
        Try
            'Copies files
            ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The first copy takes the single file named by File_SourceName_1 into the working
            ' folder, renamed to File_DestinationName_1; PreTest later looks for that name.
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths.Item(Resources)
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            ' The second copy targets the template folder emptied in PreInit, and no file entries
            ' are added to its list.
            ioFolderInfos2 = New Client.Plugin.Base.Component.FolderInfos
            ioFolderInfos2.SourceFolder = Paths.SourceFilePath
            ioFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos2)

            'Open the files
            ioDoc = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ioDoc.Activate()

            'Maximise the window
            If Not ioDoc Is Nothing Then
                ' The window is maximised only when a document reference came back from Open.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Save the users V2007.Word.document parameters
            My.Component.Init.SaveParamDocument(pioUserParameters)
            ' The document settings are saved while the working document is open, so TestComplete
            ' can restore them before closing it.
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ioEeaAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExc As Exception
            Dim ioEeaAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExc)
            ioEeaAppEx.ErrorNumber = enuExceptionNumber.AU3x4206_Init_Error
            Trace.TraceError("Error : " & ioEeaAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioEeaAppEx
        Finally
            ' Only the local references are cleared; the document stays open in Word for PreTest
            ' and is closed later in TestComplete.
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            ioFolderInfos2 = Nothing
            ioDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Standard tests
            Dim ioReadyState As ReadyState
            ' The common checks run first, and any non-Ok state ends PreTest before Word is
            ' brought forward.
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            'Bring the Word application window to the foreground.
            My.Component.ApplicationManager.Activate()
            ' The path is built the same way Init opened the file, so the document is looked up in
            ' the working folder under File_DestinationName_1; a non-Ok state means it was not
            ' found open.
            ioReadyState = My.Component.PreTest.GetDocument(Resources, ioDoc, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' Word.Document should be open.
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            ' The checks run in order (document found, then active, then bookmarks), and the first
            ' non-Ok state is returned without running the rest.
            ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDoc)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
            'contrôle des marques ajoutées 
            Dim BookmarksAExaminer As String() = {"e01", "t01", "s02", "s03"}
            ' All four bookmark names are passed in one call; a single non-Ok result is returned
            ' for the set.
            ioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioDoc, BookmarksAExaminer)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
        Catch ioEeaAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExc As Exception
            Dim ioEeaAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExc)
            ioEeaAppEx.ErrorNumber = enuExceptionNumber.AU3x4206_PreTest_Error
            Trace.TraceError("Error : " & ioEeaAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioEeaAppEx
        Finally
            ' Releases the local reference only; the document itself is left open.
            ioDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ioReadyState As ReadyState
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' For a non-Ok common state, cleanup is attempted only when that state is None. For
            ' example, if CommonTasks returns None and the close returns Ok, the None state is
            ' still returned; a failing close returns its own state instead.
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                If ioReadyState.ReadyState = enuReadyState.None Then
                    Dim ioCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioCloseState.ReadyState <> enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            'Restore the users V2007.Word.document parameters
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            'Close ONLY the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Close the others
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The order matters: document settings are restored while the working file is still
            ' open, then that file is closed, and application settings are restored only after the
            ' other files close.
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
            'Restore the users application parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' A final sweep closes any files still open in the working and template folders, and
            ' its state is returned if it is not Ok.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
        Catch ioEeaAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExc As Exception
            Dim ioEeaAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExc)
            ioEeaAppEx.ErrorNumber = enuExceptionNumber.AU3x4206_TestComplete_Error
            Trace.TraceError("Error : " & ioEeaAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioEeaAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' When all cleanup steps report Ok, the base class gives the final result.
        Return MyBase.TestComplete()
    End Function

End Class
