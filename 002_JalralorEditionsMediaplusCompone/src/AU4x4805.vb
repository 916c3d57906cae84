' Runs one spreadsheet exercise through the host's staged lifecycle, from checking the application
' through grading to cleanup. PreInit checks the application and keeps the user's parameters. Init
' copies the exercise file and template folder, then opens the copied workbook in Excel.
' InitComplete saves it and records its timestamp, and Test grades the learner's template file
' against that timestamp and a cell note. TestComplete closes the files and restores the saved
' parameters. The stages share two fields, so InitComplete must run before Test and PreInit before
' TestComplete; every stage passes WindowsApplicationException through and wraps any other
' exception with that stage's number.
#If DEBUG Then
Option Explicit On
#Else
Option Explicit Off
#End If
Option Strict On
Option Infer Off

Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Each lifecycle override returns its own early ReadyState when a check is not Ok, and otherwise
''' defers to the base implementation.
''' </summary>
Friend Class AU4x4805
	Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

	''' <summary>
	''' Exceptions lancées depuis cette assigned unit
	''' </summary>
	''' <remarks></remarks>
	Friend Enum enuExceptionNumber
		''' <summary>
		''' One number per lifecycle stage; a stage's catch-all handler copies it into ErrorNumber
		''' of the wrapping exception.
		''' </summary>
		AU4x4805_PreInit_Error = 2005648
		AU4x4805_Init_Error = 2005649
		AU4x4805_InitComplete_Error = 2005650
		AU4x4805_PreTest_Error = 2005651
		AU4x4805_Test_Error = 2005652
		AU4x4805_TestComplete_Error = 2005653
	End Enum

	''' <summary>
	''' Filled at the end of a successful PreInit and handed back to RestoreParamUser in
	''' TestComplete; it stays Nothing if PreInit returned early.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
	'' Pour stockage date de début de l'exo
	Private dDateBegin As DateTime

	Public Overrides ReadOnly Property Guid As Guid
		Get
			Dim oGuid As Guid
			Return oGuid
		End Get
	End Property

	''' <summary>
	''' Stores the value in the inherited pioPaths field and reads it back through CType, so the
	''' getter throws InvalidCastException if that field holds any object that is not a
	''' Component.Paths.
	''' </summary>
	Protected Overloads Property Paths As Component.Paths
		Get
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(value As Component.Paths)
			pioPaths = value
		End Set
	End Property

