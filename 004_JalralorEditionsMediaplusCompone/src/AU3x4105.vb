' Runs one Word exercise through the plugin lifecycle. PreInit checks the application, empties the
' template folder and saves application settings. Init copies the exercise file into place and
' opens it maximized, and InitComplete records seven formatting-mark view flags and switches them
' all off. PreTest confirms the document is open, active and has bookmark e01; Test scores 100
' once the marks are visible again, otherwise 0. TestComplete restores settings and view flags and
' closes the files, so the saved parameters and flags carry state between phases that must run in
' this order.
#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

#End Region

''' <summary>
''' Each override runs its own steps first and only then delegates to the matching base method. When
''' a check reports a state other than Ok, it returns that state at once and the base method is
''' skipped.
''' </summary>
Friend Class AU3x4105
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Décalaration des variables du namespace "

	''' <summary>
	''' Snapshot of the user's view settings, taken by InitComplete before it hides the marks and
	''' written back by RestoreUser105. They stay at their default False unless InitComplete ran
	''' with a document open, in which case restoring turns every mark off.
	''' </summary>
	Private bShowTabs As Boolean
	Private bShowSpaces As Boolean
	Private bShowParagraphs As Boolean
	Private bShowHyphens As Boolean
	Private bShowHiddenText As Boolean
	Private bShowObjectAnchors As Boolean
	Private bShowAllMarks As Boolean

	''' <summary>
	''' Filled by PreInit from SaveParamApplication, passed to SaveParamDocument in Init, then
	''' consumed by RestoreParamDocument and RestoreParamApplication in TestComplete, so PreInit
	''' must have run first.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Deprecation "

	<Obsolete( "This method is deprecated and should not be used anymore" )> Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

#End Region

