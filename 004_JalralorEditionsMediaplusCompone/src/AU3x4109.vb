Option Explicit On
Option Strict On

Imports System.IO
Imports System.Windows.Forms

Imports Jalralor.Editions
Imports Jalralor.Editions.Common

Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4109
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "   Déclaration des variables et des objets de la classe"

	''' <summary>
	''' Définit les différents code d'erreur
	'''     AU3x4109_PreInit_Error :       Erreur lors de pré-initialisation
	'''     AU3x4109_Init_Error :          Erreur lors de l'initialisation
	'''     AU3x4109_InitComplete_Error :  Erreur lors de la décharge
	'''     AU3x4109_PreTest_Error :       Erreur au cours du pré test
	'''     AU3x4109_Test_Error:           Erreur au cours du test
	'''     AU3x4109_TestComplete_Error:   Erreur au cours de la décharge du test
	'''     AU3x4109_DocumentModified_Error : Erreur au cours de la vérification de la modification du document
	'''     </summary>
	Friend Enum enuExceptionNumber
		''' <summary>
		''' The members after this one number themselves upward by one, so Init_Error is 2021221
		''' and DocumentModified_Error is 2021226. Adding a member anywhere but at the end
		''' changes every code after it.
		''' </summary>
		AU3x4109_PreInit_Error = 2021220
		AU3x4109_Init_Error
		AU3x4109_InitComplete_Error
		AU3x4109_PreTest_Error
		AU3x4109_Test_Error
		AU3x4109_TestComplete_Error
		AU3x4109_DocumentModified_Error
	End Enum
	''' <summary>
	''' This is filled by PreInit and then read by Init, by the numbering check in PreTest and
	''' by TestComplete, so those steps rely on PreInit having run first.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters 'Contient les paramètres prédéfinis avant le démarrage de l'application
	''' <summary>
	''' documentModified compares this with the file's last write time to the whole second, so
	''' fractional seconds play no part.
	''' </summary>
	Private dDateTimeInit As DateTime 'Contient la dâte et l'heure d'initialisation du fichier utilisé

#End Region


#Region "   AssignedUnit.Manager"

