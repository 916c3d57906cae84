' Drives one Word document through the host's lifecycle phases. PreInit checks that the
' application is installed, empties the template folder, runs common tasks and stores user
' parameters in pioUserParameters. Init copies the source file into the working and template
' folders, opens and maximizes the working copy and applies document settings. InitComplete saves,
' PreTest checks the open document, and TestComplete restores settings and closes files. PreInit
' must run first, because later phases read the parameters it stores. Each phase wraps other
' exceptions in a WindowsApplicationException carrying its own error number, and calls FinTrace on
' every exit path.
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' One assigned unit: every phase returns a ReadyState, and a non-Ok state stops the phase early
''' and is handed back to the caller unchanged.
''' </summary>
Friend Class AU3x4406
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

	''' <summary>
	''' Set by SaveParamApplication in PreInit and Nothing before that. Init, PreTest and
	''' TestComplete read it to apply, check and restore the user's Word settings.
	''' </summary>
	Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#Region "Enumérations"
	'Enumération qui liste les erreurs spécifiques à l'assembly
	Friend Enum enuExceptionNumber
		''' <summary>
		''' One consecutive number per lifecycle phase, from 2021182 to 2021187. A phase's catch
		''' block copies its number into ErrorNumber, so a caller can tell which phase failed.
		''' </summary>
		AU3x4406_PreInit_Error = 2021182
		AU3x4406_Init_Error = 2021183
		AU3x4406_InitComplete_Error = 2021184
		AU3x4406_PreTest_Error = 2021185
		AU3x4406_Test_Error = 2021186
		AU3x4406_TestComplete_Error = 2021187
	End Enum
