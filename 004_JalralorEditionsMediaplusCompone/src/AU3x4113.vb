' Runs one Word-based unit through its lifecycle phases, in the order PreInit, Init, InitComplete,
' PreTest and TestComplete. PreInit checks that the application is installed, empties the template
' folder and saves the user's application settings. Init copies the working file, opens it in Word
' and saves document settings, and InitComplete saves the active document. PreTest runs a chain of
' document checks and stops at the first state that is not Ok. TestComplete restores the saved
' settings and closes the files. Every phase wraps unexpected exceptions in a
' WindowsApplicationException with its own error number, and passes existing
' WindowsApplicationExceptions through unchanged.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' The class holds no state beyond the saved user parameters and the inherited paths, so it depends
''' on the phases being called in lifecycle order on the same instance.
''' </summary>
Friend Class AU3x4113
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Constantes"

#End Region

#Region "Variables"

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamDocument in Init, to the
    ''' numbering check in PreTest and to both restore calls in TestComplete; it stays Nothing if
    ''' PreInit returned or threw before that step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Each catch block that wraps a general exception sets the value for its own phase, so a
    ''' logged error number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4113_PreInit_Error = 2021254
        AU3x4113_Init_Error = 2021255
        AU3x4113_InitComplete_Error = 2021256
        AU3x4113_PreTest_Error = 2021257
        AU3x4113_Test_Error = 2021258
        AU3x4113_TestComplete_Error = 2021259
        AU3x4113_HasSpecificStyle_Error = 2021260
    End Enum

#End Region

#Region "Fields"

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field inherited from the base manager, so the base class and
    ''' this class see the same paths object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Events"


#End Region

#Region "Event Handlers"

#End Region

#Region "Methods Public"

    ''' <summary>
    ''' Each step runs only if the previous one succeeded, so a missing application leaves the
    ''' folders and settings untouched.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oState As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' A state that is not Ok is returned as it is, so the caller gets the reason reported
            ' by the installation check rather than a generic failure.
            oState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oState
            End If

            'Empty Paths
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'execute the common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'save user parameter
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oExcep As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and is not wrapped a second time.
            Throw
        Catch oExcep As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which is logged through Trace.TraceError and then
            ' thrown.
            Dim oExcepMedia As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcep)
            oExcepMedia.ErrorNumber = enuExceptionNumber.AU3x4113_PreInit_Error
            Trace.TraceError("Error : " & oExcepMedia.ToString())
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw oExcepMedia
        End Try

        ' The base PreInit is reached only when every step above completed without returning or
        ' throwing.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Builds two copy requests from the same source folder, opens the copied working file in Word
    ''' and records document settings against the parameters saved in PreInit.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofoSourceFileInfos As FileInfos
        Dim foSourceFolderInfos As FolderInfos
        Dim foDestFolderInfos As FolderInfos
        Dim odocCurrentDocument As MsWord.Document

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            'Creation des variables
            foSourceFolderInfos = New FolderInfos
            ' The first request copies exactly one file, renaming it from File_SourceName_1 to
            ' File_DestinationName_1 inside the working folder.
            foSourceFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            foSourceFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ofoSourceFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            foSourceFolderInfos.FileInfosList.Add(ofoSourceFileInfos)
            'Copie du fichier 
            FileSystem.FileCopy(foSourceFolderInfos)
            ' The second request gets no file entries, so what is copied into the template path is
            ' decided inside FileCopy.
            foDestFolderInfos = New FolderInfos
            foDestFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            foDestFolderInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            FileSystem.FileCopy(foDestFolderInfos)
            ' Opens the copy written by the first request: a destination folder "Work" with a name
            ' "doc.docx" combines to "Work\doc.docx", which GetFullPath resolves against the
            ' current directory.
            odocCurrentDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(foSourceFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            odocCurrentDocument.Activate()
            If Not odocCurrentDocument Is Nothing Then
                ' Maximizes whichever window Word reports as active, which after Activate is the
                ' window of the document just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWord.WdWindowState.wdWindowStateMaximize
            End If
            ' Runs after the document is open, so the document settings are recorded for the
            ' working file.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch oExcep As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch oExcep As Exception
            Dim oExcepMedia As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcep)
            oExcepMedia.ErrorNumber = enuExceptionNumber.AU3x4113_Init_Error
            Trace.TraceError("Error : " & oExcepMedia.ToString())
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw oExcepMedia
        Finally
            ' Runs on success and on failure; only the references are dropped, and the opened
            ' document stays open in Word.
            foSourceFolderInfos = Nothing
            ofoSourceFileInfos = Nothing
            foDestFolderInfos = Nothing
            odocCurrentDocument = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves the active document only when Word has at least one document open; with a count of
    ''' zero nothing is saved and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch oExcep As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch oExcep As Exception
            Dim oExcepMedia As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcep)
            oExcepMedia.ErrorNumber = enuExceptionNumber.AU3x4113_InitComplete_Error
            Trace.TraceError("Error : " & oExcepMedia.ToString())
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw oExcepMedia
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and the first state that is not Ok is returned, so later
    ''' checks never run on a document that failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oState As ReadyState
        Dim oDocument As MsWord.Document
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            oState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oState
            End If

            'To force the current application to be active
            My.Component.ApplicationManager.Activate()

            ' The path is the same working copy that Init opened: the working folder combined with
            ' File_DestinationName_1.
            oState = My.Component.PreTest.GetDocument(Me.Resources, oDocument, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oState
            End If

            'check if numbering alpha num
            oState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oDocument, Me.pioUserParameters)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oState
            End If

            ' Both bookmark names are passed as a single array, so one call checks them together
            ' and returns one state.
            Dim lstBookmarks() As String = {"e01", "s01"}
            oState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, lstBookmarks)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oState
            End If

            ' The theme check reads DocumentTheme from the document found above, so it needs
            ' GetDocument to have produced that document.
            oState = My.Component.PreTest.isOpulentTheme(Me.Resources, oDocument.DocumentTheme)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oState
            End If

        Catch oExcep As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch oExcep As Exception
            Dim oExcepMedia As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcep)
            oExcepMedia.ErrorNumber = enuExceptionNumber.AU3x4113_PreTest_Error
            Trace.TraceError("Error : " & oExcepMedia.ToString())
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw oExcepMedia
        Finally
            ' Clears only the local reference; the document itself is neither closed nor saved
            ' here.
            oDocument = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Undoes what PreInit and Init set up: the document settings, then the working and other
    ''' files, then the application settings, then any files still open in the folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oState As ReadyState


        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            'execute the common tasks
            oState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None state still triggers the folder cleanup; any other state that is not
                ' Ok returns at once without closing files.
                If oState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Close all files in jalralor folders
                    Dim oCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        ' A failed cleanup takes priority, so its state is returned in place of
                        ' the None state from CommonTasks.
                        Return oCloseState
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oState
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'close the other files
            oState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Close all files in Jalralor folders
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This last cleanup covers both the working folder and the template folder, and a
            ' state that is not Ok is returned before the base TestComplete runs.
            If oState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oState
            End If

        Catch oExcep As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch oExcep As Exception
            Dim oExcepMedia As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcep)
            oExcepMedia.ErrorNumber = enuExceptionNumber.AU3x4113_TestComplete_Error
            Trace.TraceError("Error : " & oExcepMedia.ToString())
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw oExcepMedia
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every close and restore step above returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methods Private"

#End Region

#Region "Methods Internal Shared"

#End Region

#Region "Class"

#End Region

End Class
