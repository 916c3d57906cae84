' Runs one Word-based assigned unit through the manager's lifecycle phases. PreInit checks that
' the application is installed, empties the template folder and captures the user's application
' settings in pioUserParameters. Init copies the source file into the working folder and the
' template folder, opens the working copy maximized and applies document settings. InitComplete
' saves the active document, and PreTest checks readiness and activates Word. TestComplete
' restores the captured settings and closes every file that was opened, so PreInit must run before
' Init and TestComplete. Each phase closes its trace before leaving, rethrows
' WindowsApplicationException unchanged, and wraps any other error with that phase's number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Friend Class AU3x4901
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "General"

	''' <exclude />
	Friend Enum enuExceptionNumber As Integer
		''' <summary>
		''' Each phase's wrapper exception carries one of these numbers, so a logged error shows
		''' which phase failed.
		''' </summary>
		AU3x4901_PreInit_Error = 2021811
		AU3x4901_Init_Error = 2021812
		AU3x4901_InitComplete_Error = 2021813
		AU3x4901_PreTest_Error = 2021814
		AU3x4901_Test_Error = 2021815
		AU3x4901_TestComplete_Error = 2021816
		AU3x4901_OpenBlogDocument_Error = 2021817
	End Enum

#End Region

#Region "Declaration"

	''' <summary>
	''' Set only by PreInit, before anything is changed, and read by Init and TestComplete; if
	''' PreInit has not run, those calls receive Nothing.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Inherited members"

	''' <exclude />
	Public Overrides ReadOnly Property Guid As System.Guid
		Get
			Return New System.Guid()
		End Get
	End Property

	''' <exclude />
	Protected Shadows Property Paths As Paths
		Get
			' Shadows the base Paths and reads and writes the inherited pioPaths field directly.
			Return Me.pioPaths
		End Get
		Set
			Me.pioPaths = Value
		End Set
	End Property

#End Region

