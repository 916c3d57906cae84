' Drives one Word work document through the lifecycle phases of the base manager: PreInit, Init,
' InitComplete, PreTest and TestComplete. PreInit checks the install, empties the template folder,
' runs shared start-up tasks and stores the user parameters. Init copies the work file and the
' template folder, then opens the copied file in Word. PreTest checks the open document step by
' step, and TestComplete restores settings, closes files, quits Word and restores the galleries.
' pioUserParameters is set only in PreInit and later read by Init, PreTest and TestComplete, so
' PreInit must run first. Each phase calls FinTrace on every way out and calls its base method
' only when it succeeds.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools


Friend Class AU3x4211
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Variables"

	''' <summary>
	''' Filled only by SaveParamApplication in PreInit. Init, PreTest and TestComplete read it, so
	''' it stays Nothing if PreInit returns early or throws before that step.
	''' </summary>
	Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#End Region

#Region "Constructeurs"

	Public Sub New()
	End Sub

#End Region

#Region "Destructeurs"

#End Region

#Region "Propriétés"

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Dim enuTemp As Guid
			Return enuTemp
		End Get
	End Property

	''' <summary>
	''' Reads and writes the inherited pioPaths field under the Word-specific Paths type. DirectCast
	''' throws InvalidCastException if pioPaths holds another type. Because it shadows, code that
	''' goes through the base type still sees the base member.
	''' </summary>
	Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
		Get
			Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
		End Get
		Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region "Méthodes : Rendre Public"


#End Region

#Region "Méthodes Framework"

	Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' DebutTrace opens a trace block that every return and throw below closes with a matching
		' FinTrace.
		DebutTrace(Me.GetType.ToString(), "PreInit")

		Try
			Dim enuReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			enuReturn = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			' A failed install check returns its own state at once, so the folder, COM and
			' parameter steps are skipped and MyBase.PreInit is not called.
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "PreInit")
				Return enuReturn
			End If

			'Copy
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

			'Com
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

			'User Param
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
			' Exceptions that are already WindowsApplicationException are rethrown untouched and
			' keep any error number set by the helpers. Only other exceptions are wrapped below
			' with PreInit_Error.
			FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch ex As Exception
			Dim Exception_1 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			Exception_1.ErrorNumber = enuExceptionNumber.AU3x4211_PreInit_Error
			Trace.TraceError("Error : " & Exception_1.ToString)

			FinTrace(Me.GetType.ToString(), "PreInit")
			Throw Exception_1
		End Try

		FinTrace(Me.GetType.ToString(), "PreInit")
		' Reached only when every step above succeeded, and the base result becomes the result of
		' this phase.
		Return MyBase.PreInit()

	End Function

	Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objWordWorkDocument As Microsoft.Office.Interop.Word.Document = Nothing

		DebutTrace(Me.GetType.ToString(), "Init")

		Dim objFolderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Dim objFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim objFolderInfo2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

		Try
			' The first copy moves one named file: the source name and destination name both come
			' from resources and are placed into the folder given by Paths(Resources).
			objFolderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			objFolderInfo.SourceFolder = Me.Paths.SourceFilePath
			objFolderInfo.DestinationFolder = Me.Paths(Me.Resources)
			objFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			objFolderInfo.FileInfosList.Add(objFileInfo)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfo)


			' Unlike the first copy, no FileInfos entry is added here before the copy into the
			' template folder that PreInit emptied.
			objFolderInfo2 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			objFolderInfo2.SourceFolder = Me.Paths.SourceFilePath
			objFolderInfo2.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfo2)

			With My.Component.ApplicationManager.Application.Documents

				' The path is built from the same destination folder and File_DestinationName_1
				' used for the copy, so the opened document is the copy just made. PreTest
				' rebuilds this same path to find it again.
				objWordWorkDocument = .Open( _
						System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))) _
						)

			End With

			objWordWorkDocument.Activate()

			If Not objWordWorkDocument Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If

			' These steps run only after the document is open: document parameters first, then the
			' gallery backup that TestComplete later restores, then the final tasks.
			My.Component.Init.SaveParamDocument(pioUserParameters)
			My.Component.Init.CreateBackupGalleries(Me.Resources, Me.Paths)
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
			FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim Exception_1 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			Exception_1.ErrorNumber = enuExceptionNumber.AU3x4211_Init_Error
			Trace.TraceError("Error : " & Exception_1.ToString)
			FinTrace(Me.GetType.ToString(), "Init")
			Throw Exception_1
		Finally
			' The Finally block drops these references on both success and failure. The catch
			' blocks have already called FinTrace before rethrowing.
			objFolderInfo = Nothing
			objFileInfo = Nothing
			objFolderInfo2 = Nothing
			objWordWorkDocument = Nothing
		End Try

		FinTrace(Me.GetType.ToString(), "Init")
		Return MyBase.Init()
	End Function

	Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString(), "InitComplete")
		Try
			' The Count check keeps ActiveDocument from being read when Word has no document open.
			' It saves whichever document is active, which is not tied here to the one opened in
			' Init.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If
		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
			FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim Exception_1 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			Exception_1.ErrorNumber = enuExceptionNumber.AU3x4211_InitComplete_Error
			Trace.TraceError("Error : " & Exception_1.ToString)
			FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw Exception_1
		End Try

		FinTrace(Me.GetType.ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objWordWorkDoc As Microsoft.Office.Interop.Word.Document = Nothing

		DebutTrace(Me.GetType.ToString(), "PreTest")
		Try
			Dim enuReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			Dim arrBookmarkName() As String

			' Each check runs only if the previous one returned Ok. The first state that is not Ok
			' is returned as it is, and MyBase.PreTest is not called.
			enuReturn = My.Component.PreTest.CommonTasks(Me.Resources)
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "PreTest")
				Return enuReturn
			End If


			My.Component.ApplicationManager.Activate()

			' objWordWorkDoc starts as Nothing and is passed here with the same full path Init
			' opened. The later checks receive this same variable.
			enuReturn = My.Component.PreTest.GetDocument(Me.Resources, objWordWorkDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "PreTest")
				Return enuReturn
			End If

			enuReturn = My.Component.PreTest.IsDocumentActive(Me.Resources, objWordWorkDoc)
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "PreTest")
				Return enuReturn
			End If

			' The paragraph check also receives the user parameters captured in PreInit.
			enuReturn = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, objWordWorkDoc, pioUserParameters)
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "PreTest")
				Return enuReturn
			End If

			' Both bookmark names are passed in one call, so one result covers the pair.
			arrBookmarkName = New String() {"e01", "s01"}
			enuReturn = My.Component.PreTest.IsBookmarkOK(Me.Resources, objWordWorkDoc, arrBookmarkName)
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "PreTest")
				Return enuReturn
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
			FinTrace(Me.GetType.ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim Exception_1 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			Exception_1.ErrorNumber = enuExceptionNumber.AU3x4211_PreTest_Error
			Trace.TraceError("Error : " & Exception_1.ToString)
			FinTrace(Me.GetType.ToString(), "PreTest")
			Throw Exception_1
		Finally
			objWordWorkDoc = Nothing
		End Try

		FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function

	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString(), "TestComplete")
		Try
			Dim enuReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			' A state that is not Ok normally ends the phase at once. For the None state only,
			' files in both the work folder and the template folder are closed first. If that
			' close fails, its state is returned instead of the original one.
			enuReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If enuReturn.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim enuCloseReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
					If enuCloseReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						FinTrace(Me.GetType.ToString(), "TestComplete")
						Return enuCloseReturn
					End If
				End If
				FinTrace(Me.GetType.ToString(), "TestComplete")
				Return enuReturn
			End If

			'Restore du registry
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

			'Fermeture du classeur de travail
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			' The order matters: document parameters are restored before the working file is
			' closed. If CloseOtherFiles fails, the application parameter restore, the final
			' close, the Word quit and the gallery restore are all skipped.
			enuReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "TestComplete")
				Return enuReturn
			End If

			'Restore du registry
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			'Others Test
			'Traitement de fermeture des fichiers.
			enuReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
			' This is the last close across both folders. Word is quit and the galleries are
			' restored only when it returns Ok, and the galleries are restored after Word has
			' quit.
			If enuReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString(), "TestComplete")
				Return enuReturn
			End If

			'Quit
			My.Component.ApplicationManager.QuitApplication()

			'Restore Gallery
			My.Component.TestComplete.RestoreGallery(Me.Resources, Me.Paths)
		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
			' As in the other phases, an error that is already numbered passes through. Any other
			' error gets TestComplete_Error.
			FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim Exception_1 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			Exception_1.ErrorNumber = enuExceptionNumber.AU3x4211_TestComplete_Error
			Trace.TraceError("Error : " & Exception_1.ToString)
			FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw Exception_1
		End Try

		FinTrace(Me.GetType.ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function
#End Region

#Region "Méthodes Propres"


#End Region

#Region "Méthodes Evénements"

#End Region

#Region "Enumerations"

	''' <summary>
	''' Each member is used as the ErrorNumber of the exception that wraps an unexpected error in
	''' the phase it names. The values are distinct, so a logged number identifies the phase that
	''' failed.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU3x4211_PreInit_Error = 2021440
		AU3x4211_Init_Error = 2021442
		AU3x4211_InitComplete_Error = 2021444
		AU3x4211_PreTest_Error = 2021446
		AU3x4211_Test_Error = 2021448
		AU3x4211_TestComplete_Error = 2021449
	End Enum

#End Region


End Class
