' Runs one Word exercise through the plugin's lifecycle phases, each an override that the base
' manager calls in turn. PreInit captures the user's Word settings into pioUserParameters and
' empties the template folder. Init copies the exercise file and templates, then opens the copy.
' InitComplete turns style previews off. The learner is expected to turn them back on, which Test
' scores. TestComplete restores the captured settings and closes files. Every phase returns early
' with a non-Ok ReadyState from a helper, rethrows WindowsApplicationException unchanged, and
' wraps any other exception with its own error number from enuExceptionNumber.
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Extensions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4403
  Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

  ''' <summary>
  ''' Holds one error number per lifecycle phase, running consecutively from 2021133 for PreInit to
  ''' 2021138 for TestComplete. A phase assigns its number to ErrorNumber only when it wraps an
  ''' unexpected exception.
  ''' </summary>
  Friend Enum enuExceptionNumber
    AU3x4403_PreInit_Error = 2021133
    AU3x4403_Init_Error = 2021134
    AU3x4403_InitComplete_Error = 2021135
    AU3x4403_PreTest_Error = 2021136
    AU3x4403_Test_Error = 2021137
    AU3x4403_TestComplete_Error = 2021138
  End Enum

  ''' <summary>
  ''' Holds the Word settings captured in PreInit. Init passes them to SaveParamDocument, and
  ''' TestComplete hands them to both restore calls. It stays Nothing if PreInit returns or throws
  ''' before the capture.
  ''' </summary>
  Private pioUserParameters As Tools.UserParameters

  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return Nothing
    End Get
  End Property
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Protected Overloads Property Paths() As Component.Paths
    Get
      ' Narrows the base field to the component-specific Paths type so that SourceFilePath and
      ' FullTemplatePath can be reached. CType throws if the stored object is of another type.
      Return CType(pioPaths, Component.Paths)
    End Get
    Set(value As Component.Paths)
      pioPaths = value
    End Set
  End Property
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function PreInit() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
      Dim oResponse As ReadyState
      oResponse = My.Component.PreInit.isApplicationInstalled(Resources)
      ' A non-Ok answer ends PreInit at once, skipping the folder cleanup, the settings capture
      ' and the base PreInit.
      If oResponse.ReadyState <> ReadyState.EnuReadyState.Ok Then : TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oResponse : End If

      ' Clears the template folder before Init copies templates into it, so files from an earlier
      ' run are not mixed with the new copies.
      Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
      ' Captures the application settings before any later phase changes them, so TestComplete has
      ' something to restore.
      Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

    Catch oEx As WindowsApplicationException
      ' Exceptions of this type already carry their own number, so the bare Throw passes them on
      ' with their stack intact.
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw
    Catch oEx As Exception
      ' Wraps the exception with the original as its inner exception, so the caller sees one
      ' exception type tagged with this phase's number.
      Dim oResultEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
      oResultEx.ErrorNumber = enuExceptionNumber.AU3x4403_PreInit_Error
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw oResultEx
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    ' Reached only when every step succeeded.
    Return MyBase.PreInit()
  End Function
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function Init() As ReadyState
    Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Dim oSourceFileInfoBackup As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
    Dim oSourceFolderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
    Dim oSourceFolderInfoTemplate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
    Try

      ' Copies exactly one named file into the working folder given by Paths(Resources), renaming
      ' it from File_SourceName_1 to File_DestinationName_1 on the way.
      oSourceFolderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
      oSourceFolderInfo.SourceFolder = Me.Paths.SourceFilePath
      oSourceFolderInfo.DestinationFolder = Me.Paths(Resources)
      oSourceFileInfoBackup = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
      oSourceFolderInfo.FileInfosList.Add(oSourceFileInfoBackup)
      Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSourceFolderInfo)

      ' Copies from the same source folder to the template path. No file entries are added here,
      ' unlike the first copy.
      oSourceFolderInfoTemplate = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
      oSourceFolderInfoTemplate.SourceFolder = Me.Paths.SourceFilePath
      oSourceFolderInfoTemplate.DestinationFolder = Me.Paths.FullTemplatePath(Resources)
      Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSourceFolderInfoTemplate)

      ' Opens the renamed copy in the working folder, not the source file. GetFullPath turns the
      ' combined folder and file name into an absolute path for Word.
      oWordDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(oSourceFolderInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
      oWordDocument.Activate()
      If (Not oWordDocument Is Nothing) Then
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
      End If

      ' Applies the settings captured in PreInit. This depends on PreInit having filled
      ' pioUserParameters.
      My.Component.Init.SaveParamDocument(pioUserParameters)

      My.Component.Init.FinalTasks(Resources, Paths)

    Catch oEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw
    Catch oEx As Exception
      Dim oResultEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
      oResultEx.ErrorNumber = enuExceptionNumber.AU3x4403_Init_Error
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw oResultEx
    Finally
      ' Only the local references are cleared. The document opened above stays open in Word for
      ' the later phases.
      oSourceFolderInfo = Nothing
      oSourceFileInfoBackup = Nothing
      oSourceFolderInfoTemplate = Nothing
      oWordDocument = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    ' The base Init runs only after the file copies and the document opening have succeeded.
    Return MyBase.Init()
  End Function
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function InitComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    Try
      ' Saves only when Word has at least one open document. That document is normally the copy
      ' that Init opened and activated.
      If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
        My.Component.ApplicationManager.Application.ActiveDocument.Save()
        ' Sets the starting state of the exercise, the same flag that Test later reads.
        My.Component.ApplicationManager.Application.ShowStylePreviews = False
      End If
    Catch oEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw
    Catch oEx As Exception
      Dim oResultEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oEx)
      oResultEx.ErrorNumber = enuExceptionNumber.AU3x4403_InitComplete_Error
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw oResultEx
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()
  End Function
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function PreTest() As ReadyState
    Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
    Dim _enuReadyState As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    Try

      ' Each check in this chain returns its ReadyState as soon as it is not Ok, so later checks
      ' run only when the earlier ones pass.
      _enuReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
      If _enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return _enuReadyState
      End If

      My.Component.ApplicationManager.Activate()

      ' oWordDocument goes in as Nothing. The same variable is then handed to the activity and
      ' bookmark checks, for the copy in the working folder.
      _enuReadyState = My.Component.PreTest.GetDocument(Resources, oWordDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
      If _enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return _enuReadyState
      End If

      _enuReadyState = My.Component.PreTest.IsDocumentActive(Resources, oWordDocument)
      If _enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return _enuReadyState
      End If

      ' Lists the one bookmark that the working document must contain for the test to proceed.
      Dim arrBookmarks() As String = {"e01"}
      _enuReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oWordDocument, arrBookmarks)
      If _enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return _enuReadyState
      End If

    Catch oEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw
    Catch oEx As Exception
      Dim oResultEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
      oResultEx.ErrorNumber = enuExceptionNumber.AU3x4403_PreTest_Error
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw oResultEx
    Finally
      oWordDocument = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest()
  End Function
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
    ' Creates the result before any other step, so the caller's reference is replaced even when an
    ' exception follows.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result
    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    Try
      ' Scores on one Word setting. For example, if previews are still False as InitComplete left
      ' them, the score is 0 with the Html_Response_A message. If the learner switched them on,
      ' the score is 100 with the well-done message. Both outcomes return Ok, so ReadyState
      ' reports only that the test ran.
      If My.Component.ApplicationManager.Application.ShowStylePreviews = False Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      Else
        result.Score = 100
        result.Message = Me.Resources.HtmlWellDone
      End If
    Catch oEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw
    Catch oEx As Exception
      Dim oResultEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oEx)
      oResultEx.ErrorNumber = enuExceptionNumber.AU3x4403_Test_Error
      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw oResultEx
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    ' This method does not call the base Test. It always builds its own Ok state.
    Return New ReadyState(ReadyState.EnuReadyState.Ok)

  End Function
  '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
  Public Overrides Function TestComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try
      Dim oResponse As ReadyState
      ' Any answer other than Ok ends TestComplete before the settings are restored.
      oResponse = My.Component.TestComplete.CommonTasks(Me.Resources)
      If oResponse.ReadyState <> ReadyState.EnuReadyState.Ok Then
        ' When the answer is None, both folders are cleaned before returning. A failure from that
        ' cleanup is returned in place of the original None answer.
        If oResponse.ReadyState = ReadyState.EnuReadyState.None Then
          Dim _enuReadyState As ReadyState
          _enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
          If _enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return _enuReadyState
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oResponse
      End If

      ' Document settings are restored here, while the working file is still open. Application
      ' settings follow only after the other files have closed.
      My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      oResponse = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      If oResponse.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oResponse
      End If

      My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)


      ' The last cleanup step covers both the working folder and the template folder. Its failure
      ' is returned rather than thrown.
      oResponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
      If oResponse.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oResponse
      End If

    Catch oEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw
    Catch oEx As Exception
      Dim oResultEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
      oResultEx.ErrorNumber = enuExceptionNumber.AU3x4403_TestComplete_Error
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw oResultEx
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    ' The base TestComplete runs only when every close and restore step answered Ok.
    Return MyBase.TestComplete()
  End Function

End Class
