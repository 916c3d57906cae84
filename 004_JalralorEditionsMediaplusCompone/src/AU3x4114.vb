' Drives one Word exercise through the host's lifecycle overrides: PreInit checks that the
' application is installed, empties the template folder and captures the user's settings; Init
' copies the working files and opens the document; InitComplete saves it; PreTest checks the open
' document; TestComplete restores the settings and closes everything. The settings captured in
' PreInit are kept in pioUserParameters and used again by Init, PreTest and TestComplete, so
' PreInit must succeed before the other phases run. Each override follows the same pattern. It
' traces entry and exit. It returns the first non-Ok ReadyState it meets. It passes
' WindowsApplicationException through unchanged and wraps any other exception with a
' phase-specific error number. The base implementation is called only when every local step
' succeeds.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Friend Class AU3x4114
    Inherits V1.AssignedUnit.Manager

#Region " Types "
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each override's catch block
    ''' builds, so a logged failure identifies both this class and the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4114_PreInit_Error = 2021261
        AU3x4114_Init_Error = 2021262
        AU3x4114_InitComplete_Error = 2021263
        AU3x4114_PreTest_Error = 2021264
        AU3x4114_Test_Error = 2021265
        AU3x4114_TestComplete_Error = 2021266
    End Enum
#End Region

#Region " Variables Globales "
    ''' <summary>
    ''' User settings captured by PreInit. Init passes them to SaveParamDocument, PreTest passes
    ''' them to the paragraph check, and TestComplete passes them to both restore calls. They stay
    ''' Nothing if PreInit stopped early or failed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters = Nothing
#End Region

#Region " Constants "
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Exposes the base class field directly, so both get and set read and write the same
            ' Paths object the base manager uses. Calls such as Paths(Resources) go through this
            ' property and then index the returned object with Resources.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' If the application is not installed, the method returns here with that state. In
            ' that case the folder is not emptied, the settings are not saved, and MyBase.PreInit
            ' is not called.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' Clears the template folder before the common tasks run, so Init's later copy into it
            ' starts from an empty folder.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Must run after CommonTasks. TestComplete restores exactly what is stored here.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch atyExc2 As WindowsApplicationException
            ' A WindowsApplicationException error.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original exception and its stack trace, so errors already
            ' wrapped lower down are not wrapped a second time.
            Throw
        Catch ex As Exception
            ' An unknown error.
            Dim atyExc As WindowsApplicationException = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            ' The unknown error is kept as the inner exception. The number marks the failure as
            ' coming from PreInit.
            atyExc.ErrorNumber = enuExceptionNumber.AU3x4114_PreInit_Error
            Trace.TraceError("Error : " + atyExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw atyExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above completed without an early return or an exception.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfos2 As FolderInfos
        Try
            oFolderInfos = New FolderInfos
            ' This first copy takes the single file named by the File_SourceName_1 resource and
            ' writes it under the File_DestinationName_1 name in the folder returned by
            ' Paths(Resources). The open call below builds its path from that same folder and
            ' name.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            oFileInfos = New FileInfos(DirectCast(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' This second copy targets the template folder that PreInit emptied. No FileInfos
            ' entry is added to it, unlike the first copy.
            oFolderInfos2 = New FolderInfos
            oFolderInfos2.SourceFolder = Paths.SourceFilePath
            oFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(oFolderInfos2)

            'Ouverture du document
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The document is activated and then its window is maximized, so it is the document in
            ' front when the later steps act on it.
            oDocument.Activate()
            If Not oDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            ' It is important to separate configuration management by host process.
            ' For example, this parameter will be updated for each WORD document.
            ' If the user change this parameter, then we need to read the value set by the user
            ' and not an old value stored by the previous document.


            ' '' '' SET WORD '' ''
            My.Component.Init.SaveParamDocument(pioUserParameters)
            ' Runs after the document settings are saved, so the final tasks see the settings as
            ' they stand for this document.
            My.Component.Init.FinalTasks(Resources, Paths)


        Catch atyExc2 As WindowsApplicationException
            ' A WindowsApplicationException error.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' An unknown error.
            Dim atyExc As WindowsApplicationException = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            atyExc.ErrorNumber = enuExceptionNumber.AU3x4114_Init_Error
            Trace.TraceError("Error : " + atyExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw atyExc
        Finally
            ' Runs on success and on failure. It only drops the local references. The opened
            ' document stays open in Word.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos2 = Nothing
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Skips saving when Word has no documents open, because ActiveDocument cannot be read
            ' in that state.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch atyExc2 As WindowsApplicationException
            ' A WindowsApplicationException error.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' An unknown error.
            Dim atyExc As WindowsApplicationException = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            atyExc.ErrorNumber = enuExceptionNumber.AU3x4114_InitComplete_Error
            Trace.TraceError("Error : " + atyExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw atyExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oDocumentActive As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            Dim tStyle() As String
            ' The checks below run in a fixed order. The first non-Ok state is returned, and the
            ' later checks are skipped. GetDocument must come before the others, because it fills
            ' oDocumentActive, which the later checks use.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()
            ' Looks for the working file that Init opened, using the same folder and file name,
            ' and returns it through the by-reference argument.
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDocumentActive, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocumentActive)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Checks the document's paragraph numbering against the settings captured in PreInit.
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocumentActive, pioUserParameters)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Style names that IsBookmarkOK uses when it checks the document's bookmarks.
            tStyle = New String() {"e01", "s01"}
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocumentActive, tStyle)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' This is the last check. It reads the theme from the document returned by
            ' GetDocument.
            oReadyState = My.Component.PreTest.isOpulentTheme(Resources, oDocumentActive.DocumentTheme)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch atyExc2 As WindowsApplicationException
            ' A WindowsApplicationException error.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' An unknown error.
            Dim atyExc As WindowsApplicationException = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            atyExc.ErrorNumber = enuExceptionNumber.AU3x4114_PreTest_Error
            Trace.TraceError("Error : " + atyExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw atyExc
        Finally
            oDocumentActive = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Only reached when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' When the common tasks fail with the None state, the method first tries to close
            ' every file in the destination and template folders. If that cleanup also fails, its
            ' own state is returned. If the cleanup succeeds, the original None state is returned.
            ' Any other non-Ok state is returned at once, with no cleanup.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As AssignedUnit.ReadyState
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Document settings are restored while the working document is still open. Only after
            ' that is the document closed.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' The ReadyState returned by this call is not checked. CloseOtherFiles runs whatever
            ' it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Application settings are restored only after the documents are closed. This happens
            ' only when CloseOtherFiles returned Ok.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' This final sweep covers the same two folders Init copied into: the destination
            ' folder and the template folder.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
        Catch atyExc2 As WindowsApplicationException
            ' A WindowsApplicationException error.
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' An unknown error.
            Dim atyExc As WindowsApplicationException = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            atyExc.ErrorNumber = enuExceptionNumber.AU3x4114_TestComplete_Error
            Trace.TraceError("Error : " + atyExc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw atyExc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every close and restore step above succeeded.
        Return MyBase.TestComplete()
    End Function

End Class