#Region "   Membre de la classe Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit"

	''' <Summary>
	''' Définit un code unique pour identifier cette Unité technique dans Mediaplus
	''' </Summary>
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return New System.Guid
		End Get
	End Property

	''' <Summary>
	''' Définit le chemin absolu des documents sources au travers d'une assembly attribute.
	''' Définit le chemin absolu de votre template au travers d'une assembly attribute.
	''' </Summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			' CType throws an InvalidCastException if pioPaths holds an object that is not
			' this Word Paths type.
			Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#Region "   PreInit"

	''' <summary>
	'''     Cette fonction permet de lancer des traitements avant de faire tourner l'application et ouvrir ses
	'''     documents.<br/>
	'''     A utiliser pour vérifier les droits ou les droits d'accés en écriture à certains dossiers.
	'''     </summary>
	Public Overrides Function PreInit() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			' Installation is checked first, so nothing is deleted or saved when the
			' application is missing.
			Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If

			'--Suppression des traces d'activités lors d'utilisation de la méthode PreTest
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

			'--Tâches communes CheckVersionComponents, CheckProcess, ShowApplicationUserForm
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

			'--Création du schema de paramèrtes
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

		Catch ex As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As Exception
			' A WindowsApplicationException passes through unchanged in the catch above and
			' keeps its own error number. Only other exceptions are wrapped with
			' AU3x4109_PreInit_Error.
			Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4109_PreInit_Error
			Trace.TraceError("Error : " & oEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw oEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit
	End Function
#End Region

#Region "   Init"

	''' <summary>
	'''     Cette fonction permet d'initialiser l'interface d'exercice.<br/>
	'''     </summary>
	'''     <remarks>
	'''     La méthode est implémentée je ne pense pas qu'il faille en revoir l'implémentation.<br/>
	'''     </remarks>
	Public Overrides Function Init() As ReadyState
		Dim oDocument As Document = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim oFileCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim oFoldersCopy, oFoldersTempCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Try
			'--Copie des documents nécessaires de façon transparente pour l'apprenant.
			oFoldersCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			oFoldersCopy.SourceFolder = Paths.SourceFilePath
			oFoldersCopy.DestinationFolder = Paths(Resources)
			' The destination name read here is also used to open the document below and by
			' PreTest to find it, so all three must use the same resource key.
			oFileCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFoldersCopy.FileInfosList.Add(oFileCopy)
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersCopy)

			' This second copy of the source folder goes to the template path, which PreInit
			' empties and TestComplete closes files in. Unlike the first copy, no file list is
			' added to it.
			oFoldersTempCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			oFoldersTempCopy.SourceFolder = Paths.SourceFilePath
			oFoldersTempCopy.DestinationFolder = Paths.FullTemplatePath(Resources)
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersTempCopy)

			'--Ouverture du thèque ou du document.
			Dim oDocuments As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
			' GetFullPath makes the combined path absolute before it is passed to Word.
			oDocument = oDocuments.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
			oDocument.Activate()
			dDateTimeInit = IO.File.GetLastWriteTime(oDocument.FullName)

			If Not oDocument Is Nothing Then
				' This maximises the active window, which is the window of the document
				' activated just above.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
			End If

			'--Modification des paramètres des compléments Ribbon
			My.Component.Init.SaveParamDocument(pioUserParameters)

			'--Tâches communes : ActivatedApplication.
			My.Component.Init.FinalTasks(Resources, Paths)

		Catch ex As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception
			Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4109_Init_Error
			Trace.TraceError("Error : " & oEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw oEx
		Finally
			oFoldersCopy = Nothing
			oFileCopy = Nothing
			oFoldersTempCopy = Nothing
			oDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

#End Region

#Region "   PreTest"

	''' <summary>
	'''     Cette fonction sert à lancer des contrôles juste avant le démarrage du test de l'exercice.<br/>
	'''     </summary>
	Public Overrides Function PreTest() As ReadyState
		Dim oDocument As Document = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			'--Tâches communes IsApplicationInstalled, GetDocument
			Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'--Active le document de travail
			My.Component.ApplicationManager.Activate()

			'--Récupère le document de travail
			oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'--Teste l'activation du document dans la boîte de dialogue
			oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'--Teste a présence de la numérotation
			oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'--Vérifie la présence des signets
			Dim aryBookmark As String() = New String(0) {"e01"}
			oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, aryBookmark)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			'--Vérifie si le document a été modifiée
			oReadyState = documentModified(Resources, oDocument)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

		Catch ex As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As Exception
			Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4109_PreTest_Error
			Trace.TraceError("Error " & oEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw oEx
		Finally
			oDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function

#End Region

#Region "   Test"

	''' <summary>
	'''     Cette fonction sert à vérifier que l'action est bien produite et que les contraintes sont respectées.
	'''     </summary>
	Public Overrides Function Test(ByRef result As Result) As ReadyState
		Dim oDocument As Document = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		result = New Result()
		' The score is taken from whichever document is active at this point, not from the
		' path that PreTest checked.
		oDocument = My.Component.ApplicationManager.Application.ActiveDocument

		Try
			'-- Test de la présence du signet 1
			If Not oDocument.Bookmarks.Exists("s01") Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				' A missing bookmark is still a valid result, so the state returned is Ok.
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			result.Score = 100
			result.Message = Resources.HtmlWellDone


		Catch ex As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As Exception
			Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4109_Test_Error
			Trace.TraceError("Error : " & oEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw oEx
		Finally
			oDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

#End Region

#Region "   TestComplete"

	''' <summary>
	''' Cette fonction permet d'effectuer des contrôles lorsque l'utilisateur, soit,
	''' demande la fermeture du document, passe à l'exercice suivant, le document est fermé automatiquement
	''' par Mediaplus ou Mediaplus est fermé par l'utilisateur.
	''' </summary>
	''' <remarks>
	'''     La méthode est implémentée je ne pense pas qu'il faille en revoir l'implémentation.<br/>
	''' </remarks>
	Public Overrides Function TestComplete() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			'--Tâches communes : RestoreParamApplication, CloseWorkingFiles, CloseOtherFiles et ActivatedApplication.
			Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' On Cancel the working folders are still cleared, and a failure there takes
				' precedence over the Cancel state. Any other non-Ok state returns without
				' touching the folders.
				If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
					'-- Gestion de l'utilisation dans le thèque
					Dim oReadyStateFolders As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
					If oReadyStateFolders.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return oReadyStateFolders
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'--Modification des paramètres des compléments Ribbon
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

			'--Fermeture des documents actifs
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			'--Fermeture des autres documents
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' If closing the other files fails, the application settings are not restored and
			' the folders are not cleared.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'--Modification des paramètres des compléments Ribbon
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			'-- Gestion de l'utilisation dans le thèque
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

		Catch ex As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception
			Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4109_TestComplete_Error
			Trace.TraceError("Error : " & oEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function

#End Region

#End Region

#End Region

#Region "   Fonctions et Méthodes spécifiques au tests"

	''' <summary>
	'''     Vérifie si le document a été modifié à l'aide du Bookmarks ou grâce à la date/heure de sauvegarde
	'''     et de la date/heure d'ouverture.
	'''     </summary>
	'''     <param name="resources">Offre l'accès à toutes les ressources de l'unité technique</param>
	'''     <param name="oDocument">Le document utilisé</param>
	Private Function documentModified(ByVal resources As Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As ReadyState
		Dim dDateTimeLastSave As DateTime
		' Both warnings below use this same content object, and only one of them is ever
		' returned.
		Dim oMessageBoxContent As New MessageBoxContent
		TraceHelp.DebutTrace(Me.GetType.ToString, "documentModified")

		Try
			'--Teste si l'utilisateur a sauvegardé le document et si le bookmarks n'exsiste pas
			If Not CType(oDocument, Microsoft.Office.Interop.Word._Document).Saved And Not CType(oDocument, Microsoft.Office.Interop.Word._Document).Bookmarks.Exists("s01") Then
				'--Prépare l'affichage du message contenu dans la classe MessageBoxContent
				With oMessageBoxContent
					' This is reached when the document has unsaved changes and has no
					' bookmark "s01". And evaluates both sides, so Bookmarks is read even when
					' the document is saved.
					.Message = resources.GetStringValue("General_Message_E")
					.Title = resources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Warning
				End With
				Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
				TraceHelp.FinTrace(Me.GetType.ToString, "documentModified", "ShowDialogAndStartAgain")
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
			End If

			'--Récupère la date et l'heure de sauvegarde du document
			dDateTimeLastSave = IO.File.GetLastWriteTime(CType(oDocument, Microsoft.Office.Interop.Word._Document).FullName)

			'--Teste si la date/heure de sauvegarde diffère de celle de l'initialisation et si le bookmarks n'exsiste pas
			If (TimeSerial(dDateTimeLastSave.Hour, dDateTimeLastSave.Minute, dDateTimeLastSave.Second) <> TimeSerial(dDateTimeInit.Hour, dDateTimeInit.Minute, dDateTimeInit.Second) _
			Or CDate(DateSerial(dDateTimeLastSave.Year, dDateTimeLastSave.Month, dDateTimeLastSave.Day)) <> CDate(DateSerial(dDateTimeInit.Year, dDateTimeInit.Month, dDateTimeInit.Day))) _
			AndAlso Not CType(oDocument, Microsoft.Office.Interop.Word._Document).Bookmarks.Exists("s01") Then
				' This is reached when the last write time differs from dDateTimeInit in its
				' date or in its whole seconds, and "s01" is absent. For example, 10:15:30.2
				' against 10:15:30.9 on the same day counts as unchanged, but 10:15:31 does
				' not.
				With oMessageBoxContent
					.Message = resources.GetStringValue("General_Message_E")
					.Title = resources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Warning
				End With
				Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
				TraceHelp.FinTrace(Me.GetType.ToString, "documentModified", "ShowDialogAndStartAgain")
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
			End If

			' A document that holds the bookmark "s01" passes both checks whatever its save
			' state.
			TraceHelp.FinTrace(Me.GetType.ToString, "documentModified", "Ok")
			Return New ReadyState(ReadyState.EnuReadyState.Ok)

		Catch ex As Exceptions.WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "documentModified")
			Throw

		Catch ex As Exception
			Dim oEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la modification du document", ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4109_DocumentModified_Error
			Trace.TraceError("Error : " & oEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "documentModified")
			Throw oEx
		End Try
	End Function
#End Region

End Class
