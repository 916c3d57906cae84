' Takes a Word-based exercise through the lifecycle phases inherited from the Manager base class.
' PreInit checks that the application is installed, empties the template working folder and saves
' the user's application settings into pioUserParameters. Init copies the resource files, opens
' the delivered document in Word and saves document settings. PreTest runs a chain of document
' checks that stops at the first non-Ok state, and TestComplete restores the saved settings and
' closes files. Each phase wraps unexpected exceptions in a WindowsApplicationException tagged
' with an enuExceptionNumber value, and pairs DebutTrace with FinTrace on every exit path.
Option Explicit On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports WordInterop = Microsoft.Office.Interop.Word
Imports File = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
Imports Folder = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos


Partial Class AU3x4609
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Exceptions Declaration"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each phase throws when it wraps an
    ''' exception of any other type.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4609_PreInit_Error = 2021717
        AU3x4609_Init_Error = 2021718
        AU3x4609_InitComplete_Error = 2021720
        AU3x4609_PreTest_Error = 2021721
        AU3x4609_Test_Error = 2021722
        AU3x4609_TestComplete_Error = 2021723
        AU3x4609_isPreTest609Ok_Error = 2021724
        AU3x4609_AnalyseShapes_Error = 2021725
    End Enum
#End Region

    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit. Init passes them to SaveParamDocument,
    ''' and TestComplete passes them to RestoreParamDocument and RestoreParamApplication, so PreInit
    ''' must run first. If PreInit exits early because the application is not installed, this stays
    ''' Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#Region "Tools"
    ''' <summary>
    ''' Folder layout used by every phase: SourceFilePath is the copy source,
    ''' FullTemplatePath(Resources) is the working template folder, and indexing by Resources gives
    ''' the unit's own destination folder.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Overidables"
    'Constructor
    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    'Pre-Initialisation
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Opens a trace entry for PreInit; every return or throw below calls FinTrace with the
        ' same name so the trace stays balanced.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' Verification : Application installée
            PreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' When the installation check is not Ok, its state is returned as is: the folder is
            ' not emptied, settings are not saved and the base PreInit is skipped.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Exit Function
            End If

            'Delete previous test results
            'Empty the Template folder (WorkingFolder)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Common tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'desactivate settings
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '///////////////////////////////////////////////////////////////////

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown without wrapping, and the bare Throw keeps its stack trace.
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' whose message names the concrete class.
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4609_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString())


            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the base PreInit result replaces the Ok state returned by the installation
        ' check.
        Return MyBase.PreInit()
    End Function

    'Initialisation
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFolder As Folder = Nothing
        Dim oFile As File = Nothing
        Dim PathFolder As Folder = Nothing
        Dim locDocu As WordInterop.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' Copy Resources files
            oFolder = New Folder()
            ' First copy: File_SourceName_1 goes from the source folder into the unit folder under
            ' the name File_DestinationName_1, which is the file opened below.
            oFolder.SourceFolder = Me.Paths.SourceFilePath
            oFolder.DestinationFolder = Me.Paths(Me.Resources)

            oFile = New File(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolder.FileInfosList.Add(oFile)

            'Copy the files
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolder)

            ' Copy Working Files
            PathFolder = New Folder()
            ' Second copy targets the template folder that PreInit emptied; no file entries are
            ' added to this folder's list here.
            PathFolder.SourceFolder = Me.Paths.SourceFilePath
            PathFolder.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

            'Copy the files
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(PathFolder)

            'Load delivery file in Application
            With My.Component.ApplicationManager.Application
                'Open User Document
                locDocu = .Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolder.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
                ' The cast to _Document is needed because in Word interop Document exposes both an
                ' Activate method and an Activate event, so the method is called through the
                ' _Document interface.
                DirectCast(locDocu, WordInterop._Document).Activate()

                'Maximize Word Windows
                If Not locDocu Is Nothing Then
                    ' The window is maximized only when Open returned a document.
                    .ActiveWindow.WindowState = WordInterop.WdWindowState.wdWindowStateMaximize
                End If
            End With

            'Tasks Needed for mediaplus
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tasks after initialization
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4609_Init_Error
            Trace.TraceError("Error : " & oEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx

        Finally
            ' Runs on success and on failure, so these locals no longer reference the Word
            ' document or the copy descriptors after Init.
            oFolder = Nothing
            oFile = Nothing
            PathFolder = Nothing
            locDocu = Nothing

        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' After all setup succeeds, the result is the base Init state.
        Return MyBase.Init()
    End Function

    'Pre-Test
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Handed to GetDocument with the working file path, and the same variable is then passed
        ' to every later check.
        Dim objDocument As WordInterop.Document = Nothing
        Dim LocReadyStatus As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            'Common Tasks for components
            LocReadyStatus = My.Component.PreTest.CommonTasks(Me.Resources)

            ' If readystate is not ok, exit
            If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LocReadyStatus
            End If

            'Activate the Application
            My.Component.ApplicationManager.Activate()

            'Recover variables to use for the test
            LocReadyStatus = My.Component.PreTest.GetDocument(Me.Resources, objDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' If readystate is not ok, exit
            If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LocReadyStatus
            End If

            ' Does the Doc is active ?
            LocReadyStatus = My.Component.PreTest.IsDocumentActive(Me.Resources, objDocument)
            ' If readystate is not ok, exit
            If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LocReadyStatus
            End If

            ' These three bookmark names must be present for the document to pass.
            Dim bookmarkList() As String = {"e01", "s01", "t01"}
            LocReadyStatus = My.Component.PreTest.IsBookmarkOK(Me.Resources, objDocument, bookmarkList)
            ' If readystate is not ok, exit
            If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LocReadyStatus
            End If

            ' Are the Shapes ok ?
            LocReadyStatus = My.Component.PreTest.isShapesOk(Me.Resources, objDocument)
            ' If readystate is not ok, exit
            If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LocReadyStatus
            End If

            ' Is the pre-test OK ?
            LocReadyStatus = isPreTest609Ok(objDocument)
            ' If readystate is not ok, exit
            If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LocReadyStatus
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4609_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString())


            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEx

        Finally
            ' Drops the local reference to the Word document whether the checks passed, failed or
            ' threw.
            objDocument = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' When every check is Ok, the result is the base PreTest state.
        Return MyBase.PreTest()
    End Function

    'TestComplete
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            'Common Tasks for components
            TestComplete = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Document settings are restored while working file 1 is still open, and then that
            ' file and all other open files are closed.
            If TestComplete.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Tasks Needed for mediaplus
                My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

                'Close the working files
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                'Close all other opend files
                TestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

                ' If closing the other files fails, the application settings are not restored and
                ' the files in the unit and template folders stay open.
                If TestComplete.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return TestComplete
                End If

                'Tasks Needed for mediaplus
                My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

                'Close all the files in the custom folders
                TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                If TestComplete.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return TestComplete
                End If
            Else
                ' For the None state the files in both folders are still closed. Any other non-Ok
                ' state is returned without cleanup. A failure in this close replaces the None
                ' result with its own state.
                If TestComplete.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    'Close all the files in the custom folders
                    Dim LocReadyStatus As AssignedUnit.ReadyState
                    LocReadyStatus = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If LocReadyStatus.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return LocReadyStatus
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Returns the CommonTasks state unchanged, so the base TestComplete is not called
                ' on this path.
                Return TestComplete
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4609_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())


            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEx
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every step in the Ok branch succeeded.
        Return MyBase.TestComplete()

    End Function
#End Region


End Class
