' Runs one graded PowerPoint exercise as a sequence of lifecycle overrides on an AssignedUnit
' manager. PreInit checks PowerPoint and open dialogs, empties the template folder and snapshots
' the user's settings into pioUserParameters. Init copies the exercise file into the working
' folder and opens it, and InitComplete shows slide 2 and saves. PreTest checks the presentation,
' Test scores the table on slide 2, and TestComplete restores the settings and closes the files.
' The snapshot is made in PreInit and read by Init and TestComplete, so PreInit must run first.
' Each phase rethrows WindowsApplicationException unchanged and wraps any other exception with its
' own error number.
#Region " Imports "
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office
Imports Microsoft.Office.Core
#End Region

Friend Class AU2x4408
	Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

	''' <summary>
	''' Holds one error number per phase, in consecutive values. Each phase's generic catch puts its
	''' number on the wrapping WindowsApplicationException, so a logged error shows which phase
	''' failed.
	''' </summary>
	Friend Enum enuExceptionNumber As Integer
		AU2x4408_PreInit_Error = 2031757
		AU2x4408_Init_Error = 2031758
		AU2x4408_InitComplete_Error = 2031759
		AU2x4408_PreTest_Error = 2031760
		AU2x4408_Test_Error = 2031761
		AU2x4408_TestComplete_Error = 2031762
	End Enum


	''' <summary>
	''' Holds the settings snapshot returned by SaveParamApplication in PreInit. Init passes it to
	''' SaveParamPresentation and FinalTasks, and TestComplete restores from it, so it stays Nothing
	''' if PreInit did not get that far.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Dim guidValue As System.Guid
			Return guidValue
		End Get
	End Property

	''' <summary>
	''' Re-exposes the base pioPaths field typed as Component.Paths. CType throws
	''' InvalidCastException if the field holds an object that cannot convert to that type.
	''' </summary>
	Protected Overloads Property Paths() As Component.Paths
		Get
			Return CType(Me.pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			Me.pioPaths = value
		End Set
	End Property

	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			'Check presence of powerpoint 
			Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
			' Any non-Ok state from the install check is returned as is, so the template folder is
			' left untouched and the later steps do not run.
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return objReadyState
			End If

			'Clear template folder
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

			'Check if a dialog box is open
			objReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
			' An open dialog stops PreInit before CommonTasks and before the settings snapshot,
			' which leaves pioUserParameters unset.
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return objReadyState
			End If

			'commmon tasks
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

			'Backup the actual parameters
			Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
		Catch excAppli As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch exc As System.Exception
			Dim excAppliCatch As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
			excAppliCatch.ErrorNumber = enuExceptionNumber.AU2x4408_PreInit_Error
			Trace.TraceError("Error : " & excAppliCatch.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw excAppliCatch
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when both gates returned Ok and every step completed, so the base class
		' supplies the final ready state.
		Return MyBase.PreInit
	End Function

	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim FileInfos As Client.Plugin.Base.Component.FileInfos
		Dim DestinationFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim DestinationPath As Client.Plugin.Base.Component.FolderInfos
		Dim objPres As Interop.PowerPoint.Presentation = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Try
			'Preparer l'appel a la copy de fichier.
			DestinationFolderInfos = New Client.Plugin.Base.Component.FolderInfos
			' The exercise file is copied from Paths.SourceFilePath into the working folder that
			' Paths resolves from Resources. PreTest and TestComplete later look in that same
			' folder.
			DestinationFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			DestinationFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

			'Appeler la copy.
			FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			DestinationFolderInfos.FileInfosList.Add(FileInfos)
			Client.Plugin.Base.Component.FileSystem.FileCopy(DestinationFolderInfos)

			'Open AssignedUnit files so that they are visible.
			'Activate PowerPoint
			My.Component.ApplicationManager.Application.Activate()
			' Calls Presentations.Open(FileName, ReadOnly, Untitled, WithWindow) with False,
			' False, True, so the copy opens editable, keeps its file name and gets a visible
			' window. GetFullPath normalises the combined folder and file name.
			objPres = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(DestinationFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
			' The maximise is applied to ActiveWindow, and only when Open returned a presentation.
			If Not objPres Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If

			'Save parameters
			My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

			'Final tasks
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)
		Catch excAppli As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch exc As System.Exception
			Dim excAppliCatch As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
			excAppliCatch.ErrorNumber = enuExceptionNumber.AU2x4408_Init_Error
			Trace.TraceError("Error : " & excAppliCatch.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw excAppliCatch
		Finally
			' Clears the local references on every exit path, including a throw. It does not close
			' the presentation opened above.
			DestinationFolderInfos = Nothing
			FileInfos = Nothing
			DestinationPath = Nothing
			objPres = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function

	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			' With no presentation open, InitComplete only traces and returns the base state, so
			' nothing is saved.
			If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
				Dim objPres As Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
				'commmon tasks
				My.Component.InitComplete.CommonTasks(objPres)

				'Affichage d'une slide specifique
				My.Component.InitComplete.ActiveSlide(Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

				'Save
				My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
			End If
		Catch excAppli As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch exc As System.Exception
			Dim excAppliCatch As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
			excAppliCatch.ErrorNumber = enuExceptionNumber.AU2x4408_InitComplete_Error
			Trace.TraceError("Error : " & excAppliCatch.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw excAppliCatch
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objPres As Interop.PowerPoint.Presentation = Nothing
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			'Check if there is a dialog box are open 
			Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'Active PowerPoint
			My.Component.ApplicationManager.Activate()

			'Open file to Test
			objReadyState = My.Component.PreTest.GetPresentation(Me.Resources, objPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'Check that the file is active 
			objReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, objPres)
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'Check tag  
			objReadyState = My.Component.PreTest.TagOk(Me.Resources, objPres)
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

			'Check Slide count  
			objReadyState = My.Component.PreTest.SlidesOk(Me.Resources, objPres, 5)
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return objReadyState
			End If

		Catch excAppli As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch exc As System.Exception
			Dim excAppliCatch As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
			excAppliCatch.ErrorNumber = enuExceptionNumber.AU2x4408_PreTest_Error
			Trace.TraceError("Error : " & excAppliCatch.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw excAppliCatch
		Finally
			objPres = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function


	''' <summary>
	''' Scores slide 2. Exactly one table with 4 rows and 3 columns earns 100, and any other layout
	''' earns 0 with a specific message. A wrong layout is not an error: each early exit still
	''' returns an Ok ReadyState and the verdict travels in result.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim iCpt As Integer = 0
		Dim indexTable As Integer = 0
		Dim objPres As Interop.PowerPoint.Presentation = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		' Reads ActivePresentation rather than a file found by path, so the result depends on the
		' exercise file still being the active presentation.
		objPres = My.Component.ApplicationManager.Application.ActivePresentation
		Try
			'Il ne doit y avoir qu'un seul tableau.
			For i As Integer = 1 To objPres.Slides(2).Shapes.Count
				If objPres.Slides(2).Shapes.Item(i).HasTable = MsoTriState.msoTrue Then
					iCpt += 1
					indexTable = i
				End If
			Next

			' No table on slide 2 gives score 0 with message Html_Response_B.
			If iCpt = 0 Then
				'0 point
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
			End If

			' Any count above one scores 0 with Html_Response_C, whatever the sizes of the tables.
			If iCpt > 1 Then
				'0 point à moins qu'il y ait des tableaux de tailles différentes
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_C")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
			End If

			' Rows are checked before columns. Html_Response_D has its "#1" replaced by the actual
			' row count, so a 5-row table produces the message with 5 in it.
			If objPres.Slides(2).Shapes(indexTable).Table.Rows.Count <> 4 Then
				'0 point
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_D").Replace("#1", objPres.Slides(2).Shapes(indexTable).Table.Rows.Count.ToString)
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
			End If

			' Reached only when there are exactly 4 rows. A 5 by 2 table therefore reports only
			' the row error, never this column message.
			If objPres.Slides(2).Shapes(indexTable).Table.Columns.Count <> 3 Then
				'0 point
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_E").Replace("#1", objPres.Slides(2).Shapes(indexTable).Table.Columns.Count.ToString)
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
			End If

			' Only the single 4 by 3 table reaches this point, giving 100 with the shared
			' well-done message.
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch excAppli As WindowsApplicationException
			Throw
		Catch exc As System.Exception
			Dim excAppliCatch As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
			excAppliCatch.ErrorNumber = enuExceptionNumber.AU2x4408_Test_Error
			Trace.TraceError("Error : " & excAppliCatch.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw excAppliCatch
		Finally
			' Drops the reference in every case, including the early returns inside Try, without
			' closing the presentation.
			objPres = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
	End Function


	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			' CommonTasks decides whether cleanup can go ahead. Any non-Ok state skips the
			' settings restore and the normal close sequence below.
			Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			'Si ReadyState.enuReadyState.None et ErrorCode.enuErrorCode.ActiveDialogFound alors il ne faut pas refermer les fichiers
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				' Files are closed only on None. Any other non-Ok state, such as an open dialog,
				' leaves the exercise files open for the user.
				If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
					' When the state is None, the files under the working and template folders are
					' closed. If closing fails, that failure is returned in place of the original
					' state.
					Dim objCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
					If objCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return objCloseState
					End If
				End If
				' Every other non-Ok state, such as an open dialog, leaves the exercise files open
				' and returns the CommonTasks state unchanged.
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return objReadyState
			End If

			'Restore parameters
			My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

			'Close the working file if saved 
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			'Close the other files saved 
			objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			' A non-Ok state from CloseOtherFiles returns before RestoreParamApplication and the
			' folder purge, so the application settings are not restored on this path.
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return objReadyState
			End If

			'Restore parameters	'After closing the files
			My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

			'Close all files : Purge with V18819
			objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
			' The purge runs after the application settings are restored. If it fails, its state
			' is returned and QuitAppForHiddenPresentation is not called.
			If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return objReadyState
			End If

			'Quit PowerPoint if there are no presentations (opened by the user)
			My.Component.TestComplete.QuitAppForHiddenPresentation()

		Catch excAppli As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch exc As System.Exception
			Dim excAppliCatch As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
			excAppliCatch.ErrorNumber = enuExceptionNumber.AU2x4408_TestComplete_Error
			Trace.TraceError("Error : " & excAppliCatch.ToString())
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw excAppliCatch
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' Reached only when every close step returned Ok, so the base class supplies the final
		' state.
		Return MyBase.TestComplete
	End Function

End Class
