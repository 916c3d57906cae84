' Runs one Word exercise through phase methods that are meant to run in sequence. PreInit checks
' that Word is installed, empties the template folder, closes running instances and saves the
' user's settings. Init copies the exercise file into the working folder, opens and maximises it,
' and forces Word settings. PreTest confirms the document is still open, active and well formed,
' Test grades its title, and TestComplete restores the settings and closes files. The settings
' saved in PreInit are kept in a field and reused by Init, PreTest and TestComplete, while every
' phase wraps unexpected errors with its own error number.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU3x4314
	Inherits Base.V1.AssignedUnit.Manager

#Region " Attributes "
	''' <summary>
	''' User's Word settings, captured by PreInit and handed to Init, PreTest and TestComplete. It
	''' is only assigned when PreInit gets past the installation check, so later phases see Nothing
	''' if that check failed or PreInit never ran.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Properties "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows rather than overrides the base Paths and is backed by pioPaths. Paths(Me.Resources)
	''' is used throughout as the working folder that receives the exercise file, and
	''' FullTemplatePath(Me.Resources) as the template folder.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region " Enum "
	''' <summary>
	''' Error numbers attached to wrapped exceptions, one per phase, so a caller can tell from
	''' ErrorNumber which phase failed.
	''' </summary>
	Friend Enum enuExceptionNumber
		[AU3x4314_PreInit_Error] = 2021486
		[AU3x4314_Init_Error] = 2021487
		[AU3x4314_InitComplete_Error] = 2021488
		[AU3x4314_PreTest_Error] = 2021489
		[AU3x4314_Test_Error] = 2021491
		[AU3x4314_TestComplete_Error] = 2021493
	End Enum
#End Region

