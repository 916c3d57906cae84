' Drives one Word exercise through the plugin phases PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. The phases depend on running in that order, because the user settings captured
' in PreInit are kept in pioUserParameters and used by Init and TestComplete. Init copies the
' exercise file into the working folder and opens it in Word. PreTest checks that this same file
' is open, active and carries bookmark e01, and Test scores 0 or 100 according to whether a
' digital signature with the configured text is present. Each phase that finishes normally returns
' the base class's result for that phase.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports WordInterop = Microsoft.Office.Interop.Word

Friend Class AU3x4910
 Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Members"

 Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enum"

 ''' <summary>
 ''' Holds one error number per phase. A phase sets it on the WindowsApplicationException it builds
 ''' when it wraps an unexpected exception.
 ''' </summary>
 Friend Enum enuExceptionNumber
   'AU3x4910 
   [AU3x4910_PreInit_Error] = 2021990
   [AU3x4910_Init_Error] = 2021991
   [AU3x4910_InitComplete_Error] = 2021992
   [AU3x4910_PreTest_Error] = 2021993
   [AU3x4910_Test_Error] = 2021994
   [AU3x4910_TestComplete_Error] = 2021995
 End Enum

#End Region

#Region "Public Overrides Property"
 Public Overrides ReadOnly Property [Guid]() As Guid
   Get
     Return Nothing
   End Get
 End Property

#End Region

#Region "Protected Property"

 ''' <summary>
 ''' Holds the folder locations, backed by pioPaths. Paths(Resources) is the folder the exercise
 ''' file is copied into, and FullTemplatePath is the template folder.
 ''' </summary>
 Protected Property Paths() As Component.Paths
   Get
     Return Me.pioPaths
   End Get
   Set(ByVal value As Component.Paths)
     Me.pioPaths = value
   End Set
 End Property

#End Region

