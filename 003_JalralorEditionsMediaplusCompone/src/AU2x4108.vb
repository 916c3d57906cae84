Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Runs one PowerPoint exercise through its phases: checking the application, preparing a copied
''' working presentation, opening it for the user, and scoring whether the user saved it. The phases
''' share two fields. PreInit fills pioUserParameters, Init uses it and sets dOpenDate, Test reads
''' dOpenDate, and TestComplete restores and cleans up with pioUserParameters, so the phases must
''' run in the order PreInit, Init, PreTest, Test, TestComplete. Every phase rethrows a
''' WindowsApplicationException unchanged. Any other exception is wrapped in a new
''' WindowsApplicationException that carries that phase's number from enuExceptionNumber, logged,
''' and thrown.
''' </summary>
Class AU2x4108 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations de private"

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication before anything in PowerPoint is changed. Init
    ''' passes it to SaveParamPresentation and FinalTasks, and TestComplete hands it to
    ''' RestoreParamPresentation and RestoreParamApplication, so it stays Nothing if PreInit stopped
    ''' early or never ran.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Stamped in Init as soon as Open returns. Test compares the working file's last write time
    ''' against it, so it has to be set after the copy and open or every file would look already
    ''' saved.
    ''' </summary>
    Private dOpenDate As Date


    ''' <summary>
    ''' ErrorNumber values put on the wrapper exception a phase throws when the error caught is not
    ''' already a WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x4108_PreInit_Error = 2031340
        AU2x4108_Init_Error = 2031341
        AU2x4108_InitComplete_Error = 2031342
        AU2x4108_PreTest_Error = 2031343
        AU2x4108_Test_Error = 2031344
        AU2x4108_TestComplete_Error = 2031345
        AU2x4108_PresentationSaveOk_Error = 2032104

    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' A typed view over the inherited pioPaths field, where reading it converts the field with
    ''' CType. Init, Test and TestComplete all build the working folder through this property, so
    ''' they all point at the same place.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Stops at the first check that is not Ok and returns that ready state as is. Only when every
    ''' step succeeds does it fall through to the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Checked first, so that nothing is deleted from the template folder when the
            ' application is missing.
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            'Supprimer tous les fichiers dans le dossier de destination jalralor.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(resources))

            ' The dialog check runs after the template folder has been emptied, so a non-Ok return
            ' here leaves that folder empty.
            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            My.Component.PreInit.CommonTasks _
                        (Resources.ApplicationProcessName, _
                         Resources)

            ' Saved before Init touches PowerPoint, so that TestComplete can put the application
            ' settings back as they were.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

       
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception, its error number and its stack, instead
            ' of wrapping it a second time.
            Throw

        Catch objException As Exception

            Dim objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            objWinException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase de pré - initialisation" &
                                                " de la classe : " & Me.GetType.ToString, objException)
            ' Marks the wrapper as a pre-initialisation failure. The original exception travels
            ' inside it as the inner exception.
            objWinException.ErrorNumber = enuExceptionNumber.AU2x4108_PreInit_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objWinException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and no exception was thrown.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy editable in PowerPoint,
    ''' records when it was opened, and saves the presentation settings.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioFileInfos As FileInfos
        Dim ioFolderInfos, ioFolderInfos2 As FolderInfos

        Dim ioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'copie du fichier et ouverture dans ppt
            ioFolderInfos = New FolderInfos
            ioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Test and TestComplete build their paths from this same Paths(Resources) expression,
            ' so the file they look at is exactly the one copied here.
            ioFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' Only one source/destination name pair is queued. Both names come from resource keys,
            ' and the destination name is read again below to build the path to open.
            ioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' The arguments are ReadOnly false, Untitled false and WithWindow true. The copy opens
            ' editable under its own name in a visible window, so a save by the user changes this
            ' file's write time.
            ioPresentation = My.Component.ApplicationManager.Application.Presentations.Open _
                (System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                 MsoTriState.msoFalse, _
                 MsoTriState.msoFalse, _
                 MsoTriState.msoTrue)
            ' Only a write later than this moment counts as a save in Test. If the user saves two
            ' minutes after opening, the write time is greater than dOpenDate and Test gives 100.
            dOpenDate = Now

            If (ioPresentation IsNot Nothing) Then
                ' Maximises whatever window is active, which is taken to be the one Open just
                ' created.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            ' FinalTasks receives the same Paths and user parameters that the cleanup phase uses
            ' later.
            My.Component.Init.FinalTasks(Resources, Me.Paths, Me.pioUserParameters)

        Catch objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch objException As Exception

            Dim objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            objWinException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase d'initialisation" &
                                                " de la classe : " & Me.GetType.ToString, objException)
            objWinException.ErrorNumber = enuExceptionNumber.AU2x4108_Init_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objWinException

        Finally
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            ioFolderInfos2 = Nothing
            ' Only this method's reference is released. The presentation stays open in PowerPoint
            ' for the user to work on.
            ioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Runs the shared pre-test checks and returns their ready state when it is not Ok. Otherwise
    ''' it brings the application forward and defers to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

        Catch objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch objException As Exception

            Dim objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            objWinException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase de pré-test" &
                                                " de la classe : " & Me.GetType.ToString, objException)
            objWinException.ErrorNumber = enuExceptionNumber.AU2x4108_PreTest_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objWinException

        Finally
            ioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is replaced with a new Result before the Try block. The caller therefore never gets
    ''' back the object it passed in, even when an exception follows.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Result

        Try

            ' A write time at or before dOpenDate means the file was not saved after opening. That
            ' gives score 0 and the Html_Response_A message. Any later write time gives score 100
            ' and HtmlWellDone.
            If System.IO.File.GetLastWriteTime _
             (System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))) _
             <= dOpenDate Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Both branches report an Ok ready state. The outcome travels in result.Score and
                ' result.Message, not in the ready state.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch objException As Exception

            Dim objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            objWinException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase du test" &
                                                " de la classe : " & Me.GetType.ToString, objException)
            objWinException.ErrorNumber = enuExceptionNumber.AU2x4108_Test_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objWinException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleanup order matters. Presentation settings are restored before the working file closes.
    ''' Application settings are restored only after the other files close. Files in the working and
    ''' template folders are closed before PowerPoint is quit for the hidden presentation.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still triggers closing the files in both
                ' folders. If that close is not Ok, its state is returned instead of the original
                ' one.
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ioReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If ioReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyState2
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Depends on pioUserParameters having been filled by PreInit and updated by Init.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            ' A non-Ok result here returns before the application settings are restored and before
            ' the folder cleanup.
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'appel de la fonction "CloseAllFilesInJalralorFolders()"
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Runs last, only after every earlier step returned Ok, so PowerPoint is not asked to
            ' quit while files are still open.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
           
        Catch objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch objException As Exception

            Dim objWinException As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            objWinException = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase du testcomplete" &
                                                " de la classe : " & Me.GetType.ToString, objException)
            objWinException.ErrorNumber = enuExceptionNumber.AU2x4108_TestComplete_Error

            Trace.TraceError("Error : " & objWinException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objWinException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step succeeded. The base class then gives the final
        ' ready state.
        Return MyBase.TestComplete()

    End Function

End Class
