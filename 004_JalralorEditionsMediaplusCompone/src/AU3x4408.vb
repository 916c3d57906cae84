#Region " Imports  "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

#End Region

Class AU3x4408
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region " Private variables  "

    ' User parameters during the test.
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name. Code that reaches this object through a
    ''' base-class reference uses the base Paths, not this property.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region " AU Implementation "

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Manage the pretest 
    ''' </summary>
    ''' <returns>Common.enuReadyState.Ready If pre - init is OK</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' A WindowsApplicationException is rethrown unchanged. Any other exception is wrapped
        ' with this phase's error number. Every exit calls FinTrace to pair the DebutTrace
        ' above.
        Try
            ' Check if the component is installed
            Dim rs As ReadyState
            rs = My.Component.PreInit.isApplicationInstalled(Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returning early skips CommonTasks, SaveParamApplication and MyBase.PreInit.
                Return (rs)
            End If

            ' Initialize the component.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Appel des taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' save parameter which will be modify.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch objWindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4408_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function


    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Initialize a test
    ''' 
    ''' - Copy every file asked to work (WorkingFiles of FileDescriptor)
    ''' - Copy some other files (like Resources/Frames, resource files, ...)
    ''' - Set a file as working file
    ''' </summary>
    ''' <returns>Common.enuReadyState.Ready If Init is OK</returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFile As FileInfos
        Dim objCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objCopy2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try
            ' *************************************************************
            ' *           INITIALIZE OPERATION COMPONENTS                 *
            ' *                                                           *
            ' * Generally some of these will be provided by some          *
            ' * components like Paths. In this case you should use       *
            ' * thems.                                                    *
            ' *                                                           *
            ' * ie: copy a file in Resources                              *
            ' *                                                           *
            ' *************************************************************

            ' Copy the file from SourceFile to Working folder
            objCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            objCopy.SourceFolder = Me.Paths.SourceFilePath
            objCopy.DestinationFolder = Me.Paths(Resources)
            ' One file is copied and renamed from File_SourceName_1 to File_DestinationName_1.
            ' PreTest and the open call below rely on the destination name.
            objFile = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            objCopy.FileInfosList.Add(objFile)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objCopy)

            ' Copy the source folder to the template folder
            objCopy2 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Unlike objCopy, no FileInfos are added to this copy.
            objCopy2.SourceFolder = Me.Paths.SourceFilePath

            objCopy2.DestinationFolder = Me.Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objCopy2)


            ' open source file 
            objDocument = My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(objCopy.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))
            objDocument.Activate()
            If Not objDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' *************************************************************
            ' *              SETUP SPECIFIC DEFAULT VALUES                *
            ' *************************************************************

            ' Change the default value for : ...
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Final TEST
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch objWindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4408_Init_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNewException
        Finally

            ' destroy objects
            objCopy = Nothing
            objFile = Nothing
            objCopy2 = Nothing
            ' Only the local references are dropped. The document stays open in Word for the
            ' learner.
            objDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init is reached only if the copy, open, parameter and final steps all
        ' succeeded.
        Return MyBase.Init()
    End Function

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Do the common actions
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

                ' close taskpane
                My.Component.ApplicationManager.Application.TaskPanes(Microsoft.Office.Interop.Word.WdTaskPanes.wdTaskPaneStyleInspector).Visible = False
            End If


        Catch objWindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4408_InitComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Verify the working document and its bookmark
    ''' </summary>
    ''' <returns>enuReadyState.Ready if pre - test is OK</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim readyStatus As ReadyState

            ' Appel des taches communes
            readyStatus = My.Component.PreTest.CommonTasks(Resources)
            If readyStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (readyStatus)
            End If

            ' The application is activated before the document is looked up and checked for
            ' being active.
            My.Component.ApplicationManager.Activate()

            ' Recupération du document sur lequel tourne le test (dans lequel on va tester le résultat)
            readyStatus = My.Component.PreTest.GetDocument(Resources, objDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), resources.GetStringValue("File_DestinationName_1"))))
            If readyStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (readyStatus)
            End If

            ' Appel des taches sur le document 
            readyStatus = My.Component.PreTest.IsDocumentActive(Resources, objDocument)
            If readyStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (readyStatus)
            End If

            ' IsBookmarkOK looks for every name in this array. The file copied from
            ' File_SourceName_1 must contain bookmark e01, or PreTest returns the non-Ready
            ' state and the test is not run.
            Dim arrBookMark() As String = {"e01"}
            ' check existing bookmarks "e01" in initial document.
            readyStatus = My.Component.PreTest.IsBookmarkOK(Resources, objDocument, arrBookMark)
            If readyStatus.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (readyStatus)
            End If

        Catch objWindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4408_PreTest_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewException
        Finally
            objDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest runs only after all four checks returned Ready.
        Return MyBase.PreTest()
    End Function

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Really test the student's work
    ''' 
    ''' - Check if the style inspector pane is displayed
    ''' </summary>
    ''' <returns>
    ''' enuReadyState.Ready if test is OK
    ''' Prepare the result object
    ''' </returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' A fresh Result is assigned before anything can throw, so the caller never keeps a
        ' Result from an earlier run.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Ready is returned whether or not the learner succeeded. The outcome is carried only
        ' by result.Score, which is 0 or 100, and result.Message.
        Try
            ' Check if the style inspector pane is displayed
            If Not My.Component.ApplicationManager.Application.TaskPanes(Microsoft.Office.Interop.Word.WdTaskPanes.wdTaskPaneStyleInspector).Visible Then

                ' Prepare the result object
                result.Score = 0
                ' The failure message is read from resource Html_Response_A. The success
                ' message uses HtmlWellDone.
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' Return the result
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Prepare the result object
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch objWindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4408_Test_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objNewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Manage the endtest : close books, close application, ...
    ''' - Close the working file
    ''' </summary>
    ''' <returns>enuReadyState.Ready if the task is OK</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim reply As ReadyState

            reply = My.Component.TestComplete.CommonTasks(Resources)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only NotReady triggers closing the files in both folders. Any other
                ' non-Ready state returns at once with nothing closed. On both paths the saved
                ' parameters are not restored.
                If reply.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Close all files open in Resources Folder
                    Dim replyClose As ReadyState
                    replyClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)

                    If replyClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' If closing fails, its state is returned in place of the CommonTasks
                        ' reply.
                        Return replyClose
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reply
            End If

            ' Restore Parameters
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Close document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' ne ferme pas la fenetre , car tous les docs ne sont pas fermés.
            reply = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return reply
            End If

            ' Restore Parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' but close just the file opened , not the word application.
            reply = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If reply.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (reply)
            End If

        Catch objWindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4408_TestComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every close and restore above succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region


#Region " Shared method "


    ''' <summary>
    ''' Return the Exceptions number use by this class
    ''' </summary>
    ''' <remarks>
    ''' Each AU have a specific range of exceptions number use at the format:
    ''' AUNumber + Numerotation
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' There is one value per phase, and each phase's catch block sets its own. Values must
        ''' stay distinct so that a reported number identifies the phase that failed.
        ''' </summary>
        AU3x4408_PreInit_Error = 2021207
        AU3x4408_Init_Error = 2021208
        AU3x4408_InitComplete_Error = 2021209
        AU3x4408_PreTest_Error = 2021210
        AU3x4408_Test_Error = 2021211
        AU3x4408_TestComplete_Error = 2021212
    End Enum

#End Region

End Class
