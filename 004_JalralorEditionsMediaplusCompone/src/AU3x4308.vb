' Runs one Word exercise through the phases of an assigned-unit manager. PreInit checks that the
' application is installed, empties the template folder and saves the application settings. Init
' copies the source file into the working and template folders, opens and maximises the working
' copy, and saves the document settings. PreTest finds that copy again by path and runs a chain of
' checks on it. TestComplete restores the settings and closes the files. Each phase returns the
' first non-Ok ReadyState, or else defers to the base class, and pioUserParameters carries the
' settings from PreInit to the later phases.
#Region " Imports "
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports MSWord = Microsoft.Office.Interop.Word
Imports System.IO
#End Region

Partial Class AU3x4308
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each phase's catch-all builds, so
    ''' a caller can tell from ErrorNumber which phase failed. Exceptions that are already
    ''' WindowsApplicationException are rethrown and keep whatever number they already carry.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4308_PreInit_Error = 2021405
        AU3x4308_Init_Error = 2021407
        AU3x4308_InitComplete_Error = 2021408
        AU3x4308_PreTest_Error = 2021409
        AU3x4308_Test_Error = 2021411
        AU3x4308_TestComplete_Error = 2021412
        AU3x4308_IsBookmarS01S02OK_Error = 2021414
    End Enum

