Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.My
Imports System.Windows.Forms

''' <summary>
''' Exercise step in which the trainee sets the zoom to fit the page (wdPageFitBestFit) on a
''' prepared working document. The settings captured in pioUserParameters during PreInit and
''' Init are put back in TestComplete.
''' </summary>
Friend Class AU3x4118
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Définition des types et constantes"

	''' <summary>
	''' Each phase wraps unexpected errors under its own code, so a logged number identifies the
	''' phase that failed.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU3x4118_PreInit_Error = 2021292
		AU3x4118_Init_Error = 2021293
		AU3x4118_InitComplete_Error = 2021294
		AU3x4118_PreTest_Error = 2021295
		AU3x4118_Test_Error = 2021297
		AU3x4118_TestComplete_Error = 2021298
		AU3x4118_IsPrintViewActive_Error = 2021299
	End Enum

#End Region

	''' <summary>
	''' Set only in PreInit, after the application is found installed. It stays Nothing if
	''' PreInit returned early or threw, yet Init, PreTest and TestComplete all pass it on.
	''' </summary>
	Private pioUserParameters As UserParameters

#Region "Contructeurs et génération des WBS"

	Public Sub New()
		MyBase.New()
	End Sub

#End Region

#Region "Accesseurs"

	Public Overrides ReadOnly Property Guid() As Guid
		Get
		End Get
	End Property

#End Region

#Region "Propriétés"

	''' <summary>
	''' Propriètés des chemins de la classe
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			' Shadows, not Overrides: code holding this object as the base type reaches the
			' base Paths member, not this one.
			Return pioPaths
		End Get
		Set(ByVal Value As Component.Paths)
			pioPaths = Value
		End Set
	End Property

#End Region

#Region "Manager de la classe (phase préinit, init, test, testcomplete)"

#Region "PreInit"

	''' <summary>
	''' Action de pré-initialisation de l'UA
	''' </summary>
	Public Overrides Function PreInit() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))
		' The template folder is emptied before Init copies the model file into it, so no file
		' from an earlier run stays there.
		Try
			' Détection de la présence de l'application
			Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
				Return oReadyState
			End If

			' vidage du folder "Templates" contenant le fichier modèle pour l'UA
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

			' Tâches communes de PreInit
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			' Sauvegarde des paramètres de l'application hôte (Word)
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
			Throw
		Catch oEx As Exception
			' WindowsApplicationException is rethrown as is, keeping the helper's own error
			' number; anything else is wrapped with this phase's number. Every phase follows
			' this pattern.
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_PreInit_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
			Throw oNewEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
		' The base PreInit is reached only when the application is installed and no step
		' threw.
		Return MyBase.PreInit()
	End Function

#End Region

#Region "Init"

	''' <summary>
	''' Action de InitBody o Init de l'UA
	''' </summary>
	Public Overrides Function Init() As ReadyState

		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Init))
		Dim oFileInfo As FileInfos
		Dim oSrcDestCopy As FolderInfos
		Dim oSrcDestModel As FolderInfos
		Try
			' Copie du fichier sur input et working
			oSrcDestCopy = New FolderInfos
			oSrcDestCopy.SourceFolder = Paths.SourceFilePath
			' This folder and File_DestinationName_1 must give the same path that PreTest
			' passes to GetDocument, or PreTest will not find the working document.
			oSrcDestCopy.DestinationFolder = Paths(Resources)
			oFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oSrcDestCopy.FileInfosList.Add(oFileInfo)
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSrcDestCopy)

			' Copie du fichier modèle
			oSrcDestModel = New FolderInfos()
			oSrcDestModel.SourceFolder = Paths.SourceFilePath
			oSrcDestModel.DestinationFolder = Paths.FullTemplatePath(Resources)
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oSrcDestModel)

			' Ouverture du fichier de travail
			oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oSrcDestCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
			oDocument.Activate()
			If oDocument IsNot Nothing Then
				' The window is maximized only on the path where the document was opened here.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If

			' Sauvegarde des paramètres de l'application hôte (Word)
			My.Component.Init.SaveParamDocument(pioUserParameters)

			' Tâches finales
			My.Component.Init.FinalTasks(Resources, Paths)

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
			Throw
		Catch oEx As Exception
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_Init_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
			Throw oNewEx
		Finally
			' libération des variables
			oSrcDestCopy = Nothing
			oFileInfo = Nothing
			oSrcDestModel = Nothing
			oDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Init))
		Return MyBase.Init()
	End Function

