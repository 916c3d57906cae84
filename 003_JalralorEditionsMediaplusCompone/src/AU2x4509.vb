' Runs one graded PowerPoint exercise through the phase methods of the base manager. PreInit
' checks the application, clears the template folder and snapshots the user's application settings
' into pioUserParameters. Init copies the exercise file into the working folder, opens it
' maximized and adds the presentation settings to that snapshot. PreTest confirms the same file is
' still open and usable, Test scores the active presentation's view and page orientations, and
' TestComplete restores the snapshot and closes the files. In every phase a
' WindowsApplicationException passes through unchanged, while any other exception is wrapped with
' that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Exercise step driven through the phases PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. Each phase returns a non-Ok state to stop the flow, and only calls the base
''' phase when all of its own checks pass.
''' </summary>
Friend Class AU2x4509
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "
    ''' <summary>
    ''' One error number per phase, set on the wrapping WindowsApplicationException so that a logged
    ''' error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4509_PreInit_Error = 2031883
        AU2x4509_Init_Error = 2031884
        AU2x4509_InitComplete_Error = 2031885
        AU2x4509_PreTest_Error = 2031886
        AU2x4509_Test_Error = 2031887
        AU2x4509_TestComplete_Error = 2031888
    End Enum
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, extended in Init by SaveParamPresentation, and
    ''' read back by both restore calls in TestComplete. It stays Nothing until PreInit gets past
    ''' its checks.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Casts the base field pioPaths to this component's Paths type, which gives access to
    ''' FullTemplatePath and the indexer that takes Resources. The setter writes the same field, so
    ''' the base class and this property share one object. CType throws if the field holds an object
    ''' of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property


#End Region


#Region " PreInit "
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from this method calls FinTrace first, including each early return and each
        ' catch, so every DebutTrace has a matching FinTrace.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            Dim EtatReady As Client.Plugin.Base.AssignedUnit.ReadyState

            EtatReady = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not EtatReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return EtatReady
            End If

            ' Runs only after the installation check has passed, but before the dialog check, so
            ' the folder is emptied even when that later check stops the phase.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            EtatReady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If Not EtatReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return EtatReady
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' The settings are captured here, before Init opens and changes anything, so that
            ' TestComplete can put back what the user had.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, which keeps its stack trace and its own error number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' that carries this phase's number and is logged before it is thrown.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            myWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x4509_PreInit_Error)
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit is reached only when both checks above returned Ok and no exception
        ' occurred.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFolderInfosDestination As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination comes from the Paths indexer with Resources. PreTest and
            ' TestComplete use the same expression, so all three phases refer to the same working
            ' folder.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The resource key File_DestinationName_1 is read again for the Open call below and
            ' again in PreTest. The file copied here, the file opened and the file checked are
            ' therefore the same only while that key stays unchanged.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos( _
                            (Me.Resources.GetStringValue("File_SourceName_1")), _
                            (Me.Resources.GetStringValue("File_DestinationName_1")))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy has to finish before Open, because Open reads the copied destination file
            ' and never the source.
            FileSystem.FileCopy(oFolderInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' In the PowerPoint interop, the fourth argument of Presentations.Open is WithWindow,
            ' so True opens the file in a visible window. The skipped ReadOnly and Untitled
            ' arguments keep their defaults.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, (Me.Resources.GetStringValue("File_DestinationName_1")))), , , True)

            ' The window is maximized only when Open returned a presentation. ActiveWindow is the
            ' window that Open has just shown.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Adds the presentation settings to the object created in PreInit. FinalTasks then
            ' receives that object together with Resources and Paths.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x4509_Init_Error)
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw myWindowsApplicationException
        Finally
            ' Setting these locals to Nothing only drops the references. The opened presentation
            ' stays open in PowerPoint for the user to work on.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosDestination = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            ' When no presentation is open, the preparation steps are skipped without an error and
            ' the base InitComplete still runs.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Puts the window in normal view with slide 1 selected, so the exercise starts
                ' from the same view every time.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                ' Sends the built-in FileSave command through the command bars, as if the user had
                ' clicked Save. This stores the working copy as it is after setup.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x4509_InitComplete_Error)
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Each check below returns the first non-Ok state it gets; the base PreTest
            ' runs only if all pass.
            myReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return (myReadyState)
            End If

            ' The application is activated before the lookup below, which receives the working
            ' file's full path, built the same way as in Init.
            My.Component.ApplicationManager.Activate()

            myReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), (Me.Resources.GetStringValue("File_DestinationName_1")))))
            If Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return (myReadyState)
            End If

            ' The presentation check, tag check and slide check receive the same oPresentation
            ' variable that was passed to GetPresentation. Each of them runs only if every earlier
            ' check returned Ok.
            myReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return (myReadyState)
            End If

            myReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return (myReadyState)
            End If

            myReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If Not myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return (myReadyState)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            myWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x4509_PreTest_Error)
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw myWindowsApplicationException
        Finally
            ' Only the local reference is cleared here. The presentation itself is left open for
            ' Test.
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' The result is created before the Try block, so the caller's ByRef variable holds a new
        ' Result object even if grading throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Grading reads whichever presentation is active when Test runs.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' The three checks run in a fixed order, and the first one that fails sets score 0 and
            ' the message. For example, with the view set to Notes Master, horizontal slides and
            ' horizontal notes, the first two checks pass and the result gets Html_Response_C.
            If My.Component.ApplicationManager.Application.ActiveWindow.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNotesMaster Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                ' A wrong answer is still returned as Ok: it is a graded result, not a
                ' failure of the step.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the view is Notes Master. Slides must be horizontal, otherwise the
            ' answer gets Html_Response_B.
            If oPresentation.PageSetup.SlideOrientation <> Microsoft.Office.Core.MsoOrientation.msoOrientationHorizontal Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Notes pages must be vertical. This is the last condition before full marks.
            If oPresentation.PageSetup.NotesOrientation <> Microsoft.Office.Core.MsoOrientation.msoOrientationVertical Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All three conditions passed, so the score is 100 with the common well-done message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            myWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x4509_Test_Error)
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw myWindowsApplicationException
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Unlike the other phases, Test builds its own Ok state and does not call the base method.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' If the common checks are not Ok, the user settings are not restored. When the
            ' state is None, closing the files in both folders is tried first. A failed
            ' close is returned instead; a successful close still returns the original
            ' None state.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not oCloseReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile closes file number 1. Application settings are restored only once
            ' the other files are closed too.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes anything still open in the working folder and in the template folder, which
            ' are the two folders that PreInit and Init used.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If Not oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Runs only after every close step above returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            myWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU2x4509_TestComplete_Error)
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw myWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base TestComplete is reached only when every close step returned Ok and
        ' QuitAppForHiddenPresentation has run.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