#Region " Attributes "
    ''' <summary>
    ''' Set only in PreInit by SaveParamApplication, then read by SaveParamDocument in Init,
    ''' IsNumberparagraphOK in PreTest and both Restore calls in TestComplete. PreInit must
    ''' therefore have run to its end before those phases, or they receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Dim sStyleS2 As String = ""
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Typed view over the base field pioPaths, so the base class and this class share one object.
    ''' Paths(Resources) is the working folder the exercise copy lives in, and
    ''' FullTemplatePath(Resources) is the template folder; both are handed to the file-closing
    ''' sweep in TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Each phase pairs DebutTrace with exactly one FinTrace on every exit path: early return,
    ''' either catch, and the normal end.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' ------------------------------------------------------------------
        ' Trace
        ' ------------------------------------------------------------------
        DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            'isApplicationInstalled
            Dim io_ReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If the installation check fails, its state goes back unchanged and nothing below
            ' runs. The template folder is left as it is and pioUserParameters stays unset.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "PreInit")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' Empty the folder "Paths.FullTemplatePath" 
            ' ------------------------------------------------------------------
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' ------------------------------------------------------------------
            ' CommonTasks (ActivationWindow + FERMER)
            ' ------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' ------------------------------------------------------------------
            ' Save user preferences
            ' ------------------------------------------------------------------
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch ex_applicative As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString, "PreInit")
            ' A bare Throw rethrows the original exception with its stack trace, so an application
            ' error raised deeper down is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception becomes a WindowsApplicationException that keeps the original as
            ' its inner exception, gets the PreInit number, and is written to the trace before
            ' being thrown.
            Dim ex_new As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex_new.ErrorNumber = enuExceptionNumber.AU3x4308_PreInit_Error
            Trace.TraceError("Error : " & ex_new.ToString)
            FinTrace(Me.GetType().ToString, "PreInit")
            Throw ex_new
        End Try
        ' ------------------------------------------------------------------
        ' Trace
        ' ------------------------------------------------------------------
        FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit result is returned only after all the local steps have succeeded; a
        ' local failure either returns early or throws.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Init has no ReadyState gates of its own: any failure surfaces as an exception, and on
    ''' success the base Init result is returned.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        ' Declared as Nothing up front so the Finally block can clear it even when a failure
        ' happens before the document is opened.
        Dim doc As MSWord.Document = Nothing
        DebutTrace(Me.GetType().ToString, "Init")
        Dim io_File As FileInfos
        Dim io_FolderInfos, io_FolderInfos2 As FolderInfos
        Try
            ' ------------------------------------------------------------------
            ' Copy source file in current working folder
            ' ------------------------------------------------------------------
            io_FolderInfos = New FolderInfos()
            ' Both copies read from the same source folder; only the destinations differ.
            io_FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            io_FolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The destination name File_DestinationName_1 is also used to open the copy below and,
            ' in PreTest, to find it again. All three uses must read the same resource key so that
            ' the path matches.
            io_File = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            io_FolderInfos.FileInfosList.Add(io_File)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(io_FolderInfos)

            ' ------------------------------------------------------------------
            ' Copy source file in template folder
            ' ------------------------------------------------------------------
            io_FolderInfos2 = New FolderInfos()
            ' Second copy into the template folder that PreInit emptied. Unlike the first copy, no
            ' FileInfos entry is added here, so FileCopy receives only the two folders.
            io_FolderInfos2.SourceFolder = Me.Paths.SourceFilePath
            io_FolderInfos2.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(io_FolderInfos2)

            ' ------------------------------------------------------------------
            ' Open Word file
            ' ------------------------------------------------------------------
            doc = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(io_FolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the document brings its window to the front, so the ActiveWindow that is
            ' maximised below is this document's window.
            doc.Activate()

            If Not doc Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSWord.WdWindowState.wdWindowStateMaximize
            End If

            ' ------------------------------------------------------------------
            ' Save setting for current document
            ' ------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)


            ' ------------------------------------------------------------------
            ' Common task at the end of the init phase
            ' ------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex_applicative As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Same pass-through as in PreInit: the trace is closed and the application exception
            ' is rethrown unchanged.
            FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex_new As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ex_new.ErrorNumber = enuExceptionNumber.AU3x4308_Init_Error
            Trace.TraceError("Error : " & ex_new.ToString)
            FinTrace(Me.GetType().ToString, "Init")
            Throw ex_new
        Finally
            ' Runs on success and failure alike and drops every local reference, including the
            ' Word document. No field keeps the document, which is why PreTest looks it up again
            ' by path.
            io_FolderInfos = Nothing
            io_File = Nothing
            io_FolderInfos2 = Nothing
            doc = Nothing
        End Try

        ' ------------------------------------------------------------------
        ' Trace
        ' ------------------------------------------------------------------
        FinTrace(Me.GetType().ToString, "Init")

        ' Reached only when copy, open and both parameter steps have completed without throwing.
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' A sequence of gates. Each call returns a ReadyState, the first one that is not Ok is
    ''' returned at once, and the later checks are skipped. Only when all six pass is the base
    ''' PreTest consulted.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' doc is never assigned directly in this method; it is filled only through the GetDocument
        ' call below.
        Dim doc As MSWord.Document = Nothing
        Dim io_ReadyState As ReadyState

        ' ------------------------------------------------------------------
        ' Trace
        ' ------------------------------------------------------------------
        DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' ------------------------------------------------------------------
            ' CommonTasks (ActivationWindow + FERMER)
            ' ------------------------------------------------------------------
            io_ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' A failed common task stops PreTest before Word is activated or the document is
            ' looked up.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------
                ' Trace
                ' ------------------------------------------------------------------
                FinTrace(Me.GetType().ToString(), "PreTest")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' Word Activation
            ' ------------------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            ' ------------------------------------------------------------------
            ' Document Activation
            ' ------------------------------------------------------------------
            io_ReadyState = My.Component.PreTest.GetDocument(Me.Resources, doc, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument receives doc and the same full path that Init opened, the working folder
            ' plus File_DestinationName_1. Every later check uses doc, so this gate has to come
            ' before them.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "PreTest")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' The document is active
            ' ------------------------------------------------------------------
            io_ReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, doc)
            ' The document is looked up first and only then checked for being active. Reversing
            ' the two would check a document that has not yet been found.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------
                ' Trace
                ' ------------------------------------------------------------------
                FinTrace(Me.GetType().ToString(), "PreTest")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' The number of paragraph
            ' ------------------------------------------------------------------
            io_ReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, doc, Me.pioUserParameters)
            ' The paragraph check compares against pioUserParameters, so it relies on the settings
            ' that PreInit saved.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "PreTest")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' There are two S01 and S02 styles in the document.
            ' ------------------------------------------------------------------
            Dim StyleList() As String = {"e01", "s01", "s02", "t01"}
            ' Four lowercase style names are passed, although the heading above mentions only S01
            ' and S02. IsBookmarkOK decides how the names are matched.
            io_ReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, doc, StyleList)
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "PreTest")

                Return io_ReadyState
            End If

            '--------------------------------------------------------------
            ' Bookmarks S01 and S02
            '--------------------------------------------------------------
            io_ReadyState = Me.IsBookmarS01S02OK(Resources, doc)
            ' The class's own S01/S02 bookmark check runs only on documents that have already
            ' passed the shared style check above.
            If (io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "PreTest")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' The theme of the document is done for office
            ' ------------------------------------------------------------------
            io_ReadyState = My.Component.PreTest.isOfficeTheme(Me.Resources, doc.DocumentTheme)
            ' Reads doc.DocumentTheme directly, so it depends on GetDocument having filled doc.
            ' Any exception thrown here is wrapped with the PreTest number by the catch-all.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "PreTest")

                Return io_ReadyState
            End If

        Catch ex_applicative As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex_new As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ex_new.ErrorNumber = enuExceptionNumber.AU3x4308_PreTest_Error
            Trace.TraceError("Error : " & ex_new.ToString)
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex_new
        Finally
            ' Clears the local document reference on every path, including the early returns from
            ' inside the Try.
            doc = Nothing
        End Try

        ' ------------------------------------------------------------------
        ' Trace
        ' ------------------------------------------------------------------
        FinTrace(Me.GetType().ToString, "PreTest")

        ' Reached only after all six gates have returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cleanup runs in a fixed order: document settings, working file, other files, application
    ''' settings, then a sweep of both folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        ' ------------------------------------------------------------------
        ' Debut Trace
        ' ------------------------------------------------------------------
        DebutTrace(Me.GetType().ToString, "TestComplete")
        Dim io_ReadyState As ReadyState
        Try
            io_ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than Ok ends TestComplete here, and none of the restore steps below
            ' run.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only the None state still triggers the folder sweep; every other non-Ok state is
                ' returned without closing anything.
                If io_ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' For example, if CommonTasks returns None and the sweep returns Ok, None is
                    ' returned; if the sweep returns a non-Ok state, that state replaces None.
                    Dim io_CloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If io_CloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType().ToString, "TestComplete")

                        Return io_CloseReadyState
                    End If
                End If
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "TestComplete")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' 1. Restore setting for current document
            ' ------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' ------------------------------------------------------------------
            ' 2. Close work file and all other files.
            ' ------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Restoring the document settings and closing the working file return no ReadyState,
            ' so failures there show only as exceptions. CloseOtherFiles is the first step here
            ' whose state can stop the method, and it then skips the application restore and the
            ' folder sweep.
            io_ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "TestComplete")

                Return io_ReadyState
            End If

            ' ------------------------------------------------------------------
            ' 3. Revenir sur les données de l'application
            ' ------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' ------------------------------------------------------------------
            ' Close All Word and Jalralor files
            ' ------------------------------------------------------------------
            io_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' By the time of this final sweep, RestoreParamApplication has already run, so the
            ' application settings saved in PreInit are restored even if the sweep reports a
            ' failure. The sweep covers the working and template folders, as in the None branch
            ' above.
            If io_ReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' ------------------------------------------------------------------ 
                ' Trace
                ' ------------------------------------------------------------------ 
                FinTrace(Me.GetType().ToString, "TestComplete")

                Return io_ReadyState
            End If

        Catch ex_applicative As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex_new As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ex_new.ErrorNumber = enuExceptionNumber.AU3x4308_TestComplete_Error
            Trace.TraceError("Error : " & ex_new.ToString)
            FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ex_new
        End Try
        ' ------------------------------------------------------------------
        ' Trace
        ' ------------------------------------------------------------------
        FinTrace(Me.GetType().ToString, "TestComplete")

        ' The base TestComplete is consulted only after every close and restore step has
        ' succeeded.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
