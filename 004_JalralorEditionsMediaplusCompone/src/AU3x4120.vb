' Runs one Word exercise through its base manager's lifecycle hooks (PreInit, Init, InitComplete,
' PreTest, Test, TestComplete), then scores what the user did. PreInit checks that the application
' is installed, empties the template folder, runs the common start-up tasks for the application
' process and saves the application settings into pioUserParameters. Init copies the exercise
' files and saves the document settings, Test grades the active document, and TestComplete
' restores both sets of settings and closes files. Every hook rethrows a
' WindowsApplicationException unchanged, wraps any other exception with a numbered error code, and
' calls FinTrace on each exit path before returning or throwing.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4120
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"

    ''' <summary>
    ''' Error codes for the wrapped exceptions, one per hook plus one for isTemplateDocument,
    ''' running consecutively from 2021313 to 2021319; each catch block puts its own code in
    ''' ErrorNumber so callers can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4120_PreInit_Error = 2021313
        AU3x4120_Init_Error = 2021314
        AU3x4120_InitComplete_Error = 2021315
        AU3x4120_PreTest_Error = 2021316
        AU3x4120_Test_Error = 2021317
        AU3x4120_TestComplete_Error = 2021318
        AU3x4120_isTemplateDocument_Error = 2021319
    End Enum

#End Region

#Region "Constants"

#End Region

#Region "Fields"

    ''' <summary>
    ''' Filled only by PreInit, then read by Init through SaveParamDocument and by TestComplete
    ''' through RestoreParamDocument and RestoreParamApplication; if PreInit returned early or was
    ''' never called, those later calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Views the base class's pioPaths field as the Word component's Paths type; the getter casts
    ''' with CType, so it throws if pioPaths holds an object of another type, and the setter writes
    ''' straight back to the same base field.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "New"

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Steps run in a fixed order and stop at the first non-Ok state from the install check, so on
    ''' that path the template folder is left untouched and no settings are saved; on success the
    ''' base PreInit result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            ' Check if application is install on the client machine
            Dim oRdy As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returns the install check's own state unchanged, so the caller sees the exact reason
            ' rather than a generic failure.
            If oRdy.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oRdy
            End If

            ' Empty the template folder
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Then kill the word process
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Save the user parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exWAE As WindowsApplicationException
            ' Exceptions already of the plugin's type keep their original error number and
            ' message; only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oEx As Exception
            ' Wraps the cause as the inner exception, so the original stack stays reachable from
            ' oNewEx.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_PreInit_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the contents of SourceFilePath twice, first into the folder given by Paths(Resources)
    ''' and then into FullTemplatePath, and then saves document settings from pioUserParameters and
    ''' runs FinalTasks with the same Paths. The template copy relies on PreInit having emptied that
    ''' folder first.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oDocument As Document = Nothing
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oSources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oTemplates As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

            ' Copy the source files in the sources folder
            oSources = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Destination for the working copies is the default Paths member looked up with
            ' Resources.
            oSources.SourceFolder = Paths.SourceFilePath
            oSources.DestinationFolder = Paths(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSources)


            ' Copy the template files in the template folder
            oTemplates = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The templates come from the same source folder as the working files, only the
            ' destination differs.
            oTemplates.SourceFolder = Me.Paths.SourceFilePath
            oTemplates.DestinationFolder = Me.Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplates)

            ' Set the windows state
            If oDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            ' Save the user parameters for the document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Finaly, do the final tasks
            My.Component.Init.FinalTasks(Resources, Me.Paths)

        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_Init_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oNewEx

        Finally
            ' Clean all visuals objects
            oSources = Nothing
            ' Runs in the Finally, so the locals are released on normal return and when an
            ' exception is thrown.
            oFileInfos = Nothing
            oTemplates = Nothing
            oDocument = Nothing
        End Try
        ' Tracing ends here only on success; the catch blocks close their own trace before
        ' rethrowing.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Reads ActiveDocument only when at least one document is open, because Word raises an
            ' error on ActiveDocument when none is; with no documents, nothing is saved and the
            ' base result is returned.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then My.Component.ApplicationManager.Application.ActiveDocument.Save()
        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            ' The message text is the same as Init's, so the InitComplete_Error number is what
            ' tells the two phases apart in logs.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_InitComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Activation of the Word application happens only after the common pre-test tasks report Ok;
    ''' any other state is handed back without activating.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim oDocument As Document = Nothing
        Try
            ' Activate and select the window
            Dim oRdy As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oRdy.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oRdy
            End If


            ' Activate & select the word application
            My.Component.ApplicationManager.Activate()

        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_PreTest_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the user's document: result is replaced with a new object before any check, so the
    ''' caller never gets a stale score. Checks A, B and C run in order and the first that matches
    ''' sets score 0 with its message. The returned ReadyState is Ok either way, because it reports
    ''' that grading ran; whether the answer was right is carried by result.Score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Dim oDocument As Document = Nothing

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' Test A - Checks if the user have not created a new document
            If My.Component.ApplicationManager.Application.Documents.Count = 0 Then
                ' No open document at all means the user never created one, so the later checks,
                ' which read ActiveDocument, are never reached.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Test B - checks if the new document it is a local filr document
            If My.Component.ApplicationManager.Application.ActiveDocument.Path <> "" Then
                ' Path is empty for a document never saved to disk, so a non-empty path means the
                ' active document was opened or saved as a file rather than freshly created; for
                ' example one open, saved document gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Test C - Checks if it is a new templates document
            If isTemplateDocument(Resources, My.Component.ApplicationManager.Application.ActiveDocument) Then
                ' Reached only by an unsaved new document; rejects it if isTemplateDocument finds
                ' signs that it did not come from the plain new-document command.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' If we have come this far, then the solution is good
            result.Score = 100
            ' Full marks only when none of checks A, B and C matched.
            result.Message = Resources.HtmlWellDone
        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_Test_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oNewEx
        Finally
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Order matters: document settings are restored, new files closed, other files closed,
    ''' application settings restored, and finally files in the two working folders are closed. A
    ''' non-Ok state from CloseOtherFiles returns at once, so application settings then stay
    ''' unrestored and the folder files stay open.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Activate the window to use ID
            Dim oRdy As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oRdy.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing the folder files; if
                ' that close succeeds, the original None is what gets returned, for example None
                ' then Ok returns None, while None then a failure returns the failure. Any other
                ' non-Ok state returns without closing anything.
                If oRdy.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Save and close all docs of jalralor folders
                    Dim oReady As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oRdy
            End If

            ' Restore user parameters for document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Close all new files 
            My.Component.TestComplete.CloseNewFiles()

            ' Close all original documents without saving
            oRdy = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oRdy.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oRdy
            End If

            ' Restore user parameters for the application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' Save and close all docs of jalralor folders
            oRdy = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Last step; a non-Ok state here is returned instead of the base TestComplete result.
            If oRdy.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oRdy
            End If


        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_TestComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oNewEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Private Methods"
    ''' <summary>
    ''' Returns True as soon as any one of three signs is found, otherwise False. The signs are that
    ''' the caption of the first control on the Standard command bar differs from the
    ''' Var_ControlNewDocument_Name resource, that the document type is not wdTypeDocument, or that
    ''' the document has exactly two content controls with at least one text control and one group
    ''' control among them.
    ''' </summary>
    Private Function isTemplateDocument(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal odocument As Microsoft.Office.Interop.Word.Document) As Boolean
        Dim oControlOne As Boolean = False
        Dim oControlTwo As Boolean = False
        Dim oControl As Microsoft.Office.Interop.Word.ContentControl
        TraceHelp.DebutTrace(Me.GetType().ToString(), "isTemplateDocument")
        Try

            ' Repérage du clic sur le "Nouveau document", si le thème n'est pas activé
            If My.Component.ApplicationManager.Application.CommandBars("Standard").Controls(1).Caption <> resources.GetStringValue("Var_ControlNewDocument_Name") Then
                ' A caption mismatch alone is enough to answer True; the document itself is not
                ' inspected.
                TraceHelp.FinTrace(Me.GetType().ToString(), "isTemplateDocument", "True")
                Return True
            End If

            ' un document "Nouveau" a comme Type 0 (wdTypeDocument)

            If odocument.Type <> Microsoft.Office.Interop.Word.WdDocumentType.wdTypeDocument Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "isTemplateDocument", "True")
                Return True
            End If

            ' Comparison of the nomber of content cotnrol
            If odocument.ContentControls.Count() = 2 Then

                ' Is the controls are presents
                For Each oControl In odocument.ContentControls
                    ' Both flags are set across the loop rather than per control, so two text
                    ' controls leave oControlTwo False and the result falls through to False.
                    If oControl.Type = WdContentControlType.wdContentControlText Then oControlOne = True
                    If oControl.Type = WdContentControlType.wdContentControlGroup Then oControlTwo = True
                Next oControl

                ' Then return if all the control are present
                If oControlOne And oControlTwo Then
                    ' Needs the count of exactly two and both types; three controls that include a
                    ' text and a group still give False because the count test fails first.
                    TraceHelp.FinTrace(Me.GetType().ToString(), "isTemplateDocument", "True")
                    Return True
                End If
            End If

            ' Return the default value
            TraceHelp.FinTrace(Me.GetType().ToString(), "isTemplateDocument", "False")
            Return False
        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isTemplateDocument")
            Throw
        Catch oEx As Exception
            ' Unlike the other hooks' messages, this one names the function instead of the class
            ' type, and it carries its own isTemplateDocument_Error number, which is what reaches
            ' Test's catch as a WindowsApplicationException and is rethrown unchanged.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isTemplateDocument", oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU3x4120_isTemplateDocument_Error
            Trace.TraceError("Error : " & oNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "isTemplateDocument")
            Throw oNewEx
        End Try
    End Function

#End Region

End Class
