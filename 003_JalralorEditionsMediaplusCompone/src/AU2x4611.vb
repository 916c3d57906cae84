' Runs one PowerPoint exercise through the base manager's lifecycle overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application, empties the
' template folder and saves application settings. Init copies the source presentation into the
' working folder and opens it. PreTest checks that working copy, Test scores it by looking for a
' signature with a configured text, and TestComplete restores settings and closes files. The field
' pioUserParameters is filled in PreInit and read in Init and TestComplete, so PreInit must run
' first. Each phase rethrows WindowsApplicationException unchanged, wraps any other exception with
' its own enum number, and, except Test, returns the base class's result on success.
#Region "Imports"

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component

Imports Jalralor.Editions.Common.Exceptions

Imports PPT = Microsoft.Office.Interop.PowerPoint

#End Region

''' <summary>
''' Holds no state of its own beyond the saved user parameters; the file locations come from
''' Resources and Paths, and every call to the application goes through
''' My.Component.ApplicationManager.
''' </summary>
Friend Class AU2x4611
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"

    ''' <summary>
    ''' Set only at the end of a successful PreInit and left Nothing if PreInit returns early or
    ''' throws. Init passes it to SaveParamPresentation and FinalTasks, and TestComplete hands it
    ''' back to the two Restore calls.
    ''' </summary>
    Private pioUserParameters As UserParameters

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so only calls made through a reference typed
    ''' as this class reach this Paths-typed accessor over the inherited pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public (Overrides) Methods"

#Region "PreInit"
    ''' <summary>
    ''' Runs its checks in order and returns the first non-OK ReadyState at once, skipping every
    ''' later step.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ioReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            ' Runs after the install check but before the dialog check, so if the dialog check
            ' then fails, the template folder has already been emptied.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Reached only when both checks returned OK, so settings are captured only for a run
            ' that can go on to Init.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack, so errors already wrapped
            ' further down are not wrapped twice.
            Throw
        Catch ioException As Exception
            ' The original exception becomes the inner exception, and the phase's enum value
            ' (2032049 here) lets callers tell the failing phase apart from the message text.
            Dim ioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ioException)
            ioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x4611_PreInit_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioWindowsApplicationException2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ioFolderInfos1 As FolderInfos = Nothing
        Dim ioFileInfos1 As FileInfos = Nothing
        Dim ioFolderInfos2 As FolderInfos = Nothing
        Dim ioPresentation As PPT.Presentation = Nothing

        Try

            'Operation 1
            ioFolderInfos1 = New FolderInfos
            ' One FolderInfos with a single FileInfos pair: FileCopy copies File_SourceName_1 from
            ' SourceFilePath to File_DestinationName_1 in Paths.Item(Resources).
            ioFolderInfos1.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfos1.DestinationFolder = Me.Paths.Item(Resources)
            ioFileInfos1 = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos1.FileInfosList.Add(ioFileInfos1)
            FileSystem.FileCopy(ioFolderInfos1)

            'Step 2
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy, not the source, by joining the same destination folder and file name
            ' used for the copy. The positional arguments are ReadOnly False, Untitled False and
            ' WithWindow True, so the file opens editable, under its own name, in a visible
            ' window.
            ioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos1.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), False, False, True)
            If Not ioPresentation Is Nothing Then
                ' Maximizing only when Open gave back a presentation keeps ActiveWindow from being
                ' touched when nothing was opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the presentation is open, so presentation-level settings are saved
            ' against the working copy before FinalTasks.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ioException As Exception
            Dim ioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioException)
            ioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x4611_Init_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioWindowsApplicationException2
        Finally
            ' Runs on both the success and the exception paths and only drops the local
            ' references; the opened presentation itself stays open for later phases.
            ioFolderInfos1 = Nothing
            ioFileInfos1 = Nothing
            ioFolderInfos2 = Nothing
            ioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no presentation open there is no ActivePresentation, so the signature pane step
            ' is skipped entirely.
            If (My.Component.ApplicationManager.Application.Presentations.Count > 0) Then
                ' Reads the pressed state of the ribbon control FileViewDigitalSignatures, which
                ' tells whether the signatures pane is showing.
                Dim bIsShowSignaturePanel As Boolean = My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileViewDigitalSignatures")

                ' Either branch leaves ShowSignaturesPane False. When the pane was not showing, it
                ' is turned on and then straight back off; when it was showing, it is only turned
                ' off.
                If (False = bIsShowSignaturePanel) Then
                    My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = True
                    My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False
                Else
                    My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False
                End If
            End If

        Catch ioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ioException As Exception
            Dim ioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioException)
            ioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x4611_InitComplete_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioWindowsApplicationException2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Four checks run in sequence, and the first non-OK ReadyState is returned so that later
    ''' checks never see an unverified presentation.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim ioPresentation As PPT.Presentation = Nothing

        Try

            Dim ioReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' The path is built from the same Paths.Item folder and File_DestinationName_1 that
            ' Init used, so the lookup targets the working copy. ioPresentation is then handed to
            ' the two checks below.
            ioReadyState = My.Component.PreTest.GetPresentation(Me.Resources, ioPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState

            End If
            ioReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, ioPresentation)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.TagOk(Me.Resources, ioPresentation)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ioException As Exception
            Dim ioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ioException)
            ioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x4611_PreTest_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioWindowsApplicationException2
        Finally
            ' Only the local reference is released; the presentation stays open for Test, which
            ' reads ActivePresentation.
            ioPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test "
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a new instance before any check, so whatever the caller passed
        ' in is discarded on every call.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Dim bIsSignaturePresent As Boolean = False

        ' Read before the Try, so an exception here escapes as is, without the wrapping and
        ' closing trace of the catch blocks.
        Dim ioActivePresentation As PPT.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' Signatures is indexed from 1, so the loop runs 1 to Count. It stops at the first
            ' signature whose SignatureText equals Var_Signature. With three signatures and a
            ' match at the second, it exits at iCpt = 2 and never reads the third.
            If ioActivePresentation.Signatures.Count <> 0 Then
                Dim iCpt As Integer
                For iCpt = 1 To ioActivePresentation.Signatures.Count
                    If (ioActivePresentation.Signatures(iCpt).Details.SignatureText = Resources.GetStringValue("Var_Signature")) Then
                        bIsSignaturePresent = True
                        Exit For
                    End If
                Next
            End If

            ' Both branches return OK, so the outcome is carried only in result: Score 0 with
            ' Html_Response_A when a matching signature is found, Score 100 with HtmlWellDone when
            ' none is. Test returns directly and never calls MyBase.Test.
            If bIsSignaturePresent Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            End If

        Catch ioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ioException As Exception
            Dim ioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ioException)
            ioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x4611_Test_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ioWindowsApplicationException2
        Finally
            ioActivePresentation = Nothing
        End Try

    End Function
#End Region

#Region "TestComplete "
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                ' Only a None state closes the exercise files before returning. Any other non-OK
                ' state is returned with files left open. If closing fails, its state is
                ' returned instead of None.
                If ioReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    ' The same folders are passed here as in the normal path below, so the None
                    ' path closes the same set of files.
                    Dim ioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If ioCloseReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Presentation settings are restored while working file 1 is still open, and that file
            ' is closed before the other files are closed.
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Application settings are restored only after CloseOtherFiles returned OK; an earlier
            ' non-OK return skips this restore and all later cleanup.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' The same two folders as the None path above, passed here only after settings have
            ' been restored.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Runs last, and only when every preceding close step returned OK.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ioWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ioException As Exception
            Dim ioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ioException)
            ioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x4611_TestComplete_Error
            Trace.TraceError("Error : " & ioWindowsApplicationException2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioWindowsApplicationException2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region "enuExceptionNumber"
    ''' <summary>
    ''' One consecutive number per phase, 2032049 to 2032054, set as ErrorNumber in that phase's
    ''' catch block; each value must stay unique to keep phases distinguishable.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4611_PreInit_Error = 2032049
        AU2x4611_Init_Error = 2032050
        AU2x4611_InitComplete_Error = 2032051
        AU2x4611_PreTest_Error = 2032052
        AU2x4611_Test_Error = 2032053
        AU2x4611_TestComplete_Error = 2032054
    End Enum
#End Region

End Class