#Region " Accés aux propriétés du composant "

	''' <summary>
	''' Get and Set pass straight through to pioPaths. Paths(Resources) gives the working folder and
	''' FullTemplatePath the template folder, and every phase derives its file locations from these
	''' two.
	''' </summary>
	Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
			pioPaths = value
		End Set
	End Property

#End Region

#Region " PreInit "

	Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

		Try
			Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

			' If the application check fails, its state is returned as is and MyBase.PreInit is
			' not reached; FinTrace is called first so each DebutTrace stays paired.
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return ReadyState
			End If

			' Clears the template folder before Init copies into it, so files left from an earlier
			' run cannot be mixed with the new copies.
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

		Catch ex As WindowsApplicationException
			' Exceptions that are already WindowsApplicationException pass through unchanged,
			' keeping their inner error number; only the trace is closed.
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw
		Catch ex As Exception
			' Any other failure is wrapped so callers receive a WindowsApplicationException tagged
			' with this phase's number (2021170 here) and logged before the rethrow.
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_PreInit_Error)
			Trace.TraceError("Error : " & ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw ex_
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
		Return MyBase.PreInit()
	End Function

#End Region

#Region " Init "

	Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
		TraceHelp.DebutTrace( _
		  Me.GetType.ToString(), "Init")
		Dim pioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Dim pioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim pioFolderInfosTemplate As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Try
			pioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

			pioFolderInfos.SourceFolder = Paths.SourceFilePath
			' The destination is the working folder, the same folder PreTest and TestComplete
			' later read through Paths(Resources).
			pioFolderInfos.DestinationFolder = Paths(Resources)

			' One file entry: the source name and the destination name both come from resource
			' keys, so the copy can rename the file on the way.
			pioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
			 DirectCast(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), _
			 DirectCast(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))

			pioFolderInfos.FileInfosList.Add(pioFileInfos)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

			pioFolderInfosTemplate = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

			pioFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
			' The second copy reads from the same source folder but targets the template folder
			' emptied in PreInit, and no file entries are added to its list.
			pioFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfosTemplate)

			' The path combines the destination folder with the File_DestinationName_1 value used
			' in the copy above, so the file opened is the copy just made.
			oWordDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, DirectCast(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
			oWordDocument.Activate()
			If Not oWordDocument Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If

			' Document-level settings are saved only after the working document is open, using the
			' parameters captured in PreInit.
			My.Component.Init.SaveParamDocument(pioUserParameters)

			My.Component.Init.FinalTasks(Resources, Paths)
		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw
		Catch ex As Exception
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_Init_Error)
			Trace.TraceError("Error : " & ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw ex_
		Finally
			' The Finally block drops the local references on every path, including the rethrow
			' paths.
			pioFolderInfos = Nothing
			pioFileInfos = Nothing
			pioFolderInfosTemplate = Nothing
			oWordDocument = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
		Return MyBase.Init()
	End Function

#End Region

#Region "InitComplete"
	Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

		Try
			' With no document open there is no window to read, so the flags keep their default
			' False and nothing is saved.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				bShowTabs = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowTabs
				bShowSpaces = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowSpaces
				bShowParagraphs = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowParagraphs
				bShowHyphens = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHyphens
				bShowHiddenText = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHiddenText
				bShowObjectAnchors = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors
				bShowAllMarks = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll

				' All seven marks are switched off, so the learner starts from a state that Test
				' scores as 0 until the marks are shown again.
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = False
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowTabs = False
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowSpaces = False
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowParagraphs = False
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHyphens = False
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHiddenText = False
				My.Component.ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors = False

				' The active document is saved after the view change, before any test phase runs.
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw
		Catch ex As Exception
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_InitComplete_Error)
			Trace.TraceError("Error : " & ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw ex_
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

		Return MyBase.InitComplete()

	End Function
#End Region

#Region " Fonction PreTest "

	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
		Try
			Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			ReadyState = My.Component.PreTest.CommonTasks(Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return ReadyState
			End If

			My.Component.ApplicationManager.Activate()
			' Looks the document up by the full path of the working copy, the same path Init
			' opened; oWordDocument is filled through the call for the two checks that follow.
			ReadyState = My.Component.PreTest.GetDocument( _
			  Resources, oWordDocument, _
			  System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), DirectCast(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return ReadyState
			End If

			ReadyState = My.Component.PreTest.IsDocumentActive(Resources, oWordDocument)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return ReadyState
			End If

			' e01 is the only bookmark the working document is required to contain for the
			' exercise to be tested.
			Dim listeBookMark() As String = {"e01"}
			ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oWordDocument, listeBookMark)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Return ReadyState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw

		Catch ex As Exception
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_PreTest_Error)
			Trace.TraceError("Error : " & ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw ex_
		Finally
			oWordDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
		Return MyBase.PreTest()
	End Function
#End Region

#Region " Fonction Test "

	Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
		' A fresh Result is created before anything is read, so the caller gets a Result object
		' back even when an exception escapes.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		oWordDocument = My.Component.ApplicationManager.Application.ActiveDocument
		Try

			' VB And/Or do not short-circuit, so all seven properties are read on every call.
			' Score 0 when ShowAll is off and at least one of the six marks is off. For example,
			' ShowAll False with only ShowSpaces False gives 0; ShowAll True gives 100 whatever
			' the others are; ShowAll False with all six True also gives 100.
			If oWordDocument.ActiveWindow.View.ShowAll = False And _
			  (oWordDocument.ActiveWindow.View.ShowTabs = False Or _
			  oWordDocument.ActiveWindow.View.ShowSpaces = False Or _
			  oWordDocument.ActiveWindow.View.ShowParagraphs = False Or _
			  oWordDocument.ActiveWindow.View.ShowHyphens = False Or _
			  oWordDocument.ActiveWindow.View.ShowHiddenText = False Or _
			  oWordDocument.ActiveWindow.View.ShowObjectAnchors = False) Then

				' la reponse A n'a pas donné le résultat attendu
				result.Score = 0
				result.Message = DirectCast(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
				' Both outcomes return Ok; the grade travels only in result.Score and
				' result.Message.
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
			End If

			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_Test_Error)
			Trace.TraceError("Error : " & ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw ex_

		Finally
			oWordDocument = Nothing
		End Try
		TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
	End Function

#End Region

#Region " TestComplete "
	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
		Try


			Dim ReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

				' Only the None state triggers closing the files in the working and template
				' folders before returning; any other state other than Ok is returned directly.
				If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim ReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					If ReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return ReadyStateClose
					End If
				End If

				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return ReadyState
			End If

			' Document settings and the recorded view flags are restored while the working file is
			' still open, so the flags are applied to its window rather than a temporary one.
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
			RestoreUser105()

			' The second argument 1 matches the single file entry set up in Init.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return ReadyState
			End If

			' Application settings come back only after the other files are closed, followed by a
			' final sweep of both folders.
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return ReadyState
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw
		Catch ex As Exception
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_TestComplete_Error)
			Trace.TraceError("Error : " & ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw ex_
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

#Region " RestoreUser105 "

	Private Sub RestoreUser105()
		Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing

		Dim blnDocumentCreated As Boolean = False

		TraceHelp.DebutTrace( _
		  Me.GetType.ToString(), "RestoreUser105")

		Try
			' ActiveWindow exists only when a document is open. With none open, a hidden document
			' is added and activated just to have a window to write the flags to.
			If My.Component.ApplicationManager.Application.Documents.Count = 0 Then
				oWordDocument = My.Component.ApplicationManager.Application.Documents.Add(Visible:=False)
				oWordDocument.Activate()

				blnDocumentCreated = True

			End If

			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowTabs = bShowTabs
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowSpaces = bShowSpaces
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowParagraphs = bShowParagraphs
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHyphens = bShowHyphens
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowHiddenText = bShowHiddenText
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors = bShowObjectAnchors
			' ShowAll is written last, the reverse of InitComplete, which switches it off first.
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = bShowAllMarks

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreUser105")
			Throw
		Catch ex As Exception
			Dim ex_ As New WindowsApplicationException("Une erreur est survenue durant la phase du restauration des paramètres", ex)
			ex_.ErrorNumber = CInt(enuExceptionNumber.AU3x4105_RestoreUser105_Error)
			Trace.TraceError("Error : " + ex_.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreUser105")
			Throw ex_
		Finally
			' Only the temporary document created above is closed, discarding its changes;
			' documents the user already had open are left alone.
			If blnDocumentCreated Then
				oWordDocument.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
			End If
			oWordDocument = Nothing
		End Try
	End Sub

#End Region

#Region " Enumerations des numéro d'exceptions du namespace"
	''' <summary>
	''' Members without a value continue from the one before: PreInit is 2021170, Init 2021171, up
	''' to TestComplete at 2021175. RestoreUser105 is set explicitly to 2022101, outside that run.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU3x4105_PreInit_Error = 2021170
		AU3x4105_Init_Error             ' 2021171
		AU3x4105_InitComplete_Error             ' 2021172
		AU3x4105_PreTest_Error          ' 2021173
		AU3x4105_Test_Error             ' 2021174
		AU3x4105_TestComplete_Error     ' 2021175
		AU3x4105_RestoreUser105_Error = 2022101
	End Enum
#End Region

End Class