#End Region

#Region "InitComplete"

	''' <summary>
	''' Action de fin d'initialisation de l'UA
	''' </summary>
	Public Overrides Function InitComplete() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))
		Try
			' ActiveWindow and ActiveDocument are read only when at least one document is
			' open.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				' When the document opens already at best fit, it is moved to full page so the
				' trainee starts from a view that Test would score 0. Without this, the step
				' could pass with no action.
				If My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit = Microsoft.Office.Interop.Word.WdPageFit.wdPageFitBestFit Then
					My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit = Microsoft.Office.Interop.Word.WdPageFit.wdPageFitFullPage
				End If
				' Saved whether or not the zoom was changed.
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If
		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
			Throw
		Catch oEx As Exception
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_InitComplete_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
			Throw oNewEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
		Return MyBase.InitComplete()
	End Function

#End Region

#Region "PreTest"

	''' <summary>
	''' Action de pré-test o RunPreTest de l'UA
	''' </summary>
	Public Overrides Function PreTest() As ReadyState

		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))
		Try
			Dim oReadyState As ReadyState

			' Tâches du pré-test commune
			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			' Checks run in a fixed order and the first state that is not OK is returned, so
			' later checks are skipped. Example: a closed document stops PreTest before the
			' bookmark check.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
				Return (oReadyState)
			End If

			' Activation de l'application
			My.Component.ApplicationManager.Activate()

			' Vérification de la foncation, DisplayOK
			'1) Document ouvert, 2)Document de travail, 3)Document actif permettant ainsi que le document soit dans la fenêtre active de l'application
			oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
				Return (oReadyState)
			End If

			' Vérification : "Document actif"
			oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
				Return (oReadyState)
			End If

			'Verifie que les numéros de certains paragraphes ont été affichés
			oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
				Return (oReadyState)
			End If

			'Verifie que les marques de signets ont été affichées
			Dim psaBookmarks As String() = {"e01"}
			' Only the bookmark named e01 is checked.
			oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, psaBookmarks)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				' Grace à cette erreur, on peut pousser doucement l'utilisateur à laisser la fonctionnalité d'affichage des signets
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
				Return (oReadyState)
			End If

			' Vérifier que la vue est sur mode aperçu
			oReadyState = IsPrintViewActive(Resources, oDocument)
			' A view other than print layout is not scored. It returns ShowDialogAndStartAgain
			' with a warning, and the trainee must switch view before Test runs.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
				Return (oReadyState)
			End If

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
			Throw
		Catch oEx As Exception
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_PreTest_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
			Throw oNewEx
		Finally
			' libération des variables
			oDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
		Return MyBase.PreTest()
	End Function

#End Region

#Region "Test"

	''' <summary>
	''' Test réalisé pour l'UA
	''' </summary>
	''' <returns>booléenne indiquant si le test s'est bien déroulé ou non</returns>
	''' <remarks>Si le test réaliser ne retourne pas une erreur technique mais
	''' un échec fonctionnel alors il doit retourner false avec un result.message adapté</remarks>
	Public Overrides Function Test(ByRef result As Result) As ReadyState

		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(Test))

		' A fresh Result on each call, so no score from an earlier attempt is kept.
		result = New Result()
		oDocument = My.Component.ApplicationManager.Application.ActiveDocument
		Try
			' Vérifier que la vue ne soit pas sur mode aperçu, DisplayKO
			If My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Zoom.PageFit <> Microsoft.Office.Interop.Word.WdPageFit.wdPageFitBestFit Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_A")
				' A functional failure still returns OK. The failure is carried by
				' result.Score and result.Message, not by the ReadyState.
				Return (New ReadyState(ReadyState.EnuReadyState.OK))
			End If

			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
			Throw
		Catch oEx As Exception
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_Test_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test))
			Throw oNewEx
		Finally
			' libération des variables
			oDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
		Return (New ReadyState(ReadyState.EnuReadyState.OK))

	End Function