#Region " Methodes "
	''' <summary>
	''' If the installation check is not Ok, its state is returned unchanged and the cleanup and
	''' settings capture are skipped. Otherwise all steps run and the base PreInit supplies the
	''' final state.
	''' </summary>
	Public Overrides Function PreInit() As ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			'***********************************************************************************************************
			'*** Vérification que l'application cible est installée
			'***********************************************************************************************************
			Dim oReadyState As ReadyState
			oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If

			'***********************************************************************************************************
			'*** Supprime les fichiers contenu dans le repertoire CopyTemplateFiles
			'***********************************************************************************************************	
			Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

			'***********************************************************************************************************
			'*** fermer l'application si elle est déja ouverte (Bloquage à l'ouverture de l'application)
			'***********************************************************************************************************
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

			'***********************************************************************************************************
			'*** Save user parameters
			'***********************************************************************************************************
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

		Catch ex As WindowsApplicationException
			' Exceptions already of the plugin type are only traced out and rethrown with Throw,
			' so they keep their original error number and stack.
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			'Méthode appelée au niveau superieur, l'exception est remontée vers l'appelant
			Throw
		Catch ex As Exception
			' Any other failure is wrapped with the PreInit number and logged before being thrown,
			' so callers only ever receive WindowsApplicationException from this phase.
			Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			lioException.ErrorNumber = enuExceptionNumber.AU3x4314_PreInit_Error
			Trace.TraceError("Error : " & lioException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			'Levée de l'exception
			Throw lioException
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function

	''' <summary>
	''' Depends on PreInit having run: it copies into the template folder that PreInit emptied and
	''' passes the settings PreInit saved to SaveParamDocument.
	''' </summary>
	Public Overrides Function Init() As ReadyState
		Dim loFilesInfos As Base.Component.FileInfos
		Dim loFolderInfosToTempDirectory As Base.Component.FolderInfos
		Dim loFolderInfosTemplate As Base.Component.FolderInfos
		Dim lodoc As Microsoft.Office.Interop.Word.Document = Nothing
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Try
			'***********************************************************************************************************
			'*** Deplace le template Office from CDROM to hard Disk
			'***********************************************************************************************************
			'copie des fichiers sources du temp directory vers un directory sur le disque dur
			loFolderInfosToTempDirectory = New Base.Component.FolderInfos()
			' The exercise file is copied from the source folder to the working folder, renamed
			' from File_SourceName_1 to File_DestinationName_1. PreTest later rebuilds the same
			' path from Paths(Me.Resources) and File_DestinationName_1, so the two must stay in
			' step.
			loFolderInfosToTempDirectory.SourceFolder = Paths.SourceFilePath
			loFolderInfosToTempDirectory.DestinationFolder = Paths(Me.Resources)

			loFilesInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			loFolderInfosToTempDirectory.FileInfosList.Add(loFilesInfos)
			Base.Component.FileSystem.FileCopy(loFolderInfosToTempDirectory)

			'Copie all the files like pictures in cache
			loFolderInfosTemplate = New Base.Component.FolderInfos()
			' A second copy from the same source goes to the template folder; unlike the first, it
			' adds no FileInfos entry to its list.
			loFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
			loFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
			Base.Component.FileSystem.FileCopy(loFolderInfosTemplate)

			'***********************************************************************************************************
			'*** Ouverture de l'application cible
			'***********************************************************************************************************
			lodoc = My.Component.ApplicationManager.Application.Documents.Open((System.IO.Path.GetFullPath(System.IO.Path.Combine(loFolderInfosToTempDirectory.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1")))))

			'***********************************************************************************************************
			'*** Active le document
			'***********************************************************************************************************
			lodoc.Activate()
			If (Not lodoc Is Nothing) Then
				' Maximises whichever Word window is active after the document was activated.
				My.Component.ApplicationManager.Application.ActiveWindow().WindowState = WdWindowState.wdWindowStateMaximize
			End If

			'***********************************************************************************************************
			'*** Force the Word Parameter(user interface)
			'***********************************************************************************************************
			My.Component.Init.SaveParamDocument(pioUserParameters)

			'***********************************************************************************************************
			'*** other tasks
			'***********************************************************************************************************
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			'Méthode appelée au niveau superieur, l'exception est remontée vers l'appelant
			Throw
		Catch ex As Exception
			Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			lioException.ErrorNumber = enuExceptionNumber.AU3x4314_Init_Error
			Trace.TraceError("Error : " & lioException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			'Levée de l'exception
			Throw lioException
		Finally
			' Clearing the locals in Finally drops this method's references to the opened document
			' and the copy descriptors on every exit path, including errors.
			loFolderInfosToTempDirectory = Nothing
			loFilesInfos = Nothing
			loFolderInfosTemplate = Nothing
			lodoc = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

	''' <summary>
	''' Saves the opened document to disk before testing starts and hides Word's document
	''' information panel.
	''' </summary>
	Public Overrides Function InitComplete() As ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try

			' Guarded by the document count because Word's ActiveDocument raises an error when no
			' document is open. With none open, the phase just returns the base result.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
				My.Component.ApplicationManager.Application.DisplayDocumentInformationPanel = False
			End If
		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			'Méthode appelée au niveau superieur, l'exception est remontée vers l'appelant
			Throw
		Catch ex As Exception
			Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			lioException.ErrorNumber = enuExceptionNumber.AU3x4314_InitComplete_Error
			Trace.TraceError("Error : " & lioException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			'Levée de l'exception
			Throw lioException
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	''' <summary>
	''' Runs five checks in a fixed order, and each returns its non-Ok ReadyState at once, so later
	''' checks never run after a failure. Only when all pass does it return the base PreTest result.
	''' </summary>
	Public Overrides Function PreTest() As ReadyState
		Dim lodoc As Microsoft.Office.Interop.Word.Document = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try

			'***********************************************************************************************************
			'*** make sure that the word application is active 
			'***********************************************************************************************************
			Dim lioReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If (lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lioReadyState
			End If

			' Brings Word to the foreground only after CommonTasks has reported Ok.
			My.Component.ApplicationManager.Activate()

			'***********************************************************************************************************
			'*** Check that the target document is accessible and store it in an object
			'***********************************************************************************************************
			lioReadyState = My.Component.PreTest.GetDocument(Me.Resources, lodoc, (System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))))
			' GetDocument received lodoc together with the full path of the working copy, built
			' the same way Init opened it. IsDocumentActive and the later checks receive that same
			' variable, so they rely on this step coming first.
			If (lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lioReadyState
			End If

			'***********************************************************************************************************
			'*** Make sure that the target document is active
			'***********************************************************************************************************
			lioReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, lodoc)
			If (lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lioReadyState
			End If

			'***********************************************************************************************************
			'*** Check that the target document is ok
			'***********************************************************************************************************
			lioReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, lodoc, pioUserParameters)
			' IsNumberparagraphOK is the only check that is given the saved user settings as well
			' as the document.
			If (lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lioReadyState
			End If

			' Only the bookmark name e01 is passed to IsBookmarkOK for checking.
			Dim larrloBookmarks As String() = {"e01"}
			lioReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, lodoc, larrloBookmarks)
			If (lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return lioReadyState
			End If

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			'The exception is escalated to the called method
			Throw
		Catch ex As Exception
			Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			lioException.ErrorNumber = enuExceptionNumber.AU3x4314_PreTest_Error
			Trace.TraceError("Error : " & lioException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			' Raise The correct exception for this method
			Throw lioException
		Finally
			lodoc = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function

	''' <summary>
	''' Grades the document title. result.Score is 0 with message A for an empty title, 0 with
	''' message B for a title that differs from Var_Title, and 100 with the well-done message
	''' otherwise. The returned ReadyState is Ok on every non-exception path, so the grade lives
	''' only in result.
	''' </summary>
	Public Overrides Function Test(ByRef result As Result) As ReadyState
		Dim lobjMethod As Tools.Common
		Dim lodoc As Microsoft.Office.Interop.Word.Document = Nothing
		lobjMethod = New Tools.Common
		Dim lstr As String = ""

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		' result is replaced with a new Result first, so through ByRef the caller holds a fresh
		' object even if the title check throws.
		result = New Result
		' Grades whichever document is active in Word at this moment, after PreTest has checked
		' that the working copy is the active one.
		lodoc = My.Component.ApplicationManager.Application.ActiveDocument
		Try
			'***********************************************************************************************************
			'*** Check that the document title is ok
			'***********************************************************************************************************
			lstr = lobjMethod.GetTitleDocument(lodoc)
			' The empty title is tested first so that it gets its own message rather than falling
			' into the mismatch branch.
			If lstr = "" Then
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_A")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			ElseIf lstr.ToLower <> Me.Resources.GetStringValue("Var_Title").ToLower Then
				' The comparison ignores case. A title of "Annual Report" matches a Var_Title of
				' "ANNUAL REPORT" because both lower to "annual report", while "Annual Reports"
				' lands here with score 0.
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			'***********************************************************************************************************
			'*** If all the above tests are ok then set the result score
			'***********************************************************************************************************
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			'The exception is escalated to the called method
			Throw
		Catch ex As Exception
			Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			lioException.ErrorNumber = enuExceptionNumber.AU3x4314_Test_Error
			Trace.TraceError("Error : " & lioException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			' Raise The correct exception for this method
			Throw lioException
		Finally
			lodoc = Nothing
			lobjMethod = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Cleans up after the test. It restores the document settings, closes the working file and any
	''' other files, restores the application settings, then closes whatever is still open from the
	''' working and template folders. Returns the first non-Ok ReadyState it meets, otherwise the
	''' base TestComplete result.
	''' </summary>
	Public Overrides Function TestComplete() As ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			'***********************************************************************************************************
			'*** Common tasks
			'***********************************************************************************************************
			Dim lioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If (lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
				' A None state from CommonTasks still gets the folder cleanup. If closing those
				' files fails, that failure is returned in place of None; otherwise None itself is
				' returned. Any other non-Ok state returns at once with no cleanup.
				If (lioReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
					Dim lioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
					If (lioCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return lioCloseReadyState
					End If
				End If
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lioReadyState
			End If

			'RESTORE USER PARAMETERS
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

			'CLEAN DOCUMENT
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			'Close other Files
			lioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' Document settings are restored before the working file is closed, and application
			' settings only after other files are closed. A failure closing other files returns
			' here and skips both the application settings restore and the folder cleanup.
			If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lioReadyState
			End If
			'RESTORE PARAMETERS
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			' Final sweep over both the working folder and the template folder, the same pair used
			' in the None branch above.
			lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
			If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return lioReadyState
			End If

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			'Méthode appelée au niveau superieur, l'exception est remontée vers l'appelant
			Throw
		Catch ex As Exception
			Dim lioException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			lioException.ErrorNumber = enuExceptionNumber.AU3x4314_TestComplete_Error
			Trace.TraceError("Error : " & lioException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			'Levée de l'exception
			Throw lioException
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function
#End Region

End Class
