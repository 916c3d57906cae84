' Runs a Word-based assigned unit through its lifecycle phases, each overriding a base Manager
' method and ending by returning the base result. PreInit checks that the application is
' installed, empties the template folder and saves the user's parameters. Init copies files into
' the work and template folders, opens the work copy, and applies the document parameters.
' InitComplete saves the result, PreTest validates the document, and TestComplete restores the
' parameters and closes the files. pioUserParameters is captured in PreInit and read by the later
' phases, so PreInit must run first.
#Region "Imports"

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

#End Region

Friend Class AU3x4312
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Private Declarations"

    ''' <summary>
    ''' Set by PreInit from SaveParamApplication. Init, PreTest's paragraph check and both
    ''' TestComplete restore calls read it, so it is still Nothing if PreInit returned before that
    ''' step.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region "Enum"
    ''' <summary>
    ''' Each phase's catch-all handler assigns one of these to ErrorNumber. The values run
    ''' consecutively, 2021462 to 2021467, in phase order.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4312_PreInit_Error = 2021462
        AU3x4312_Init_Error = 2021463
        AU3x4312_InitComplete_Error = 2021464
        AU3x4312_PreTest_Error = 2021465
        AU3x4312_Test_Error = 2021466
        AU3x4312_TestComplete_Error = 2021467
    End Enum
#End Region

#Region "Property"

    ''' <summary>
    ''' This unit always reports System.Guid.Empty as its identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Calling it with Resources, as Paths(Resources), gives the work folder, and
    ''' Paths.FullTemplatePath(Resources) gives the template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overridden Base methods"

    ''' <summary>
    ''' Runs the installation check, template cleanup, common tasks and parameter save in that
    ''' order. A not-Ok installation state is returned as is, before any folder is touched, and the
    ''' base PreInit result is returned only after every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit   ")

        Try
            Dim isApplicationInstalled As AssignedUnit.ReadyState

            isApplicationInstalled = My.Component.PreInit.isApplicationInstalled(Resources)
            If isApplicationInstalled.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit   ")
                Return isApplicationInstalled
            End If

            'Clean up \template\ folders
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Runs after the template folder has been emptied. The following SaveParamApplication
            ' call stores the user's settings so that TestComplete can restore them.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save user's application and document parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException passes through unchanged and keeps its own
            ' ErrorNumber; only the trace is closed first.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit   ")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' numbered PreInit_Error. It is logged before being thrown.
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                         Me.GetType.ToString(), ex)
            NewEx.ErrorNumber = AU3x4312.enuExceptionNumber.AU3x4312_PreInit_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit   ")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit   ")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the user's source file into the work folder and the source folder into the template
    ''' folder, then opens the work copy in Word. It then applies the saved document parameters and
    ''' runs the final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim DocResult As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim userFiles As Client.Plugin.Base.Component.FileInfos
        Dim sourceFolderUserFile As Client.Plugin.Base.Component.FolderInfos
        Dim sourceFolderSP As Client.Plugin.Base.Component.FolderInfos

        Try

            'Copy user file in \work\ folder
            sourceFolderUserFile = New Client.Plugin.Base.Component.FolderInfos
            ' The user file goes from SourceFilePath to the work folder, which is the same folder
            ' PreTest and TestComplete look in later.
            sourceFolderUserFile.SourceFolder = Paths.SourceFilePath
            sourceFolderUserFile.DestinationFolder = Paths(Resources)

            ' A single entry pairs File_SourceName_1 with File_DestinationName_1, so the file can
            ' be renamed during the copy. PreTest rebuilds the path from the destination name.
            userFiles = New Client.Plugin.Base.Component.FileInfos( _
            Resources.GetStringValue("File_SourceName_1"), _
            Resources.GetStringValue("File_DestinationName_1"))

            sourceFolderUserFile.FileInfosList.Add(userFiles)

            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolderUserFile)

            'COPIE fichiers SP dans \template\ folders
            sourceFolderSP = New Client.Plugin.Base.Component.FolderInfos
            ' Uses the same source folder, but the destination is the template folder that PreInit
            ' emptied. No file entries are added to this list.
            sourceFolderSP.SourceFolder = Paths.SourceFilePath
            sourceFolderSP.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolderSP)

            'Ouverture du document utilisateur 
            DocResult = My.Component.ApplicationManager.Application.Documents.Open( _
            Path.GetFullPath(Path.Combine(sourceFolderUserFile.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            DocResult.Activate()

            If Not DocResult Is Nothing Then
                ' Maximizes the active Word window, which is the document just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Set user's document parameters
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Final Tasks
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                         Me.GetType.ToString(), ex)
            NewEx.ErrorNumber = AU3x4312.enuExceptionNumber.AU3x4312_Init_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw NewEx
        Finally
            ' Runs on both success and failure and drops only the local references; the opened
            ' document stays open in Word.
            sourceFolderUserFile = Nothing
            userFiles = Nothing
            sourceFolderSP = Nothing
            DocResult = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Saves the active document only when at least one document is open, and in that case also
    ''' hides the Research task pane if it is showing.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                If My.Component.ApplicationManager.Application.TaskPanes(Microsoft.Office.Interop.Word.WdTaskPanes.wdTaskPaneResearch).Visible Then
                    My.Component.ApplicationManager.Application.TaskPanes(Microsoft.Office.Interop.Word.WdTaskPanes.wdTaskPaneResearch).Visible = False
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            NewEx.ErrorNumber = AU3x4312.enuExceptionNumber.AU3x4312_InitComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first state that is not Ok. The base PreTest result
    ''' is returned only when every check passes. DocResult starts as Nothing and is handed to
    ''' GetDocument before the later checks read it, so GetDocument has to come first.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        Dim DocResult As Microsoft.Office.Interop.Word.Document = Nothing
        Dim BookmarksToCheck() As String

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'Pretest tasks
            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Activate Word application
            My.Component.ApplicationManager.Activate()

            ' Builds the same full path that Init opened: the work folder combined with
            ' File_DestinationName_1, normalized by GetFullPath.
            readyState = My.Component.PreTest.GetDocument(Resources, DocResult, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsDocumentActive(Resources, DocResult)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' The paragraph check compares the document against the parameters saved in PreInit.
            readyState = My.Component.PreTest.IsNumberparagraphOK(Resources, DocResult, pioUserParameters)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' The document must contain both of these bookmarks for PreTest to pass.
            BookmarksToCheck = New String() {"e01", "s01"}

            readyState = My.Component.PreTest.IsBookmarkOK(Resources, DocResult, BookmarksToCheck)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                         Me.GetType.ToString(), ex)
            NewEx.ErrorNumber = AU3x4312.enuExceptionNumber.AU3x4312_PreTest_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw NewEx
        Finally
            DocResult = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Starts with the common tasks. Only an Ok result leads on to restoring the parameters and
    ''' closing the files; any other state ends the method early.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state still closes the files in the work and template folders but skips
                ' the parameter restore. For example, if CommonTasks returns None and the close
                ' returns Ok, the method returns the original None state. A failed close returns
                ' the close state instead, and any other non-Ok state is returned with no cleanup.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'If Test succed, don't do Test comlete, otherwise failed in preTest
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return readyState
            End If

            ' The document parameters are restored before working file 1 is closed. The
            ' application parameters are restored only after the other files close successfully.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close all jalralor opened files
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A final sweep of both folders closes anything still open. Its state is returned if
            ' it is not Ok.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                         Me.GetType.ToString(), ex)
            NewEx.ErrorNumber = AU3x4312.enuExceptionNumber.AU3x4312_TestComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw NewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Only calls the base constructor; pioUserParameters stays Nothing until PreInit sets it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

End Class