#Region "PreInit"
	''' <summary>
	''' If the application check is not Ok, that state is returned at once, so neither the common
	''' tasks nor the parameter save run.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
			oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If
			' The common tasks for the running process run first; the user parameters are then
			' read from the source path and kept for TestComplete.
			Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
			pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
		Catch oExc As WindowsApplicationException
			' Exceptions already of the framework type are rethrown as is, so the error number
			' they carry is kept; only other exception types are wrapped below.
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch oExc As Exception
			Dim oNewExc As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), oExc)
			oNewExc.ErrorNumber = CInt(enuExceptionNumber.AU4x4805_PreInit_Error)
			Trace.TraceError(String.Format("Error : {0}", oNewExc.ToString))
			Throw oNewExc
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit()
	End Function
#End Region

#Region "Init"
	''' <summary>
	''' The exercise file must be copied before Open runs, because the path Open uses is built from
	''' the same destination folder and destination name.
	''' </summary>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim oFolderInfos2 As Client.Plugin.Base.Component.FolderInfos

		Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		Try
			'' Creation de FolderInfos pour la copie
			oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
			oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			' The destination comes from the default indexed Paths property with the resources,
			' which is the same folder InitComplete and TestComplete use.
			oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

			'' Creation de FileInfos pour la copie
			'' Création des fichiers de l'exercice
			oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			' The copy list holds one source and destination pair, both names read from the
			' resources.
			oFolderInfos.FileInfosList.Add(oFileInfos)
			'' Copie du fichier
			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

			'' Creation du dossier modele
			'' ajustement avec la nouvelle structure de fichier 
			oFolderInfos2 = New Client.Plugin.Base.Component.FolderInfos
			oFolderInfos2.SourceFolder = Me.Paths.SourceFilePath
			' No FileInfos entries are added to this second folder copy, unlike the first, before
			' it goes to FileCopy with the template folder as destination.
			oFolderInfos2.DestinationFolder = Me.Paths.TemplateFolder(Me.Resources)

			'' Creation du dossier modele
			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos2)

			oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
			' The cast to _Workbook is needed because Activate is both a method and an event on
			' the interop Workbook interface, and the call would be ambiguous without it.
			CType(oWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()

			' Hides Excel's comment indicators; Test later reads a cell note, so this only changes
			' what is displayed.
			My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

			'' Désactivation du window state des écran réduits.
			If oWorkBook IsNot Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
			End If

			'' La méthode final task - Supprime et referme les fichiers aux emplacements indiqués
			'' Ici ferme tous les fichiers de l'exercice et du project
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))


		Catch oExc As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch oExc As Exception
			Dim oNewExc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), oExc)
			oNewExc.ErrorNumber = CInt(enuExceptionNumber.AU4x4805_Init_Error)
			Trace.TraceError(String.Concat("Error : ", oNewExc.ToString))
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw oNewExc
		Finally
			' Clears the local COM references on every exit path, including the rethrows.
			oWorkBook = Nothing
			oFileInfos = Nothing
			oFolderInfos = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init()
	End Function
#End Region

#Region "InitComplete"
	''' <summary>
	''' Saves the active workbook only when at least one workbook is open, then records the copied
	''' file's last write time as the baseline for Test.
	''' </summary>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
				'' Se premuni contre un éventuel changement de Séquence d'enoncé
				My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
			End If
			' For example, if the save leaves the file stamped 10:00:05, Test treats any file
			' stamped before 10:00:05 as not saved by the learner.
			dDateBegin = FileDateTime(System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
		Catch oExc As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch oExc As Exception
			Dim oNewExc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), oExc)
			oNewExc.ErrorNumber = CInt(enuExceptionNumber.AU4x4805_InitComplete_Error)
			Trace.TraceError(String.Concat("Error : ", oNewExc.ToString))
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw oNewExc
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete()
	End Function
#End Region

#Region "PreTest"
	''' <summary>
	''' Two checks run in order, each returning its state on failure: the common pre-test tasks,
	''' then, after Excel is brought to the front, whether Excel is in edit mode.
	''' </summary>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		Try
			oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If
			My.Component.ApplicationManager.Activate()
			oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

		Catch oExc As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch oExc As Exception
			Dim oNewExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExc)
			oNewExc.ErrorNumber = CInt(enuExceptionNumber.AU4x4805_PreTest_Error)
			Trace.TraceError("Error : " & oNewExc.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw oNewExc
		Finally
			oWorkBook = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest()
	End Function
#End Region

#Region "Test"
	''' <summary>
	''' The grade is written to result and each failed check returns an Ok ready state, so the ready
	''' state only signals whether the lifecycle can go on, not whether the learner passed.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		'Traitements spécifiques de l'AU
		Dim bTest As Boolean = False
		Dim dValue As DateTime
		Dim sFileName As String = ""
		Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		' The caller's result is replaced before any check, so a previous grade never leaks into
		' this run.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		Try

			Dim iCount As Integer
			' The expected file is the template-folder file named by Var_TemplateFile, and
			' response A is given when it is missing from disk.
			sFileName = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.TemplateFolder(Resources), Resources.GetStringValue("Var_TemplateFile")))

			If Not System.IO.File.Exists(sFileName) Then
				'' 1. Si le fichier de travail n'existe pas
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Excel's Workbooks collection starts at 1, and comparing the ToLower forms makes the
			' path match ignore case; the loop stops at the first open workbook with that path.
			For iCount = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
				If My.Component.ApplicationManager.Application.Workbooks.Item(iCount).FullName.ToLower = sFileName.ToLower Then
					bTest = True
					oWorkBook = DirectCast(My.Component.ApplicationManager.Application.Workbooks.Item(iCount), Microsoft.Office.Interop.Excel.Workbook)
					Exit For
				End If
			Next

			' The file exists on disk but is not open in Excel, so response B is given.
			If Not bTest Then
				'' 2. Ne doit pas etre fermé
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'' Vérification de la date de sauvegarde
			dValue = FileDateTime(oWorkBook.FullName)

			' A file stamped 09:59 against a baseline of 10:00 gets response C, while a time equal
			' to the baseline passes this check.
			If dValue < dDateBegin Then
				'' 3. N'est pas enregistré;
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The note on K50 of the workbook's active sheet must equal Comment_General exactly,
			' since the <> comparison of strings is case sensitive under the default binary
			' comparison.
			If (DirectCast(oWorkBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)).Range("K50").NoteText <> Resources.GetStringValue("Comment_General") Then
				'' 4. N'ont pas été ajouté commentaire;
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_D")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' The full score is given only when the file exists, is open, was saved after the
			' baseline and carries the expected note.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch oExc As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch oExc As Exception
			Dim oNewExc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), oExc)
			oNewExc.ErrorNumber = CInt(enuExceptionNumber.AU4x4805_Test_Error)
			Trace.TraceError(String.Concat("Error : ", oNewExc.ToString))
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw oNewExc
		Finally
			oWorkBook = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

	End Function
#End Region

#Region "TestComplete"
	''' <summary>
	''' When the common tasks return None, only the folder cleanup runs and its state is returned,
	''' so the user parameters are not restored on that path.
	''' </summary>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try

			Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
			oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			' Any other state that is not Ok is returned unchanged, before the edit-mode check.
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim oSousReadyJalralor As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
					If oSousReadyJalralor.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
					End If
					Return oSousReadyJalralor
				End If
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			' The same edit-mode check as in PreTest stops cleanup while Excel is still editing a
			' cell.
			oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			' The template file is closed by name and the working file by the index 1 passed with
			' the resources, before the remaining files are closed.
			My.Component.TestComplete.CloseFileName(Me.Resources.GetStringValue("Var_TemplateFile"))
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			' The user parameters saved in PreInit are restored only after the other files have
			' closed without a failure state, and before the final folder cleanup.
			My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
			If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If
		Catch oExc As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch oExc As Exception
			Dim oNewExc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), oExc)
			oNewExc.ErrorNumber = CInt(enuExceptionNumber.AU4x4805_TestComplete_Error)
			Trace.TraceError(String.Concat("Error : ", oNewExc.ToString))
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oNewExc
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' The base TestComplete result is returned only when every cleanup step above returned Ok.
		Return MyBase.TestComplete()
	End Function
#End Region

End Class