#Region "PreInit"

	Public Overrides Function PreInit() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try


			' A state other than Ok is returned to the caller unchanged, which skips the folder
			' cleanup and the settings capture below.
			Dim objReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return objReadyState
			End If

			' Empties the template folder before Init copies into it, so only this run's files are
			' there.
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)


			' Captured after CommonTasks, so the saved settings are whatever is in place at that
			' moment.
			Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


		Catch objJalralorException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			' An exception that already has its own number passes through untouched; only other
			' exceptions are wrapped below.
			Throw

		Catch objException As Exception
			' The original exception is kept as the inner exception, so its stack trace stays
			' available in the log.
			Dim objJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), objException)
			objJalralorException.ErrorNumber = enuExceptionNumber.AU3x4901_PreInit_Error
			Trace.TraceError("Error : " & objJalralorException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw objJalralorException

		End Try

		' Reached only when no exception occurred and the ready state was Ok.
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

		' Retour
		Return MyBase.PreInit
	End Function

#End Region

#Region "Init"

	Public Overrides Function Init() As ReadyState

		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Dim objFileInfos As FileInfos
		Dim objFilesInfos, objTemplateFilesInfos As FolderInfos

		Try

			' Copie du fichier du dossier source vers le dossier destination
			objFilesInfos = New FolderInfos()
			objFilesInfos.SourceFolder = Me.Paths.SourceFilePath
			' Me.Paths(Me.Resources) is the working folder, and one file pair is listed so that
			' File_SourceName_1 is copied under the name File_DestinationName_1.
			objFilesInfos.DestinationFolder = Me.Paths(Me.Resources)

			objFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			objFilesInfos.FileInfosList.Add(objFileInfos)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFilesInfos)

			' Copie du fichier du dossier source vers le dossier du template
			objTemplateFilesInfos = New FolderInfos()
			objTemplateFilesInfos.SourceFolder = Me.Paths.SourceFilePath
			' Same source folder, but the template folder is the target and no file pair is added
			' to its list.
			objTemplateFilesInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objTemplateFilesInfos)

			' Ouverture d'un document
			oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFilesInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
			oDocument.Activate()

			If oDocument IsNot Nothing Then
				' Maximizes the active window, which is the document just activated.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If


			' Applies document settings based on the parameters captured in PreInit.
			My.Component.Init.SaveParamDocument(Me.pioUserParameters)

			My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

		Catch objJalralorException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch objException As Exception
			Dim objJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), objException)
			objJalralorException.ErrorNumber = enuExceptionNumber.AU3x4901_Init_Error
			Trace.TraceError("Error : " & objJalralorException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw objJalralorException

		Finally
			' libération des objets
			objFilesInfos = Nothing
			objFileInfos = Nothing
			objTemplateFilesInfos = Nothing
			oDocument = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init
	End Function

#End Region

#Region "InitComplete"

	Public Overrides Function InitComplete() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try

			' ActiveDocument fails when no document is open, so the save runs only if at least one
			' is open.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If

		Catch objJalralorException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw

		Catch objException As Exception
			Dim objJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
			objJalralorException.ErrorNumber = enuExceptionNumber.AU3x4901_InitComplete_Error
			Trace.TraceError("Error : " & objJalralorException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw objJalralorException

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

		Return MyBase.InitComplete
	End Function

#End Region

#Region "PreTest"

	Public Overrides Function PreTest() As ReadyState

		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

		Try
			Dim objReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return objReadyState
			End If

			' Brings Word forward before the test phase.
			My.Component.ApplicationManager.Activate()

		Catch objJalralorException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw

		Catch objException As Exception
			Dim objJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), objException)
			objJalralorException.ErrorNumber = enuExceptionNumber.AU3x4901_PreTest_Error
			Trace.TraceError("Error : " & objJalralorException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw objJalralorException

		Finally
			' libération des objets
			oDocument = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest

	End Function

#End Region

#Region "Test"

	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

		' Pas de fonction de test pour cette unité
		TraceHelp.WriteWarnTrace(Me.Resources.GetStringValue("Warning_NoTest"))

		TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
		Return MyBase.Test(result)

	End Function

#End Region

#Region "TestComplete"

	Public Overrides Function TestComplete() As ReadyState

		' Passed to CloseWorkingFile as its closing option, so the working file is closed without
		' its changes being saved.
		Const WORD_CLOSE_WITHOUT_SAVING As Integer = 3

		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			Dim objReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

				' A None state still gets the working and template folders cleaned; if that
				' cleanup fails, its state is returned instead of the original one.
				If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then
					Dim objCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
					If objCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return objCloseReadyState
					End If
				End If

				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return objReadyState
			End If

			' Document settings are restored before the working file closes, and application
			' settings are restored after the other files close. An early return at the next check
			' therefore leaves the application settings as they are.
			My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

			My.Component.TestComplete.CloseWorkingFile(Me.Resources, WORD_CLOSE_WITHOUT_SAVING)


			objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return objReadyState
			End If

			My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

			' Runs last, once both settings restores are done, to close anything still open in the
			' working and template folders.
			objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

			If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return objReadyState
			End If

		Catch objJalralorException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw

		Catch objException As Exception
			Dim objJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), objException)
			objJalralorException.ErrorNumber = enuExceptionNumber.AU3x4901_TestComplete_Error
			Trace.TraceError("Error : " & objJalralorException.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw objJalralorException

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		Return MyBase.TestComplete

	End Function

#End Region

#Region "Specific functions"
	''' <summary>
	''' Opens File_DestinationName_2 from the working folder if it exists, otherwise
	''' File_DestinationName_3. The twelfth argument of Documents.Open is Visible, so passing False
	''' opens the document hidden.
	''' </summary>
	Private Function OpenBlogDocument() As Microsoft.Office.Interop.Word.Document

		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString, "OpenBlogDocument")

		Try
			' Définition des noms complets des fichiers
			Dim sBlog1Doc As String = String.Concat(Me.Paths(Me.Resources), "\", Me.Resources.GetStringValue("File_DestinationName_2"))
			Dim sBlog2Doc As String = String.Concat(Me.Paths(Me.Resources), "\", Me.Resources.GetStringValue("File_DestinationName_3"))

			' Ouverture des documents

			If System.IO.File.Exists(sBlog1Doc) = True Then
				' ouverture du fichier blog
				oDocument = My.Component.ApplicationManager.Application.Documents.Open(sBlog1Doc.ToString, , , , , , , , , , , False)
			Else
				' Ouverture du fichier de blog
				oDocument = My.Component.ApplicationManager.Application.Documents.Open(sBlog2Doc.ToString, , , , , , , , , , , False)
			End If

			TraceHelp.FinTrace(Me.GetType.ToString, "OpenBlogDocument", "oDocument")

			Return oDocument

		Catch objJalralorException As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString, "OpenBlogDocument")
			Throw

		Catch objException As Exception
			Dim objJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'ouverture du fichier de blog : " & Me.GetType.ToString(), objException)
			objJalralorException.ErrorNumber = enuExceptionNumber.AU3x4901_OpenBlogDocument_Error
			' Unlike the lifecycle phases, this error is not rethrown: it is logged as a warning
			' and Nothing is returned, so callers must check for Nothing.
			Trace.TraceWarning("Warning : " & objJalralorException.Message)
			TraceHelp.FinTrace(Me.GetType.ToString, "OpenBlogDocument", "Nothing")
			Return Nothing
		End Try

	End Function
#End Region

End Class
