''' <summary>
''' Grades a Word exercise by driving the assigned-unit lifecycle of PreInit, Init, InitComplete,
''' PreTest, Test and TestComplete on one working copy of a document. PreInit checks that the
''' application is installed and stores the user's settings in pioUserParameters. Init copies the
''' source files, opens the copy and applies those settings, and InitComplete saves it. PreTest
''' withholds grading until the copy is open, active, holds bookmark e01, at least one inline shape
''' and three paragraphs, and Test then scores 0 or 100 through IsMacroExecuted. TestComplete
''' restores the stored settings and closes the files; each phase wraps unexpected exceptions in a
''' WindowsApplicationException carrying its own enuExceptionNumber.
''' </summary>
Friend Class AU3x4911
 Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Private Attributes"
 ''' <summary>
 ''' Filled by PreInit, passed to SaveParamDocument in Init and used by TestComplete to restore
 ''' document and application settings; it stays Nothing if PreInit returns before
 ''' SaveParamApplication.
 ''' </summary>
 Dim pioUserParameters As Tools.UserParameters
#End Region

 Public Overrides ReadOnly Property Guid() As System.Guid
   Get

   End Get
 End Property

#Region "Protected Properties"
 ''' <summary>
 ''' Shadows the base Paths property with one backed by pioPaths. The class uses it both through
 ''' SourceFilePath and FullTemplatePath and through its default indexer Paths(Resources), which is
 ''' where the working copy is placed, opened and later closed.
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

#Region "Private Enumerations"
 ''' <summary>
 ''' Error numbers set on the WindowsApplicationException that a method throws when it wraps an
 ''' unexpected exception, one per phase or helper, running consecutively from 2021996 to 2022003.
 ''' </summary>
 Friend Enum enuExceptionNumber As Integer
   ''' <summary>Exception qui intervient lors de la préparation de l'exercice</summary>
   AU3x4911_PreInit_Error = 2021996 'Exception qui intervient lors de la préparation de l'exercice

   ''' <summary>Exception qui intervient lors de l'initialisation du document de travail </summary>
   AU3x4911_Init_Error = 2021997 'Exception qui intervient lors de l'initialisation du document de travail 

   ''' <summary>Exception qui intervient lors de la notation de l'exercice</summary>
   AU3x4911_InitComplete_Error = 2021998 'Exception qui intervient lors de la notation de l'exercice

   ''' <summary>Exception qui intervient lors de la phase de pre-test</summary>
   AU3x4911_PreTest_Error = 2021999 'Exception qui intervient lors de la phase de pre-test

   ''' <summary>Exception qui intervient lors de la vérification de l'exécution de la macro : </summary>
   AU3x4911_Test_Error = 2022000 'Exception qui intervient lors de la vérification de l'exécution de la macro : 

   ''' <summary>Exception qui intervient lors de la clotûre de l'exercice</summary>
   AU3x4911_TestComplete_Error = 2022001 'Exception qui intervient lors de la clotûre de l'exercice
   ''' <summary>Exception qui intervient lors de la vérification du nombre de InlineShapes</summary>
   AU3x4911_IsShapesOk_Error = 2022002 'Exception qui intervient lors de la vérification du nombre de InlineShapes
   ''' <summary>Exception qui intervient lors de la vérification de l'exécution de la macro</summary>
   AU3x4911_IsMacroExecuted_Error = 2022003 'Exception qui intervient lors de la vérification de l'exécution de la macro 
 End Enum

#End Region

 ''' <summary>
 ''' A non-Ok state from isApplicationInstalled is returned unchanged and nothing else runs;
 ''' otherwise the template folder is emptied, the common cleanup for the application's process
 ''' runs, the settings are saved, and the base PreInit supplies the result.
 ''' </summary>
 Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
   Try
     Dim oReadyStateData As Client.Plugin.Base.AssignedUnit.ReadyState
     oReadyStateData = My.Component.PreInit.isApplicationInstalled(Resources)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
       Return oReadyStateData
     End If

     'Reset du repertoire de template
     Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

     'Suppression du fichier log.    
     My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

     ' Has to run before Init and TestComplete, which both read these parameters.
     pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     Throw

   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
       "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
       ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_PreInit_Error 'Exception qui intervient lors de la préparation de l'exercice
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     Throw exJalralor2
   End Try
   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
   Return MyBase.PreInit()
 End Function


 ''' <summary>
 ''' Copies File_SourceName_1 as File_DestinationName_1 into Paths(Resources), runs a second copy
 ''' with no file list from the source folder to the template folder, opens the copy in Word,
 ''' maximizes its window and applies the saved document settings before the base Init runs.
 ''' </summary>
 Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

   Dim foSource As Client.Plugin.Base.Component.FolderInfos = Nothing
   Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
   Dim foDest As Client.Plugin.Base.Component.FolderInfos = Nothing
   Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

   Try
     'Copie du fichier Word
     foSource = New Client.Plugin.Base.Component.FolderInfos()
     foSource.SourceFolder = Paths.SourceFilePath
     foSource.DestinationFolder = Paths(Resources)
     ioFileInfos = New Client.Plugin.Base.Component.FileInfos( _
       Resources.GetStringValue("File_SourceName_1"), _
       Resources.GetStringValue("File_DestinationName_1"))
     foSource.FileInfosList.Add(ioFileInfos)
     Client.Plugin.Base.Component.FileSystem.FileCopy(foSource)

     foDest = New Client.Plugin.Base.Component.FolderInfos()
     foDest.SourceFolder = Paths.SourceFilePath
     foDest.DestinationFolder = Paths.FullTemplatePath(Resources)
     Client.Plugin.Base.Component.FileSystem.FileCopy(foDest)

     ' The path is built from foSource.DestinationFolder, so the document opened is the copy just
     ' made and not the file in SourceFilePath.
     oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath( _
       System.IO.Path.Combine(foSource.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
     oDocument.Activate()

     If Not oDocument Is Nothing Then
       My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
     End If
     'Paramétrage
     My.Component.Init.SaveParamDocument(pioUserParameters)
     My.Component.Init.FinalTasks(Resources, Paths)
   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Throw

   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
       "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
       ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_Init_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Throw exJalralor2
   Finally
     ' Only the local references are released here; the document itself is not closed.
     foSource = Nothing
     ioFileInfos = Nothing
     foDest = Nothing
     oDocument = Nothing
   End Try
   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
   Return MyBase.Init()
 End Function


 ''' <summary>
 ''' Saves the active document when Word has any open, which writes the prepared copy to disk before
 ''' testing; with no open documents nothing is saved.
 ''' </summary>
 Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
   Try
     If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
       My.Component.ApplicationManager.Application.ActiveDocument.Save()
     End If
   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Throw

   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
       "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
       ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_InitComplete_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Throw exJalralor2
   End Try
   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
   Return MyBase.InitComplete()
 End Function


 ''' <summary>
 ''' Runs the checks in order and returns the first state that is not Ok: common tasks, bringing
 ''' Word forward, finding the working copy by its full path, which also gives oDocument, checking
 ''' that it is active, checking the bookmarks, then IsShapesOk. Only when all pass does the base
 ''' PreTest give the result.
 ''' </summary>
 Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oReadyStateData As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
   Try
     oReadyStateData = My.Component.PreTest.CommonTasks(Resources)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReadyStateData
     End If

     My.Component.ApplicationManager.Activate()

     oReadyStateData = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath( _
     System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReadyStateData
     End If

     oReadyStateData = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReadyStateData
     End If


     'Vérification de la présence des signets
     Dim bookmarks() As String = {"e01"}
     oReadyStateData = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, bookmarks)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReadyStateData
     End If

     'On test si la présence de shapes dans le document
     oReadyStateData = IsShapesOk(oDocument)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReadyStateData
     End If

   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     Throw
   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
         "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
         ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_PreTest_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     Throw exJalralor2
   Finally
     oDocument = Nothing
   End Try
   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
   Return MyBase.PreTest()
 End Function

 ''' <summary>
 ''' Returns ShowDialogAndStartAgain with a warning built from General_Message_D unless the document
 ''' has at least one inline shape and at least three paragraphs, the items that IsMacroExecuted
 ''' reads. For example, one shape with two paragraphs gives the warning because paragraph 3 would
 ''' be missing.
 ''' </summary>
 Private Function IsShapesOk(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsShapesOk")
   Try
     ' Or evaluates both counts, and either condition on its own is enough to trigger the warning.
     If oDocument.InlineShapes.Count = 0 Or oDocument.Range.Paragraphs.Count < 3 Then
       With oMessageBoxContent
         .Message = Resources.GetStringValue("General_Message_D")
         .Title = Resources.GetStringValue("MessageBox_Title_Warning")
         .Buttons = Windows.Forms.MessageBoxButtons.OK
         .Icon = Windows.Forms.MessageBoxIcon.Warning
       End With
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsShapesOk", "ShowDialogAndStartAgain")
       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
     End If
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsShapesOk", "Ok")
     Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsShapesOk")
     Throw

   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
         "Une erreur est survenue durant la vérification du nombre de InlineShapes" _
         , ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_IsShapesOk_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsShapesOk")
     Throw exJalralor2
   End Try
 End Function

 ''' <summary>
 ''' Returns True only if the first inline shape has no visible outline, has exactly the brightness
 ''' and contrast from the Var_Brightness and Var_Contrast resources and is grayscale, and if
 ''' paragraphs 2 and 3 are both centered; a single mismatch returns False.
 ''' </summary>
 Private Function IsMacroExecuted(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Boolean
   Dim oCommon As New Tools.Common
   Dim ntbCorrectedBrightness As Single
   Dim nocorrectedContrast As Single

   'Test to know if the macro is executed
   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsMacroExecuted")
   Try
     'br & cont
     ntbCorrectedBrightness = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_Brightness"))
     nocorrectedContrast = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_Contrast"))
     ' Or does not short-circuit, so every property is read even after a mismatch. This depends on
     ' PreTest having ensured a shape at index 1 and paragraphs 2 and 3; Word collections here are
     ' 1-based.
     If oDocument.InlineShapes.Item(1).Line.Visible <> False Or _
       oDocument.InlineShapes.Item(1).PictureFormat.Brightness <> ntbCorrectedBrightness Or _
       oDocument.InlineShapes.Item(1).PictureFormat.Contrast <> nocorrectedContrast Or _
       oDocument.InlineShapes.Item(1).PictureFormat.ColorType <> Microsoft.Office.Core.MsoPictureColorType.msoPictureGrayscale Or _
       oDocument.Range.Paragraphs.Item(2).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter Or _
       oDocument.Range.Paragraphs.Item(3).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroExecuted", "False")
       Return False
     End If
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroExecuted", "True")
     Return True

   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroExecuted")
     Throw

   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
          "Une erreur est survenue durant la vérification de l'exécution de la macro", ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_IsMacroExecuted_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsMacroExecuted")
     Throw exJalralor2
   Finally
     oCommon = Nothing
   End Try
 End Function


 ''' <summary>
 ''' Scores the active document. It gets 0 with Html_Response_A if the first picture still has the
 ''' width from Var_OldPictureWidth or IsMacroExecuted fails, and 100 with HtmlWellDone otherwise.
 ''' Every graded outcome returns Ok, so pass or fail is carried by result and not by the ready
 ''' state.
 ''' </summary>
 Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
   ' The Result is created before grading, so the caller's variable holds a new object even if an
   ' exception follows.
   result = New Client.Plugin.Interfaces.AssignedUnit.Result()
   oDocument = My.Component.ApplicationManager.Application.ActiveDocument

   Try
     'Vérification si les images sont modifiées
     If oDocument.InlineShapes.Item(1).Width = CInt(Resources.GetStringValue("Var_OldPictureWidth")) Then
       result.Score = 0
       result.Message = Resources.GetStringValue("Html_Response_A")
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
     End If

     'Vérification si la macro est bien rejouée
     If IsMacroExecuted(oDocument) = False Then
       result.Score = 0
       result.Message = Resources.GetStringValue("Html_Response_A")
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
     End If

     'Si tout est ok
     result.Score = 100
     result.Message = Resources.HtmlWellDone
   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
     Throw

   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
         "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
         ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_Test_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
     Throw exJalralor2
   Finally
     oDocument = Nothing
   End Try
   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
 End Function


 ''' <summary>
 ''' Acts on the state from TestComplete.CommonTasks. With Ok it restores document settings, closes
 ''' the working file and other files, restores application settings, closes the files in both
 ''' folders and hides the Visual Basic editor. Any other state is returned, and for None the
 ''' folders are closed first.
 ''' </summary>
 Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oReadyStateData As Client.Plugin.Base.AssignedUnit.ReadyState
   Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
   Try
     'Vérification si la vérification est faites 
     oReadyStateData = My.Component.TestComplete.CommonTasks(Resources)

     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       ' With None, the working and template folders are closed before returning; if that close is
       ' not Ok, its state is returned in place of None.
       If oReadyStateData.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
         Dim tmpReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
         tmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
         If tmpReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
           Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return tmpReadyState
         End If

       End If
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oReadyStateData
     End If

     'Restauration des paramètres du document
     My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
     My.Component.TestComplete.CloseWorkingFile(Resources, 1)
     oReadyStateData = My.Component.TestComplete.CloseOtherFiles(Resources)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oReadyStateData
     End If
     My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

     'Fermeture et effacement des fichiers
     oReadyStateData = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
     If oReadyStateData.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oReadyStateData
     End If

     ' Reached only after every close step returned Ok.
     My.Component.ApplicationManager.Application.ShowVisualBasicEditor = False

   Catch exJalralor As Common.Exceptions.WindowsApplicationException
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Throw
   Catch ex As Exception
     Dim exJalralor2 As New Common.Exceptions.WindowsApplicationException( _
                             "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                             ex)
     exJalralor2.ErrorNumber = enuExceptionNumber.AU3x4911_TestComplete_Error
     Trace.TraceError("Error : " & exJalralor2.ToString)
     Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Throw exJalralor2
   End Try
   Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
   Return MyBase.TestComplete()
 End Function

End Class