#End Region

	''' <summary> 
	''' gestion du GUID
	''' </summary>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			' A new Guid object is built on each read, but the value is fixed, so the unit's
			' identity never changes between calls.
			Return New Guid("75e1e6d7-3c20-4d1c-9262-0f2785ce30c8")
		End Get
	End Property

	''' <summary> 
	''' Gestion des chemins d'accès
	''' </summary>
	Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
		Get
			' Shadows hides the base property with the Word-specific Paths type; the getter and
			' setter both work on the inherited pioPaths field.
			Return MyBase.pioPaths
		End Get
		Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
			Me.pioPaths = Value
		End Set
	End Property

	''' <summary> 
	''' Tâches effectuées lors de la phase de Pré-Initialisation.
	''' </summary>
	Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		' Starts the trace for this method; every Return and Throw below is preceded by FinTrace
		' so start and end entries stay paired.
		TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

		Try
			Dim lisReadyState As ReadyState

			'-Vérification que le logiciel est installé
			lisReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			' If the application is not installed, the state is returned before the template
			' folder is emptied or any parameter is saved, so pioUserParameters stays unset.
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
				Return lisReadyState

			End If

			'-Vidage du répertoire jalralor-template
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

			'-Tâches communes
			My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, Me.Resources)

			'-Sauvegarde des paramètres
			Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

		Catch ioWex As WindowsApplicationException
			' An exception that is already a WindowsApplicationException is rethrown as is, so its
			' original ErrorNumber is kept.
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw

		Catch ioEx As Exception
			' Any other failure is wrapped with the PreInit number and the class name, keeping the
			' original as the inner exception.
			Dim ioWaex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ioEx)
			ioWaex.ErrorNumber = enuExceptionNumber.AU3x4406_PreInit_Error
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw ioWaex

		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
		' Reached only when every step above succeeded; the base class then gives the final state.
		Return MyBase.PreInit

	End Function

	''' <summary> 
	''' Tâches effectuées lors de la phase d'Initialisation.
	''' </summary>
	Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)


		' Objet document
		Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing

		' Objet de copie
		Dim ioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Dim ioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim ioFolderInfosTemplate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

		Try

			' Builds two copy jobs from the same source folder: this one renames a single file
			' into the working folder, and the second targets the template folder.
			ioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

			' Copie du document dans le répertoire jalralor-source
			ioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			' Indexing Paths with the resources gives the working folder; PreTest and TestComplete
			' use the same expression, so all phases agree on the file's location.
			ioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

			' The copy renames File_SourceName_1 to File_DestinationName_1; later phases look the
			' document up under the destination name only.
			ioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			ioFolderInfos.FileInfosList.Add(ioFileInfos)
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

			' Recopie du document dans jalralor-template
			ioFolderInfosTemplate = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			ioFolderInfosTemplate.SourceFolder = Me.Paths.SourceFilePath
			ioFolderInfosTemplate.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

			' Unlike the first job, this one adds no FileInfos entry before FileCopy.
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfosTemplate)

			'ouverture du document
			Dim objOpen As Object = System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1")))
			' Missing.Value fills each of the fifteen optional Open parameters after the path, so
			' Word uses its defaults for them.
			Dim missing As Object = System.Reflection.Missing.Value

			With My.Component.ApplicationManager.Application.Documents
				' The path is built from the copy's destination folder and name, so Word opens the
				' working copy and the source file is left untouched.
				ioDoc = .Open(objOpen, missing, missing, missing, missing, missing, _
									missing, missing, missing, missing, missing, _
									missing, missing, missing, missing, missing)
			End With

			' Activation du document
			ioDoc.Activate()
			'Définit l'état de la fenêtre
			If Not ioDoc Is Nothing Then
				' Maximizes the window of the document just activated, since ActiveWindow follows
				' the Activate call.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If


			'-Paramétrage spécifique à l'Unité Assignée
			My.Component.Init.SaveParamDocument(Me.pioUserParameters)

			'-Tâches communes de fin
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

		Catch ioWex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw

		Catch ioEx As Exception
			Dim ioWaex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ioEx)
			ioWaex.ErrorNumber = enuExceptionNumber.AU3x4406_Init_Error
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw ioWaex
		Finally

			' Runs on success and failure alike, dropping local references only; the opened
			' document stays open in Word for the next phases.
			ioFolderInfos = Nothing
			ioFileInfos = Nothing
			ioFolderInfosTemplate = Nothing
			ioDoc = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
		' Returns the base result once the document is open and the settings and final tasks are
		' applied.
		Return MyBase.Init

	End Function

	''' <summary> 
	''' Tâches effectuées lors de la phase de fin d'Initialisation.
	''' </summary>
	Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

		Try
			'MANDATORY   
			'Si le document est encore ouvert, on sauvegarde le document.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				' Saves whatever document is active, not a stored reference; the Count check skips
				' the save when the user has closed every document.
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If

		Catch ioWex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw

		Catch ioEx As Exception
			Dim ioWaex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ioEx)
			ioWaex.ErrorNumber = enuExceptionNumber.AU3x4406_InitComplete_Error
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw ioWaex

		End Try


		TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

		Return MyBase.InitComplete

	End Function

	''' <summary> 
	''' Tâches effectuées lors de la phase de Pré-Test.
	''' </summary>
	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

		' Objet document
		Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing

		Try
			' Status de retour
			Dim lisReadyState As ReadyState

			'-Tâches communes
			lisReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			' Each check below returns the first non-Ok state at once, so later checks run only
			' after earlier ones passed.
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

				Return lisReadyState

			End If

			'-Affecte le gestionnaire d'application à l'Application Hôte de l'Unité Assignée
			My.Component.ApplicationManager.Activate()

			'-Récupère l'objet document de travail
			lisReadyState = My.Component.PreTest.GetDocument(Me.Resources, ioDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
			' The path is the same working copy Init opened; ioDoc is then passed on to the
			' activity, numbering and bookmark checks.
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
				Return lisReadyState

			End If

			'-Teste que le document est actif
			lisReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, ioDoc)
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
				Return lisReadyState

			End If

			'-Teste que l'utilisateur a activé la numérotation automatique des paragraphes
			lisReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, ioDoc, Me.pioUserParameters)
			' Compares the document's automatic paragraph numbering against the saved user
			' parameters, so PreInit must have filled pioUserParameters.
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
				Return lisReadyState

			End If

			'-Teste que les signets sont toujours présents
			Dim sBook(0) As String
			' Only one bookmark, "e01", must still exist; adding a name means growing the array.
			sBook(0) = "e01"
			lisReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, ioDoc, sBook)
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
				Return lisReadyState

			End If

		Catch ioWex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw

		Catch ioEx As Exception
			Dim ioWaex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ioEx)
			ioWaex.ErrorNumber = enuExceptionNumber.AU3x4406_PreTest_Error
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw ioWaex

		Finally
			' Clears the local document reference on every exit path, including early returns and
			' throws.
			ioDoc = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
		Return MyBase.PreTest

	End Function

	''' <summary> 
	''' Tâches effectuées lors de la phase de fin de test.
	''' </summary>
	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

		Try
			' Status de retour
			Dim lisReadyState As ReadyState

			'-Tâches communes
			lisReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

			' Si le retour est négatif...
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

				' A None state is handled apart from other non-Ok states: files in the working and
				' template folders are closed first, and a failure while closing is returned
				' instead of the original state.
				If lisReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

					'-Fermeture de tous les fichiers se trouvant dans les dossiers jalralor-*
					Dim lioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
					If lioCloseReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

						Return lioCloseReadyState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
				' For any non-Ok state, document and application settings are not restored and the
				' working file is left to the steps above.
				Return lisReadyState
			End If

			'-Paramétrage spécifique à l'Unité Assignée
			My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

			'-Fermeture du fichier de travail
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			'-Fermeture de tous les fichiers dans tous les sous-répertoires JalralorFolder
			lisReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' Document settings are restored and the working file closed before this check; if
			' other files cannot be closed, application settings are not restored.
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

				Return lisReadyState

			End If

			'Permet de faire un paramétrage spécifique sur l'application 
			'(sauvegarde des paramètres Jalralor, paramétrage de fin, ...)
			My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

			'-Fermeture de tous les fichiers se trouvant dans les dossiers jalralor-*
			lisReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
			' Last step, run after application settings are restored; a failure here is returned
			' although the earlier steps already took effect.
			If lisReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)

				Return lisReadyState
			End If

		Catch ioWex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw

		Catch ioEx As Exception
			Dim ioWaex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ioEx)
			ioWaex.ErrorNumber = enuExceptionNumber.AU3x4406_TestComplete_Error
			TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
			Throw ioWaex

		End Try

		TraceHelp.FinTrace(Me.GetType().ToString(), System.Reflection.MethodInfo.GetCurrentMethod.Name)
		' Reached only when all closing steps returned Ok.
		Return MyBase.TestComplete

	End Function

End Class