#End Region

#Region "TestComplete"

	''' <summary>
	''' Action de restauration de l'ordinateur de l'utilisateur(logiciels install, paramètres spécifiques, fichiers)
	''' </summary>
	Public Overrides Function TestComplete() As ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))
		Try
			' Tâches posttest commune
			Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			' Only a KO state closes the JalralorJournal_ and JalralorReport_ files before
			' returning. Any other state that is not OK returns at once, with no settings
			' restored and no files closed.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
					' Fermeture de tous les fichiers JalralorJournal_ et JalralorReport_ avant de quitter l'application 
					Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					' If closing fails, its state is returned in place of the original KO.
					If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
						TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
						Return (oCloseReadyState)
					End If
				End If

				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
				Return (oReadyState)
			End If

			' Restauration des paramètres du document
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

			' Fermeture du document de travail sans sauvegarde
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' On referme tous les autres fichiers ouverts
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			' Order matters: document settings are restored while the working file is still
			' open, application settings after the other files are closed, and the Jalralor
			' folders last. A failure here returns before application settings are restored.
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
				Return (oReadyState)
			End If

			' Restauration des paramètres de l'application hôte (Word)
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			' Fermeture de tous les fichiers JalralorJournal_ et JalralorReport_ avant de quitter l'application 
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
				Return (oReadyState)
			End If

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
			Throw
		Catch oEx As Exception
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_TestComplete_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
			Throw oNewEx
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))

		' The base TestComplete is reached only after every restore and close step succeeded.
		Return MyBase.TestComplete
	End Function

#End Region

#End Region

#Region "Méthode privées de la classe"

#Region "IsPrintViewActive"

	''' <summary>
	''' Vérifie si le document est en mode page
	''' </summary>
	''' <param name="resources">Instance de "Jalralor.Editions.Mediaplus.Plugin..Base.V1.ResourcesManager" permettant de connaitre la langue de travail de l'application</param>
	''' <param name="oDocument">document activable</param>
	''' <returns>Instance de ReadyState</returns>
	Private Function IsPrintViewActive(ByVal resources As V1.ResourceManager, _
										   ByVal oDocument As Microsoft.Office.Interop.Word.Document) As ReadyState

		' Read from the document's own ActiveWindow, not the application's, so the view
		' checked is the one showing the working document.
		Dim oMsg As New MessageBoxContent
		TraceHelp.DebutTrace(Me.GetType.ToString, NameOf(IsPrintViewActive))
		Try
			' Vérifier que la vue est sur mode page
			If oDocument.ActiveWindow.View.Type <> Microsoft.Office.Interop.Word.WdViewType.wdPrintView Then
				' Draft, web, outline and every other view type all give the same warning
				' (General_Message_D).
				With oMsg
					.Message = resources.GetStringValue("General_Message_D")
					.Title = resources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = MessageBoxButtons.OK
					.Icon = MessageBoxIcon.Exclamation
				End With
				Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
				TraceHelp.FinTrace(Me.GetType.ToString, NameOf(IsPrintViewActive), "ShowDialogAndStartAgain")
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsg)
			End If

			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(IsPrintViewActive), "Ok")
			Return New ReadyState(ReadyState.EnuReadyState.OK)

		Catch oEx As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(IsPrintViewActive))
			Throw
		Catch oEx As Exception
			Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'affichage du mode aperçu avant impression", oEx)
			oNewEx.ErrorNumber = enuExceptionNumber.AU3x4118_IsPrintViewActive_Error
			Trace.TraceError("Error : " & oNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, NameOf(IsPrintViewActive))
			Throw oNewEx
		End Try
	End Function
#End Region

#End Region

End Class
