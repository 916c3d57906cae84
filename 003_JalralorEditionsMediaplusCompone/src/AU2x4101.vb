' Runs one PowerPoint exercise through the lifecycle the base Manager defines. PreInit checks the
' application and saves its settings. Init notes which presentations are already open and then
' opens a new maximized one. InitComplete adds a title slide, resets the window split and records
' the presentation's full name and a starting tag value, which Test uses to score the user.
' TestComplete restores the settings and closes what was opened. The fields carry state between
' phases, and each phase closes its trace on every exit path and wraps any unexpected exception in
' a WindowsApplicationException numbered for that phase.
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop

Friend Class AU2x4101
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"

    ''' <summary>
    ''' One error number per lifecycle phase, running consecutively from 2031310 to 2031315. Each is
    ''' set only in the general Catch block of the matching method, so the number tells which phase
    ''' raised the wrapped exception.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4101_PreInit_Error = 2031310
        AU2x4101_Init_Error = 2031311
        AU2x4101_InitComplete_Error = 2031312
        AU2x4101_PreTest_Error = 2031313
        AU2x4101_Test_Error = 2031314
        AU2x4101_TestComplete_Error = 2031315
    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of PreInit, then handed to SaveParamPresentation
    ''' and FinalTasks in Init and to both Restore calls in TestComplete; it stays Nothing if
    ''' PreInit returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Full names of the presentations open before Init adds its own, appended on every Init call
    ''' and later passed to CloseNewFilesCreated in TestComplete.
    ''' </summary>
    Private oListPresentation As New List(Of String)
    ''' <summary>
    ''' Value returned by InitComplete.CommonTasks for the presentation; Test recomputes it with
    ''' Tools.Tag.TagPresentationSlides and any difference fails the exercise. It stays 0 when
    ''' InitComplete finds no presentation.
    ''' </summary>
    Private iStartTag As Integer
    ''' <summary>
    ''' Full name of the presentation active after InitComplete, used by Test both for a
    ''' case-insensitive match against the active presentation and as the text searched for in
    ''' window captions.
    ''' </summary>
    Private sPresentationName As String = ""

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field; the code below uses it both through members such as
    ''' FullTemplatePath and through the indexed form Paths(Resources).
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Returns the first non-Ok state from the install check or the dialog check unchanged. The
    ''' template folder is emptied between the two checks, so a failing dialog check still leaves it
    ''' emptied. Only when both pass are the settings saved and the base PreInit result returned.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioReadyState As New Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            'vidage des repertoires utilisateurs
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return MyBase.PreInit()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x4101_PreInit_Error
            Trace.TraceError("Error : " & objError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objError
        End Try
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' The open presentations are listed before Presentations.Add, so the one created here is not
    ''' in oListPresentation. The base Init result is returned only when no exception escapes.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FicInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim FolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim FolderInfosCOMPATIBILITY As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)

            ' On compte le nombre de présentations ouvertes
            For Each oPres As Microsoft.Office.Interop.PowerPoint.Presentation In My.Component.ApplicationManager.Application.Presentations
                oListPresentation.Add(oPres.FullName)
            Next

            ' On force le focus sur l'application
            My.Component.ApplicationManager.Application.Activate()
            ' msoTrue asks PowerPoint to create the presentation with a document window, and the
            ' active window is maximized only when a presentation came back.
            Presentation = My.Component.ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)
            If Not Presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Uses the settings PreInit saved, so PreInit must have completed before Init runs.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x4101_Init_Error
            Trace.TraceError("Error : " & objError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objError

        Finally

            FolderInfos = Nothing
            FicInfos = Nothing
            FolderInfosCOMPATIBILITY = Nothing
            Presentation = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' When no presentation is open the whole body is skipped, leaving sPresentationName and
    ''' iStartTag as they were, and the base InitComplete result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim CustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                oPres = My.Component.ApplicationManager.Application.ActivePresentation

                ' The ppLayoutTitle value is used as an index into the master's CustomLayouts
                ' collection, so the layout at that position is chosen; AddSlide(1, ...) then
                ' inserts it as the first slide.
                CustomLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)
                My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, CustomLayout)

                sPresentationName = My.Component.ApplicationManager.Application.ActivePresentation.FullName
                ' Horizontal 0 and vertical 100 are the starting split that Test measures against:
                ' to pass, a window on this presentation must end up with both values changed.
                My.Component.ApplicationManager.Application.ActiveWindow.SplitHorizontal = 0
                My.Component.ApplicationManager.Application.ActiveWindow.SplitVertical = 100
                My.Component.ApplicationManager.Application.ActiveWindow.Activate()

                ' Taken after the title slide is inserted, so the baseline Test compares to
                ' includes that slide.
                iStartTag = My.Component.InitComplete.CommonTasks(oPres)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x4101_InitComplete_Error
            Trace.TraceError("Error : " & objError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objError

        Finally

            oPres = Nothing
            CustomLayout = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' A non-Ok state from CommonTasks is returned directly without activating the application;
    ''' otherwise the application is brought forward and the base PreTest result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x4101_PreTest_Error
            Trace.TraceError("Error : " & objError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objError
        Finally

            oPres = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' A new Result replaces the caller's before the Try, so the caller holds a fresh object even
    ''' when an exception escapes. The checks run in order (no presentation C, other presentation A,
    ''' changed tags A, no split window B) and the first failure returns. A failed answer still
    ''' returns an Ok ready state: the state reports that the test ran, Score reports the answer.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iTagNumber As Integer
        Dim objTag As New Tools.Tag
        Dim bIsCorrectWindowToSplit As Boolean = False
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oPres = My.Component.ApplicationManager.Application.ActivePresentation

            ' Compared case-insensitively; if the user switched to a different presentation the
            ' names differ and message A is returned.
            If Not oPres.FullName.ToLower = sPresentationName.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For example, if InitComplete stored 3 and the count is now 4, the slides were
            ' changed in a way the exercise forbids, and message A is returned.
            iTagNumber = objTag.TagPresentationSlides(oPres)
            If Not iStartTag = iTagNumber Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The Windows collection is 1-based and only the first matching window is activated.
            ' Because of operator precedence the condition reads (SplitHorizontal is not 0) And
            ' (SplitVertical is not 100): a window at 0 and 40 does not qualify, one at 25 and 60
            ' does.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Windows.Count()
                If My.Component.ApplicationManager.Application.Windows(i).Caption.ToLower.IndexOf(sPresentationName.ToLower) <> -1 _
                  AndAlso (Not My.Component.ApplicationManager.Application.Windows.Item(i).SplitHorizontal = 0 _
                  And Not My.Component.ApplicationManager.Application.Windows.Item(i).SplitVertical = 100) Then
                    bIsCorrectWindowToSplit = True
                    My.Component.ApplicationManager.Application.Windows(i).Activate()
                    Exit For
                End If
            Next

            If bIsCorrectWindowToSplit = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passed; the success message comes from
            ' Resources.HtmlWellDone rather than a string key.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x4101_Test_Error
            Trace.TraceError("Error : " & objError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objError
        Finally

            oPres = Nothing
            objTag = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' After CommonTasks returns Ok, cleanup runs in a fixed order: presentation settings, working
    ''' file, new files, application settings, then files in the working folders.
    ''' QuitAppForHiddenPresentation runs only if that last close returns Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, the files in the working folders are still closed. If that close also
                ' fails, its state is returned instead of the None.
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioTempReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    ioTempReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioTempReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioTempReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Presentation settings are restored before CloseWorkingFile, so they are put back
            ' while the working file is still open; the application settings follow only after the
            ' new files are closed.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A non-Ok state here is returned as is, skipping QuitAppForHiddenPresentation and the
            ' base TestComplete.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU2x4101_TestComplete_Error
            Trace.TraceError("Error : " & objError.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objError
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function


#End Region


End Class
