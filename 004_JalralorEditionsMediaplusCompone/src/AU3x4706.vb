' Runs one graded Word envelope exercise through the six lifecycle overrides of the assigned-unit
' manager base class. PreInit checks the application and saves user settings, and Init copies the
' exercise files and opens the working document. InitComplete sets the envelope default size, and
' PreTest verifies the document and a bookmark. Test grades the envelope, and TestComplete
' restores settings and closes files. PreInit must run first, because the user parameters it saves
' are the shared state that Init and TestComplete read.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4706
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' One error number per lifecycle phase. Each is written into ErrorNumber of the
    ''' WindowsApplicationException that wraps any other exception raised in that phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4706_PreInit_Error = 2021851
        AU3x4706_Init_Error = 2021852
        AU3x4706_InitComplete_Error = 2021853
        AU3x4706_PreTest_Error = 2021854
        AU3x4706_Test_Error = 2021855
        AU3x4706_TestComplete_Error = 2021856
    End Enum
#Region "Members"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. It is then passed to SaveParamDocument in Init
    ''' and to both restore calls in TestComplete, and it stays Nothing until PreInit has reached
    ''' that assignment.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Outcome of getStateAddress: Here when the address range could be read, notHere for the one
    ''' COM error code it singles out, and notCorrect for any other COM error.
    ''' </summary>
    Private Enum enuEnvelopeAddressState
        notHere = 0
        notCorrect = 1
        Here = 2
    End Enum
#End Region
#Region "Properties"
    'Readonly Property
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member so that code in this class gets the typed Component.Paths. The CType
    ''' cast throws InvalidCastException if the base field holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region