#Region "Public Overrides Function"
 ''' <summary>
 ''' If the installation check is not Ok, returns its state unchanged and skips all set-up.
 ''' Otherwise it empties the template folder before Init refills it, runs the common tasks for the
 ''' application process, and captures the user settings.
 ''' </summary>
 Public Overrides Function PreInit() As ReadyState

   TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
   Try
     Dim oRS As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)


     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
       Return oRS
     End If

     FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

     My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

     Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

   Catch ex As Common.Exceptions.WindowsApplicationException
     TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     ' A WindowsApplicationException from a helper already carries its own number, so it is
     ' rethrown untouched after closing the trace. Every phase below repeats this pattern.
     Throw
   Catch ex As Exception
     ' Any other exception is wrapped with the class name and this phase's number, then logged
     ' through Trace. The trace is closed before throwing, so each DebutTrace still gets its
     ' FinTrace.
     Dim ex2 As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
     & Me.GetType.ToString, ex)
     ex2.ErrorNumber = enuExceptionNumber.AU3x4910_PreInit_Error
     System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
     TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     Throw ex2
   End Try
   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
   Return MyBase.PreInit()

 End Function

 ''' <summary>
 ''' Copies File_SourceName_1 from the source folder into Paths(Resources) under the name
 ''' File_DestinationName_1, then copies from the same source folder into the template folder. It
 ''' opens the copied file in Word and maximizes the window. PreTest rebuilds the same combined
 ''' path, so the two must stay in step.
 ''' </summary>
 Public Overrides Function Init() As ReadyState
   Dim oDocument As WordInterop.Document = Nothing
   TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
   Dim oSourceFile As FileInfos = Nothing
   Dim oSourceFolder As FolderInfos = Nothing
   Dim oTemplateFolder As FolderInfos = Nothing
   Try

     oSourceFolder = New FolderInfos
     oSourceFolder.SourceFolder = Me.Paths.SourceFilePath
     oSourceFolder.DestinationFolder = Me.Paths(Me.Resources)

     oSourceFile = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
     oSourceFolder.FileInfosList.Add(oSourceFile)
     FileSystem.FileCopy(oSourceFolder)

     oTemplateFolder = New FolderInfos
     oTemplateFolder.SourceFolder = Me.Paths.SourceFilePath
     oTemplateFolder.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
     FileSystem.FileCopy(oTemplateFolder)


     oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oSourceFolder.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
     oDocument.Activate()

     If Not oDocument Is Nothing Then
       My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WordInterop.WdWindowState.wdWindowStateMaximize
     End If

     ' Document settings are saved only once the exercise file is open. TestComplete restores them
     ' while that file is still open.
     My.Component.Init.SaveParamDocument(pioUserParameters)

     My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

   Catch ex As Common.Exceptions.WindowsApplicationException
     TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Throw
   Catch ex As Exception
     Dim ex2 As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase d'initialisation de la classe : " _
     & Me.GetType.ToString, ex)
     ex2.ErrorNumber = enuExceptionNumber.AU3x4910_Init_Error
     System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
     TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Throw ex2
   Finally
     ' Only the local references are dropped here. The opened document itself is left open in
     ' Word.
     oSourceFolder = Nothing
     oSourceFile = Nothing
     oTemplateFolder = Nothing

     oDocument = Nothing
   End Try
   TraceHelp.FinTrace(Me.GetType.ToString, "Init")
   Return MyBase.Init()

 End Function

 ''' <summary>
 ''' Acts only when Word has at least one open document, and always leaves the signature task pane
 ''' hidden. A hidden pane is shown and then hidden again, while a visible one is simply hidden.
 ''' </summary>
 Public Overrides Function InitComplete() As ReadyState
   TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

   Dim oTaskPane As WordInterop.TaskPane = Nothing
   Try

     If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
       oTaskPane = My.Component.ApplicationManager.Application.TaskPanes(WordInterop.WdTaskPanes.wdTaskPaneSignature)
       If Not oTaskPane.Visible Then

         oTaskPane.Visible = True
         oTaskPane.Visible = False
       Else

         oTaskPane.Visible = False
       End If
     End If

   Catch ex As Common.Exceptions.WindowsApplicationException
     TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Throw
   Catch ex As Exception
     Dim ex2 As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase d'initialisation de la classe : " _
     & Me.GetType.ToString, ex)
     ex2.ErrorNumber = enuExceptionNumber.AU3x4910_InitComplete_Error
     System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
     TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Throw ex2
   Finally
     oTaskPane = Nothing
   End Try
   TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
   Return MyBase.InitComplete()
 End Function

 ''' <summary>
 ''' Runs its checks in sequence and returns the first state that is not Ok, closing the trace
 ''' first. The checks are: common tasks, finding the file at the path Init opened, confirming it is
 ''' the active document, and confirming it contains the listed bookmarks.
 ''' </summary>
 Public Overrides Function PreTest() As ReadyState
   Dim oRS As ReadyState
   Dim oDoc As WordInterop.Document = Nothing

   TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
   Try
     oRS = My.Component.PreTest.CommonTasks(Me.Resources)
     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oRS
     End If

     'Activation de l'application
     My.Component.ApplicationManager.Activate()

     'Récuperation du document
     oRS = My.Component.PreTest.GetDocument(Me.Resources, oDoc, System.IO.Path.GetFullPath(IO.Path.Combine( _
     Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))


     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oRS
     End If

     oRS = My.Component.PreTest.IsDocumentActive(Me.Resources, oDoc)

     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oRS
     End If


     ' IsBookmarkOK takes an array of names, so this one-element array checks e01 alone.
     Dim sMarks(0) As String
     sMarks(0) = "e01"
     oRS = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDoc, sMarks)
     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oRS
     End If

   Catch ex As Common.Exceptions.WindowsApplicationException
     TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     Throw
   Catch ex As Exception
     Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
     & Me.GetType.ToString, ex)
     ex2.ErrorNumber = enuExceptionNumber.AU3x4910_PreTest_Error
     System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
     TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     Throw ex2
   Finally
     oDoc = Nothing
   End Try
   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
   Return MyBase.PreTest()

 End Function


 ''' <summary>
 ''' Scores against Word's active document, not the document found in PreTest. The result is
 ''' replaced with a new one before scoring.
 ''' </summary>
 Public Overrides Function Test(ByRef result As Result) As ReadyState

   Dim oDoc As WordInterop.Document = Nothing
   Dim bIsErr As Boolean = False

   TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
   result = New Result

   oDoc = My.Component.ApplicationManager.Application.ActiveDocument

   Try
     If oDoc.Signatures.Count <> 0 Then

       ' Signatures is indexed from 1. The loop does not stop at a match, so any signature whose
       ' text equals Var_SignatureName sets the flag. For example, with two signatures where only
       ' the second matches, bIsErr ends True and the score is 0. With no signatures the loop is
       ' skipped and the score is 100.
       For nI As Integer = 1 To oDoc.Signatures.Count
         If oDoc.Signatures(nI).Details.SignatureText = Me.Resources.GetStringValue("Var_SignatureName") Then
           bIsErr = True
         End If
       Next

     End If

     If bIsErr = True Then
       result.Score = 0
       result.Message = Me.Resources.GetStringValue("Html_Response_A")
       TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
       ' Both outcomes return Ok; the verdict travels in result.Score and result.Message, not in
       ' the state.
       Return New ReadyState(ReadyState.EnuReadyState.Ok)
     Else
       result.Score = 100
       result.Message = Me.Resources.HtmlWellDone

     End If


   Catch ex As Common.Exceptions.WindowsApplicationException
     TraceHelp.FinTrace(Me.GetType.ToString, "Test")
     Throw
   Catch ex As Exception
     Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
     & Me.GetType.ToString, ex)
     ex2.ErrorNumber = enuExceptionNumber.AU3x4910_Test_Error
     System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
     TraceHelp.FinTrace(Me.GetType.ToString, "Test")
     Throw ex2
   Finally
     oDoc = Nothing
   End Try

   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
   Return New ReadyState(ReadyState.EnuReadyState.Ok)

 End Function

 ''' <summary>
 ''' Undoes what the earlier phases set up. It restores document settings, closes the working file
 ''' and any other files, restores application settings, and finally closes whatever is still open
 ''' in the working and template folders.
 ''' </summary>
 Public Overrides Function TestComplete() As ReadyState
   TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

   Try

     Dim oRS As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       ' When common tasks report None, every file in the working and template folders is closed
       ' before returning. A failure from that close is returned instead of None. Any other state
       ' that is not Ok is returned as is, without closing anything.
       If oRS.ReadyState = ReadyState.EnuReadyState.None Then

         Dim oCloseRS As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
         If oCloseRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return oCloseRS

         End If
       End If
       TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oRS

     End If

     ' Document settings are restored while working file 1 is still open, and only then is that
     ' file closed.
     My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)
     My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

     'Fermetures des autres fichiers
     oRS = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oRS
     End If

     'Recuperation des parmètres de l'application
     My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
     ' Application settings are restored after the other files are closed. This folder-wide close
     ' then runs last over the working and template folders.
     oRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
     If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
       TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oRS
     End If

   Catch ex As Common.Exceptions.WindowsApplicationException
     TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Throw
   Catch ex As Exception
     Dim ex2 As New WindowsApplicationException( _
     "Une erreur est survenue durant la phase du testcomplete de la classe : " _
     & Me.GetType.ToString, ex)
     ex2.ErrorNumber = enuExceptionNumber.AU3x4910_TestComplete_Error
     System.Diagnostics.Trace.TraceError("Error : " & ex2.ToString)
     TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Throw ex2
   End Try
   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
   Return MyBase.TestComplete()
 End Function

#End Region


End Class
