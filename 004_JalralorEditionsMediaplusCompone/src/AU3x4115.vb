' Runs one assigned unit's lifecycle around a Word document: PreInit, Init, InitComplete, PreTest
' and TestComplete, each an override of the base manager. PreInit checks the application, empties
' the template folder, runs common tasks and saves the application parameters into
' pioUserParameters. Init copies source files into the working and template folders and opens the
' working copy in Word. InitComplete saves it, PreTest validates it, and TestComplete restores the
' saved parameters and closes files. Each method passes a WindowsApplicationException through
' unchanged, wraps any other exception with its own enuExceptionNumber code, and calls the base
' method only when nothing returned early.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word





''' <summary>
''' The methods share the base class's Resources and the paths behind Paths, plus the parameters
''' captured in PreInit, so PreInit must run before the other phases.
''' </summary>
Friend Class AU3x4115
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Description"
	' ''' ****************************************************************************
	' ''' <summary>
	' ''' 3x4115 - Intégration du texte du module
	' ''' </summary>
	' ''' ****************************************************************************
#End Region

#Region "Ressources Class Attributs"
#Region "Ressources Class Attributs - Components"

#End Region

#Region "Ressources Class Attributs - Context datas"
	''' <summary>
	''' Set only in PreInit from SaveParamApplication, then read by Init, PreTest and TestComplete;
	''' if PreInit returned early or failed, those methods receive Nothing.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
#End Region
#End Region

#Region "Constructor / Destructor"

#End Region

#Region "Ressources Class Properties"

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return New System.Guid
		End Get
	End Property
	''' <summary>
	''' Shadows the base Paths so callers get the base field pioPaths cast to Component.Paths.
	''' Paths(Resources) resolves to the working folder where the document is opened, and
	''' FullTemplatePath(Resources) to the template folder.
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

#Region "Methods"

#Region "Public methods"

	''' <summary>
	''' A non-Ok state from the install check is returned as is, skipping the folder emptying,
	''' common tasks, parameter capture and MyBase.PreInit.
	''' </summary>
	Public Overrides Function PreInit() As AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

		Try
			' Vérification que l'application est installée et son niveau de version 
			Dim reState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return reState
			End If

			' Vide le répertoire de travail
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

			' Initialisation de l'UO courante
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			' Application - Initialisation des paramètres 
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			' A plain Throw keeps the original stack trace, and an exception that already carries
			' its own error number is not wrapped a second time.
			Throw
		Catch ex As Exception
			' Any other exception is wrapped with this class's type name and the PreInit error
			' code, logged with Trace.TraceError, then thrown.
			Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4115_PreInit_Error)

			Trace.TraceError("Error : " & newEx.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw newEx
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' Reached only when every step above succeeded.
		Return MyBase.PreInit()
	End Function

	''' <summary>
	''' Builds two copy jobs from Paths.SourceFilePath, opens the working copy in Word, and then
	''' runs the document-parameter and final tasks.
	''' </summary>
	Public Overrides Function Init() As AssignedUnit.ReadyState
		Dim unFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Dim unFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim unFolderInfosData As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Dim Doc As Microsoft.Office.Interop.Word.Document = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

		Try
			' Copy all files from SourceFilePath to "DestinationFolder"
			unFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			' This first job goes to Paths(Resources) and lists a single FileInfos entry pairing
			' the resource keys File_SourceName_1 and File_DestinationName_1, so the copy can
			' carry a different name from its source.
			unFolderInfos.SourceFolder = Paths.SourceFilePath
			unFolderInfos.DestinationFolder = Paths(Resources)

			unFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			unFolderInfos.FileInfosList.Add(unFileInfos)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(unFolderInfos)

			' copy all files from SourceFilePath to FullTemplatePath
			unFolderInfosData = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
			' This second job has no FileInfos entry and targets the template folder that PreInit
			' emptied.
			unFolderInfosData.SourceFolder = Paths.SourceFilePath
			unFolderInfosData.DestinationFolder = Paths.FullTemplatePath(Resources)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(unFolderInfosData)

			' ouvre le document
			Doc = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(unFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
			Doc.Activate()

			If Not Doc Is Nothing Then
				' Maximizes whichever window is active after Activate, which is expected to be the
				' document just opened.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If

			' Application - Initialisation des paramètres 
			My.Component.Init.SaveParamDocument(pioUserParameters)

			' Tache commune a effectuer en fin d'initialisation
			My.Component.Init.FinalTasks(Resources, Paths)

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4115_Init_Error)

			Trace.TraceError("Error : " & newEx.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw newEx
		Finally

			' Clearing Doc only drops this local reference; the document stays open in Word for
			' the later phases.
			unFolderInfos = Nothing
			unFileInfos = Nothing
			unFolderInfosData = Nothing
			Doc = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function

	''' <summary>
	''' Saves the active document only when Word has at least one document open, so an empty
	''' Documents collection is not an error.
	''' </summary>
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

		Try
			' Documents - Enregistrement
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then My.Component.ApplicationManager.Application.ActiveDocument.Save()

		Catch ex As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4115_InitComplete_Error)

			Trace.TraceError("Error : " & newEx.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw newEx
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

	''' <summary>
	''' Runs the checks in a fixed order and returns the first non-Ok state, so later checks and
	''' MyBase.PreTest are skipped. Doc starts as Nothing and is handed to GetDocument, then reused
	''' by every check after it.
	''' </summary>
	Public Overrides Function PreTest() As AssignedUnit.ReadyState
		Dim Doc As Microsoft.Office.Interop.Word.Document = Nothing
		Dim reState As AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

		Try
			' Contrôle : Application / version
			reState = My.Component.PreTest.CommonTasks(Resources)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return reState
			End If

			' Fenêtre de l'application visible
			My.Component.ApplicationManager.Activate()

			' Documents - Sélection du document manipulé
			reState = My.Component.PreTest.GetDocument(Resources, Doc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return reState
			End If

			' Contrôle : Document actif
			reState = My.Component.PreTest.IsDocumentActive(Resources, Doc)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return reState
			End If

			' Contrôle : Présence du style (commande)
			reState = My.Component.PreTest.IsNumberparagraphOK(Resources, Doc, pioUserParameters)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return reState
			End If

			' Documents - Propriete du document
			Dim aBookmark(0) As String
			' IsBookmarkOK takes an array of names, here a single entry.
			aBookmark(0) = "e01"
			reState = My.Component.PreTest.IsBookmarkOK(Resources, Doc, aBookmark)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return reState
			End If
			' Reads Doc.DocumentTheme directly, so it relies on the earlier checks having already
			' returned Ok for the document.
			reState = My.Component.PreTest.isOpulentTheme(Resources, Doc.DocumentTheme)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return reState
			End If

		Catch wae As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch ex As Exception
			Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4115_PreTest_Error)

			Trace.TraceError("Error : " & newEx.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw newEx
		Finally
			Doc = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function



	''' <summary>
	''' Restores document parameters, closes the working file and other files, restores application
	''' parameters, and finally closes anything left in the working and template folders.
	''' </summary>
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

		Try
			' Contrôle : Application / version
			Dim reState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' problème sur la fermeture des documents 
				If reState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim reStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					If reStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
						Return reStateClose
					End If
				End If
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return reState
			End If

			' Document parameters are restored while the working file is still open, and
			' application parameters only after the other files are closed; keep this order when
			' adding steps.
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

			' Closing  working file
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' Closing ohter files
			reState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return reState
			End If

			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			' Runs again on the normal path as the last step, over the same two folders that Init
			' copied into.
			reState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If reState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return reState
			End If

		Catch wae As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
			newEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4115_TestComplete_Error)

			Trace.TraceError("Error : " & newEx.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw newEx
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

#End Region

#Region "Inner enum"

	''' <summary>
	''' Codes stored in ErrorNumber when a method wraps an unexpected exception; each lifecycle
	''' method uses its own value.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU3x4115_PreInit_Error = 2021267
		AU3x4115_Init_Error = 2021268
		AU3x4115_InitComplete_Error = 2021269
		AU3x4115_PreTest_Error = 2021270
		AU3x4115_Test_Error = 2021271
		AU3x4115_TestComplete_Error = 2021272
	End Enum
#End Region
End Class