#Region "PreInit"
    ''' <summary>
    ''' Returns the installation check's state unchanged when it is not Ok, before any folder is
    ''' emptied or parameter saved. On success it clears the full template folder, runs the shared
    ''' start-up tasks for the application process, then stores the saved user parameters.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Check if the application is installed
            'Call Component's task
            Dim isAppOK As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here leaves pioUserParameters as Nothing, so the later phases that use it
            ' would be handed Nothing.
            If isAppOK.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return isAppOK
            End If

            'Empty the folder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Carry out common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Saved current user parameters: text autocorrect and current document.
            'Set the required state of the autocorrect functionalities
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exWae As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the program's own type pass through unchanged, keeping their
            ' original error number; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged through
            ' Trace before being rethrown, so the caller receives a WindowsApplicationException
            ' carrying the phase number.
            Dim oExWae As Common.Exceptions.WindowsApplicationException
            oExWae = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            oExWae.ErrorNumber = CInt(enuExceptionNumber.AU3x4706_PreInit_Error)
            Trace.TraceError("Error : " + oExWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExWae
        Finally
        End Try
        ' Reached only when every step succeeded. The final state then comes from the base
        ' implementation, not from the installation check.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region
#Region "Init"
    ''' <summary>
    ''' Copies the exercise files, opens the copy of the working document in Word, maximizes its
    ''' window and saves document-level settings. Failures are wrapped with the Init error number.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim docWorking As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fioSource As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim fools2 As Client.Plugin.Base.Component.FolderInfos
        Try

            ' First copy goes from the source folder to the folder given by Paths(Resources). It
            ' has a single file entry that maps the File_SourceName_1 resource name to
            ' File_DestinationName_1.
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            fioSource = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(fioSource)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            ' Second copy goes from the same source folder to the full template folder, which
            ' PreInit emptied. No file entries are added to this FolderInfos.
            fools2 = New Client.Plugin.Base.Component.FolderInfos
            fools2.SourceFolder = Paths.SourceFilePath
            fools2.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(fools2)

            'Open document
            With My.Component.ApplicationManager.Application.Documents
                ' The path is built from the first copy's destination folder and destination name,
                ' so it points at the file just copied. PreTest rebuilds the same path to find
                ' this document again.
                docWorking = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, _
                                                               Resources.GetStringValue("File_DestinationName_1"))))
            End With

            'Activate working document
            docWorking.Activate()

            'Set the window state
            If docWorking IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            'Save current user parameters: check spelling and zoom
            'Set the required state of the spelling and zoom
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Carry out common tasks
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch exWae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim oExWae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oExWae.ErrorNumber = CInt(enuExceptionNumber.AU3x4706_Init_Error)
            Trace.TraceError("Error : " + oExWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExWae
        Finally
            ' Only the local references are cleared here; the opened document stays open in Word
            ' for the later phases.
            oFolderInfos = Nothing
            fioSource = Nothing
            fools2 = Nothing
            docWorking = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region
#Region "InitComplete"
    ''' <summary>
    ''' Sets the active document's envelope default size to the Var_DefaultEnvelopeSize resource,
    ''' then saves that document. With no document open it changes nothing and returns the base
    ''' result.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Set default envelope size only if there is a document
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Test compares DefaultSize against Var_EnvelopeSize, a different resource key.
                ' When the two values differ, the document therefore starts in a failing state for
                ' that check.
                My.Component.ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize = Resources.GetStringValue("Var_DefaultEnvelopeSize")
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch exWae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oExWae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            oExWae.ErrorNumber = CInt(enuExceptionNumber.AU3x4706_InitComplete_Error)
            Trace.TraceError("Error : " + oExWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExWae
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' Runs four checks in order: common tasks, locating the working document by path, confirming
    ''' it is active, then confirming its bookmark. It returns the first non-Ok state unchanged, and
    ''' Word is activated between the first and second checks.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim docWorking As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '##################################
            'Carry out common tasks
            '##################################
            Dim isOk As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' A non-Ok state from any check is handed straight back to the caller, and none of the
            ' later checks run.
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isOk
            End If

            '##################################
            'Activate Word application
            '##################################
            My.Component.ApplicationManager.Activate()

            '##################################
            'Get working document
            '##################################
            isOk = My.Component.PreTest.GetDocument(Resources, docWorking, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isOk
            End If

            '##################################
            'Check that working document is active
            '##################################
            isOk = My.Component.PreTest.IsDocumentActive(Resources, docWorking)
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isOk
            End If
            ' One-element array holding the single bookmark name checked in the working document.
            Dim strBookmark As String() = New String(0) {}
            strBookmark(0) = "e01"
            isOk = My.Component.PreTest.IsBookmarkOK(Resources, docWorking, strBookmark)
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return isOk
            End If
        Catch exWae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim oExWae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            oExWae.ErrorNumber = CInt(enuExceptionNumber.AU3x4706_PreTest_Error)
            Trace.TraceError("Error : " + oExWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExWae
        Finally
            docWorking = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region
#Region "Test"
    ''' <summary>
    ''' Grades the active document's envelope, writing Score and Message into a new result. Every
    ''' graded outcome, pass or fail, returns ReadyState Ok; only exceptions signal an error. Checks
    ''' run in a fixed order, and the first failure picks the message, from Html_Response_A to
    ''' Html_Response_F.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim enuEnvelopeAddressCheckState As enuEnvelopeAddressState
        Dim enuEnvelopeReturnAddressCheckState As enuEnvelopeAddressState
        Dim docWorking As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oEnvelopeWorking As Microsoft.Office.Interop.Word.Envelope = Nothing
        Dim strEnvelopeAddress As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Initialize the result of this AU
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Get working document
        docWorking = My.Component.ApplicationManager.Application.ActiveDocument

        ' Reads ActiveDocument directly rather than finding the document by path, so it relies on
        ' PreTest having confirmed that the working document is the active one.
        Try
            'Get envelope from the working document
            oEnvelopeWorking = docWorking.Envelope

            'Get the address and return address state
            enuEnvelopeAddressCheckState = getStateAddress(oEnvelopeWorking, False)
            ' Both states are computed up front. The return-address state is used by the
            ' notCorrect check and again by the later return-address comparison.
            enuEnvelopeReturnAddressCheckState = getStateAddress(oEnvelopeWorking, True)

            'Not here: if the envelope doesn't exist
            If enuEnvelopeAddressCheckState = enuEnvelopeAddressState.notHere Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' A: reading the recipient address raised the specific COM error, taken as no
                ' envelope. The return-address state does not matter at this point.
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Not correct: if the envelope is not correct
            If enuEnvelopeAddressCheckState = enuEnvelopeAddressState.notCorrect Or enuEnvelopeReturnAddressCheckState = enuEnvelopeAddressState.notCorrect Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' E: either address raised some other COM error when read. VB's Or does not
                ' short-circuit, so both states are tested.
                result.Message = Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Put in memory the address value
            If CBool(Resources.GetStringValue("Var_EnvelopeEmptyLine")) = True Then
                ' Expected recipient text with an empty paragraph before the town. For example,
                ' name A, address B and town C give A, CR, B, CR, CR, C. CBool accepts only text
                ' such as True or False; any other text throws and ends as a Test_Error exception.
                strEnvelopeAddress = Resources.GetStringValue("Var_EnvelopeName") + Chr(13) + _
                                    Resources.GetStringValue("Var_EnvelopeAddress") + Chr(13) + Chr(13) + _
                                    Resources.GetStringValue("Var_EnvelopeTown")
            Else
                ' Same three lines joined by single carriage returns, with no empty line.
                strEnvelopeAddress = Resources.GetStringValue("Var_EnvelopeName") + Chr(13) + _
                    Resources.GetStringValue("Var_EnvelopeAddress") + Chr(13) + _
                    Resources.GetStringValue("Var_EnvelopeTown")
            End If

            'Check the envelope address: if the envelope address doesn't exist
            If oEnvelopeWorking.Address.Text Is Nothing Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' B: the recipient address range has no text.
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check the envelope address: if the envelope address is not correct
            If oEnvelopeWorking.Address.Text.ToLower <> strEnvelopeAddress.ToLower Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' B again: the recipient text differs from the expected string after both are
                ' lowercased. Only letter case is ignored, so extra spaces or a missing paragraph
                ' still fail.
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check the return address: if the return address doesn't exist
            If oEnvelopeWorking.ReturnAddress.Text Is Nothing Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' C: the return address range has no text.
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check the envelope return address: if the return address is not correct
            If enuEnvelopeReturnAddressCheckState = enuEnvelopeAddressState.notHere Or _
                oEnvelopeWorking.ReturnAddress.Text.ToLower <> Resources.GetStringValue("Var_EnvelopeUser").ToLower Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' C again: either the return address state is notHere, or its lowercased text
                ' differs from Var_EnvelopeUser.
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check the return address: if the return address is still active
            If My.Component.ApplicationManager.Application.UserAddress.ToLower = Resources.GetStringValue("Var_EnvelopeUser").ToLower Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                ' D: the return address text matched, but Word's application-level UserAddress
                ' still equals Var_EnvelopeUser too. Passing requires that application setting to
                ' differ.
                result.Message = Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check the envelope size: if the envelope size is not correct
            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Var_EnvelopeSize")
            ' F: a plain, case-sensitive comparison of the envelope default size with
            ' Var_EnvelopeSize; this is the last condition before success.
            If oEnvelopeWorking.DefaultSize <> Resources.GetStringValue("Var_EnvelopeSize") Then
                'Set the message which relates to the envelope's answer
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'OK!
            result.Score = 100
            ' All checks passed: full score, with the shared well-done message from Resources.
            result.Message = Me.Resources.HtmlWellDone


        Catch exWae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception

            ' Any other exception becomes a Test_Error exception. The caller's result was already
            ' replaced by a new Result object before the Try, so its earlier contents are not
            ' kept.
            Dim oExWae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            oExWae.ErrorNumber = CInt(enuExceptionNumber.AU3x4706_Test_Error)
            Trace.TraceError("Error : " + oExWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExWae
        Finally
            docWorking = Nothing
            oEnvelopeWorking = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Reached only through the success branch, since every failing check returns from inside
        ' the Try.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' Tears down after grading. It runs common tasks, restores document settings, closes the
    ''' working file and other files, restores application settings, then closes every file in the
    ''' program folders. A non-Ok state from a checked step is returned at once and skips the
    ''' remaining steps.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Carry out common tasks
            Dim isOk As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When common tasks report None rather than another non-Ok state, files in the
                ' folders are still closed before returning. A close failure replaces None as the
                ' returned state; otherwise None is returned.
                If isOk.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Receives Paths(Resources) and the full template path, the two destinations
                    ' Init copied into.
                    Dim isCloseOk As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If isCloseOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return isCloseOk
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isOk
            End If

            'Restore saved and current user parameters: check spelling and zoom
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            '-------------- Document team : each AU does not have to close the main working file --------------
            ' First step is active document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            '------------------------------------------------------------------------------------------

            'Close other files
            isOk = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips RestoreParamApplication and the final close of folder files.
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isOk
            End If


            'Restore saved and current user parameters: text autocorrect and current document
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Close all files in Jalralor folders: Source, Temp and FullTemplate
            isOk = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Application settings are restored before this final close, so a failure here leaves
            ' them already restored.
            If isOk.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isOk
            End If

        Catch exWae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oExWae As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            oExWae.ErrorNumber = CInt(enuExceptionNumber.AU3x4706_TestComplete_Error)
            Trace.TraceError("Error : " + oExWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExWae
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region
#Region "Functions / Methods"
    ''' <summary>
    ''' Reads the recipient or return address range but never uses it, so the outcome depends only
    ''' on whether the read raises a COMException. No exception gives Here, the listed error code
    ''' gives notHere, and any other COM code gives notCorrect. Exceptions of other types are not
    ''' caught here and reach the handler in Test.
    ''' </summary>
    Private Function getStateAddress(ByVal oenvelope As Microsoft.Office.Interop.Word.Envelope, ByVal bReturnAddress As Boolean) As enuEnvelopeAddressState
        Dim oRngAddress As Microsoft.Office.Interop.Word.Range = Nothing
        Dim strEnvelopeAddress As String = ""
        TraceHelp.DebutTrace(Me.GetType.ToString, "getStateAddress")
        Try
            'Get the address of the recipient address or of the return address
            If bReturnAddress Then
                oRngAddress = oenvelope.ReturnAddress
            Else
                oRngAddress = oenvelope.Address
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "getStateAddress", "enuEnvelopeAddressState.Here")
            Return enuEnvelopeAddressState.Here
        Catch eXcom As Runtime.InteropServices.COMException
            ' Only this exact ErrorCode maps to notHere; every other COM error falls through to
            ' notCorrect.
            If eXcom.ErrorCode = -2146822436 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "getStateAddress", "enuEnvelopeAddressState.notHere")
                Return enuEnvelopeAddressState.notHere
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "getStateAddress", "enuEnvelopeAddressState.notCorrect")
            Return enuEnvelopeAddressState.notCorrect
        End Try
    End Function

#End Region

End Class
