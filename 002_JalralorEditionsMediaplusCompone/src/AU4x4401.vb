' Grades one spreadsheet exercise by driving Excel through interop across the lifecycle stages the
' base manager defines. PreInit validates the target application and saves the user's settings.
' Init copies the exercise file to the destination folder and opens it, and InitComplete saves it.
' PreTest checks the workbook state, Test inspects and scores the chart on the first sheet, and
' TestComplete closes files and restores the settings. The settings saved in PreInit stay in a
' field until TestComplete restores them, so PreInit must run first. Each stage returns at once on
' a non-OK state from a shared helper; other failures are rethrown or wrapped with a
' stage-specific error number.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU4x4401

	Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declaration "
	''' <summary>
	''' Settings captured by PreInit and handed back to RestoreParamUser in TestComplete; it stays
	''' Nothing if PreInit returns before the save.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
	''' <summary>
	''' Error numbers set on wrapped exceptions, one per lifecycle stage and one per chart check,
	''' running consecutively from 2005205 to 2005215 so a logged number points to the failing step.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU4x4401_PreInit_Error = 2005205
		AU4x4401_Init_Error = 2005206
		AU4x4401_InitComplete_Error = 2005207
		AU4x4401_PreTest_Error = 2005208
		AU4x4401_Test_Error = 2005209
		AU4x4401_TestComplete_Error = 2005210
		AU4x4401_ValueAxis_Error = 2005211
		AU4x4401_CategoryAxis_Error = 2005212
		AU4x4401_CellChart_Error = 2005213
		AU4x4401_SeriesFormula_Error = 2005214
		AU4x4401_TitleChart_Error = 2005215
	End Enum
#End Region

#Region " Properties "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			'GUID of the component
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows the base property to expose the stored paths as Component.Paths; the getter casts
	''' the base field on every read, so a stored value of another type makes CType throw.
	''' Me.Paths(Resources) is the folder Init copies into and the folder PreTest and TestComplete
	''' look in.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(Me.pioPaths, Component.Paths)
		End Get
		Set(ByVal Value As Component.Paths)
			Me.pioPaths = Value
		End Set
	End Property
#End Region

#Region " Methodes "

	''' <summary>
	''' Checks the target application, runs the shared pre-init tasks for its process name, then
	''' saves the user's settings. A non-OK application check is returned as is and skips the rest,
	''' including the save. Only a full pass reaches the base PreInit result.
	''' </summary>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try

			Dim _oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

			'Vérifie si l'application cible est valide
			_oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return _oReadyState
			End If

			'Execute les taches communes lors du préinit
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

			'Sauvegarde des parametres utilisateurs
			Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			' This type already carries an error number from a deeper step, so it is rethrown
			' untouched to keep that number; the same pattern is used in every method below.
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As Exception

			' Any other failure is wrapped so callers see one exception type; the inner exception
			' keeps the original cause and the error number marks this stage.
			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_PreInit_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw e

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit

	End Function

	''' <summary>
	''' Copies the exercise file from the source folder to the destination folder under its
	''' destination name, opens that copy in the shared Excel instance, hides comment indicators and
	''' maximizes the window. It then runs the shared final tasks with the source path and the
	''' exercise folder under the personal folder.
	''' </summary>
	Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim _oFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim _oFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim _oWorkBook As ExcelInterop.Workbook = Nothing

		Try

			'Création de la liste des fichiers a copier
			_oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
			_oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			' PreTest later combines this same folder with File_DestinationName_1, so the workbook
			' opened here is the one PreTest expects to find.
			_oFolderInfos.DestinationFolder = Me.Paths(Resources)

			' One source/destination pair is registered; the destination name is reused below to
			' build the path of the file to open, so it must name the copied file.
			_oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
			_oFolderInfos.FileInfosList.Add(_oFileInfos)

			'Copie des fichiers
			Client.Plugin.Base.Component.FileSystem.FileCopy(_oFolderInfos)

			'Ouverture du fichier excel
			_oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(_oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
			' Activated so that ActiveWindow below refers to this workbook's window.
			_oWorkBook.Activate()

			'--- Application - Autoriser l'affichage -----------------------------------------------------------------------------------------
			'Désactivation de l'affichage des commentaires excel
			My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

			'---------------------------------------------------------------------------------------------------------------------------------
			'Affichage de la fenetre
			If _oWorkBook IsNot Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
			End If

			'Execute les taches communes pour l'environnement
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_Init_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw e

		Finally

			' Only the local references are dropped; nothing here closes the workbook, which stays
			' open for the user to work in.
			_oWorkBook = Nothing
			_oFileInfos = Nothing
			_oFolderInfos = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init

	End Function

	''' <summary>
	''' Saves whichever workbook is active, normally the copy opened by Init. With no workbook open,
	''' ActiveWorkbook would be Nothing, so the Count guard skips the save instead of failing on it.
	''' </summary>
	Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
		Try

			If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
				My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_InitComplete_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw e

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete

	End Function

	''' <summary>
	''' Runs the workbook gates in a fixed order and returns the first non-OK state: shared checks,
	''' edit mode, locating the copied workbook, hidden state, active state, sheet count, sheet
	''' names and the comment at I9. Test reads ActiveWorkbook directly, so the active check here is
	''' what ties Test to the copied file.
	''' </summary>
	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
		Dim _oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim _oWorkBook As ExcelInterop.Workbook = Nothing

		Try

			'Execute les taches communes lors du PRETEST aux fichiers Excel
			_oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

			' Each gate below follows the same pattern: a non-OK state closes the trace and is
			' returned unchanged, skipping all remaining gates.
			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Activation de l'application
			My.Component.ApplicationManager.Activate()

			'Verifie si l'application est en mode édition
			_oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Initialisation du fichier excel courant
			_oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, _oWorkBook, Path.GetFullPath(Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

			' GetWorkBook is the only call that can give _oWorkBook a value; the later checks
			' receive whatever it left there.
			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Verifie si le nouveau fichier excel est en mode caché
			_oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Verifie si le nouveau fichier excel est actif
			_oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, _oWorkBook)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Verifie si le nombre de feuille est bon
			_oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, _oWorkBook)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Verifie si le nom des feuilles sont bons
			_oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, _oWorkBook, 0)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

			'Verifie si la selection "I9" contient un commentaire sur la feuille 2
			_oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, _oWorkBook, 1, "I9")

			' Last gate; passing it falls through to the base PreTest result.
			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return _oReadyState
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_PreTest_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw e

		Finally

			_oWorkBook = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest

	End Function

	''' <summary>
	''' Scores the single chart on the first sheet. Each failed check sets Score 0 with its own
	''' response message and returns at once; only a chart passing every check gets Score 100 and
	''' the well-done message. The returned state is OK on every graded path, so it reports that
	''' grading ran, not that the answer was right; the grade lives only in result.
	''' </summary>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		Dim _oWorkBook As ExcelInterop.Workbook = Nothing
		Dim _oWorkSheet As ExcelInterop.Worksheet = Nothing
		Dim _oChartObjects As ExcelInterop.ChartObjects = Nothing
		Dim _oChart As ExcelInterop.Chart = Nothing

		' result is ByRef and replaced before anything else, so each return path hands the caller
		' a fresh result object.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result()
		_oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		Try

			' Sheets(1) is the first sheet in Excel's one-based collection.
			_oWorkSheet = CType(_oWorkBook.Sheets(1), ExcelInterop.Worksheet)

			' Zero charts and more than one chart get separate messages; only a sheet with exactly
			' one chart reaches the type check.
			If CType(_oWorkSheet.ChartObjects, ExcelInterop.ChartObjects).Count = 0 Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_H")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			End If

			If CType(_oWorkSheet.ChartObjects, ExcelInterop.ChartObjects).Count > 1 Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_I")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			End If

			_oChartObjects = CType(_oWorkSheet.ChartObjects, ExcelInterop.ChartObjects)
			' Item(1) is the sole chart, since the count is exactly 1 at this point.
			_oChart = CType(_oChartObjects.Item(1), ExcelInterop.ChartObject).Chart

			If _oChart.ChartType <> ExcelInterop.XlChartType.xlColumnClustered Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_A")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			End If

			' Order matters here: the series count must be exactly 4 before CellChart and
			' SeriesFormula run, because both read SeriesCollection(1) through (4) without
			' checking the count. For example, 3 series gives Html_Response_B and 5 gives
			' Html_Response_C. ValueAxis and CategoryAxis also run before TitleChart, which relies
			' on both primary axes existing.
			If CType(_oChart.SeriesCollection, ExcelInterop.SeriesCollection).Count < 4 Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_B")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf CType(_oChart.SeriesCollection, ExcelInterop.SeriesCollection).Count > 4 Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_C")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf ValueAxis(_oChart) = False Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_E")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf CategoryAxis(_oChart) = False Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_F")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf CellChart(_oChart) = False Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_J")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf SeriesFormula(_oChart) = False Then

				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_D")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf TitleChart(_oChart) = True Then

				' TitleChart returns True when any title is present, so a title on the chart or on
				' either primary axis is what fails here.
				result.Score = 0
				result.Message = Me.Resources.GetStringValue("Html_Response_G")

				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			Else

				' Reached only when all ten preceding checks passed.
				result.Score = 100
				result.Message = Resources.HtmlWellDone

			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_Test_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw e

		Finally

			_oWorkBook = Nothing
			_oWorkSheet = Nothing
			_oChartObjects = Nothing
			_oChart = Nothing

		End Try

		' Only the full-pass branch gets here; every failing branch has already returned.
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

	End Function

	''' <summary>
	''' Cleans up after grading. A non-OK state from the shared tasks is returned; when that state
	''' is None, the files in the exercise folders are closed first, and a failing close returns the
	''' close state instead. Otherwise the steps run in order: edit-mode check, closing the working
	''' file, closing other files, restoring the user's settings, and closing everything in the
	''' exercise folders.
	''' </summary>
	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
		Try

			'Appel de la méthode inhérente à toutes les UA
			Dim _oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
			_oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				' Only None gets the folder cleanup before returning; other non-OK states return
				' without it.
				If _oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					'Fermeture de tous les fichiers dans le répertoire du stagiaire
					Dim _oReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState
					_oReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If _oReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return _oReadyStateClose
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return _oReadyState
			End If

			'S'il y'a un document Word ou Excel en cours d'édition on le sauvegarde et on le ferme
			_oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return _oReadyState
			End If

			' Its result is not used, so CloseOtherFiles runs next whatever this call does.
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			'S'il y a d'autres documents Word ou Excel ouverts on les ferme
			_oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return _oReadyState
			End If

			'Restaure les parametres utilisateurs
			My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

			'Fermeture de tous les fichiers dans le répertoire du stagiaire
			_oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			' Restore runs after the working and other files are closed and before the folder-wide
			' close; it uses the settings PreInit saved, which are Nothing if PreInit stopped
			' early.
			If _oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return _oReadyState
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_TestComplete_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw e

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete
	End Function

#End Region

#Region " Procedure pour le PlugIn assessement_prg21 "

	''' <summary>
	''' Passes only when the chart has a primary value axis whose tick labels are shown. HasAxis is
	''' checked first, so a chart without the axis returns False instead of reaching Axes. A
	''' TickLabelPosition of xlNone means the labels are hidden and also returns False.
	''' </summary>
	Private Function ValueAxis(ByVal oChart As ExcelInterop.Chart) As Boolean

		TraceHelp.DebutTrace(Me.GetType.ToString, "ValueAxis")
		Try

			'Test si l'axe des valeurs existe
			If CType(oChart.HasAxis(ExcelInterop.XlAxisType.xlValue, ExcelInterop.XlAxisGroup.xlPrimary), Boolean) = False Then
				TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis", False.ToString)
				Return False
			End If

			If CType(oChart.Axes(ExcelInterop.XlAxisType.xlValue, ExcelInterop.XlAxisGroup.xlPrimary), ExcelInterop.Axis).TickLabelPosition = ExcelInterop.Constants.xlNone Then
				TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis", False.ToString)
				Return False
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ValueAxis du point : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_ValueAxis_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis")
			Throw e

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis", True.ToString)
		Return True

	End Function

	''' <summary>
	''' Passes when the primary category axis exists, shows its tick labels and has exactly two
	''' labels that match Var_Label1 and Var_Label2 in order; each missing condition returns False.
	''' </summary>
	Private Function CategoryAxis(ByVal oChart As ExcelInterop.Chart) As Boolean

		Dim _oExcelAxis As ExcelInterop.Axis = Nothing
		Dim _oLabel As Object = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "CategoryAxis")
		Try

			'Test si l'axe des catégories existe
			If CType(oChart.HasAxis(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary), Boolean) = False Then
				TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", False.ToString)
				Return False
			Else
				_oExcelAxis = CType(oChart.Axes(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary), ExcelInterop.Axis)
			End If

			If _oExcelAxis.TickLabelPosition = ExcelInterop.Constants.xlNone Then
				TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", False.ToString)
				Return False
			Else
				_oLabel = _oExcelAxis.CategoryNames
			End If

			' CategoryNames is cast to an array whose upper bound must be exactly 2, and indices 1
			' and 2 are read next. With a one-based array, two categories pass and three, with
			' upper bound 3, return False. A value that is not an array makes the cast throw,
			' which ends as the CategoryAxis error.
			If UBound(CType(_oLabel, Array)) <> 2 Then
				TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", False.ToString)
				Return False
			End If

			Dim _sValueLabel1 As String = CType(_oLabel, Array).GetValue(1).ToString()
			Dim _sValueLabel2 As String = CType(_oLabel, Array).GetValue(2).ToString()

			' Or evaluates both comparisons; either label differing returns False. An element that
			' is Nothing would have made ToString throw above, ending as the CategoryAxis error.
			If _sValueLabel1 <> Me.Resources.GetStringValue("Var_Label1") Or _sValueLabel2 <> Me.Resources.GetStringValue("Var_Label2") Then
				TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", False.ToString)
				Return False
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CategoryAxis du point : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_CategoryAxis_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis")
			Throw e

		Finally

			_oExcelAxis = Nothing
			_oLabel = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", True.ToString)
		Return True

	End Function

	''' <summary>
	''' Compares a fixed-position slice of each of the four series formulas with the same slice of
	''' its expected formula. This gives a distinct message before SeriesFormula demands an exact
	''' match. Start and length come from Var_Number1 and Var_Number2 and apply to all four series;
	''' a resource that does not convert to Integer throws and is wrapped as the CellChart error.
	''' </summary>
	Private Function CellChart(ByVal oChart As ExcelInterop.Chart) As Boolean

		Dim _oSerieColonneA As ExcelInterop.Series = Nothing
		Dim _oSerieColonneB As ExcelInterop.Series = Nothing
		Dim _oSerieColonneC As ExcelInterop.Series = Nothing
		Dim _oSerieColonneD As ExcelInterop.Series = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "CellChart")
		Try

			'variable permettant de récuperer la serie de la colonne A
			_oSerieColonneA = CType(oChart.SeriesCollection(1), ExcelInterop.Series)
			'variable permettant de récuperer la serie de la colonne B
			_oSerieColonneB = CType(oChart.SeriesCollection(2), ExcelInterop.Series)
			'variable permettant de récuperer la serie de la colonne C
			_oSerieColonneC = CType(oChart.SeriesCollection(3), ExcelInterop.Series)
			'variable permettant de récuperer la serie de la colonne D
			_oSerieColonneD = CType(oChart.SeriesCollection(4), ExcelInterop.Series)
			'Variable permettant de récuperer la position de départ dans la formule
			Dim _iDebut As Integer = CType(Me.Resources.GetStringValue("Var_Number1"), Integer)
			'Variable permettant de récuperer le nombre de caractéres a comparer
			Dim _iNombreChiffre As Integer = CType(Me.Resources.GetStringValue("Var_Number2"), Integer)

			' Example: with a start of 10 and a length of 5, characters at zero-based positions 10
			' to 14 of each actual formula are compared with the same positions in the expected
			' one. Or evaluates every operand, so all four slices are always taken. A formula
			' shorter than start plus length makes Substring throw, and this is wrapped as the
			' CellChart error rather than returning False.
			If _oSerieColonneA.Formula.Substring(_iDebut, _iNombreChiffre) <> CType(Me.Resources.GetStringValue("Var_SeriesFormula1").Substring(_iDebut, _iNombreChiffre), String) Or _
			_oSerieColonneB.Formula.Substring(_iDebut, _iNombreChiffre) <> CType(Me.Resources.GetStringValue("Var_SeriesFormula2").Substring(_iDebut, _iNombreChiffre), String) Or _
			_oSerieColonneC.Formula.Substring(_iDebut, _iNombreChiffre) <> CType(Me.Resources.GetStringValue("Var_SeriesFormula3").Substring(_iDebut, _iNombreChiffre), String) Or _
			_oSerieColonneD.Formula.Substring(_iDebut, _iNombreChiffre) <> CType(Me.Resources.GetStringValue("Var_SeriesFormula4").Substring(_iDebut, _iNombreChiffre), String) Then

				TraceHelp.FinTrace(Me.GetType.ToString, "CellChart", False.ToString)
				Return False

			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "CellChart")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CellChart du point : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_CellChart_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "CellChart")
			Throw e

		Finally

			_oSerieColonneA = Nothing
			_oSerieColonneB = Nothing
			_oSerieColonneC = Nothing
			_oSerieColonneD = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "CellChart", True.ToString)
		Return True

	End Function

	''' <summary>
	''' Requires each series formula to equal its expected formula in full: series 1 against
	''' Var_SeriesFormula1 through series 4 against Var_SeriesFormula4, and any mismatch returns
	''' False. It runs after CellChart, so a formula reaching here already matched in the compared
	''' slice and differs only elsewhere, which earns its own message.
	''' </summary>
	Private Function SeriesFormula(ByVal oChart As ExcelInterop.Chart) As Boolean

		Dim _oSeriesFormula1 As ExcelInterop.Series = Nothing
		Dim _oSeriesFormula2 As ExcelInterop.Series = Nothing
		Dim _oSeriesFormula3 As ExcelInterop.Series = Nothing
		Dim _oSeriesFormula4 As ExcelInterop.Series = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "SeriesFormula")
		Try

			_oSeriesFormula1 = CType(oChart.SeriesCollection(1), ExcelInterop.Series)
			_oSeriesFormula2 = CType(oChart.SeriesCollection(2), ExcelInterop.Series)
			_oSeriesFormula3 = CType(oChart.SeriesCollection(3), ExcelInterop.Series)
			_oSeriesFormula4 = CType(oChart.SeriesCollection(4), ExcelInterop.Series)

			If _oSeriesFormula1.Formula.ToString <> Me.Resources.GetStringValue("Var_SeriesFormula1") Or _
			_oSeriesFormula2.Formula.ToString <> Me.Resources.GetStringValue("Var_SeriesFormula2") Or _
			_oSeriesFormula3.Formula.ToString <> Me.Resources.GetStringValue("Var_SeriesFormula3") Or _
			_oSeriesFormula4.Formula.ToString <> Me.Resources.GetStringValue("Var_SeriesFormula4") Then
				TraceHelp.FinTrace(Me.GetType.ToString, "SeriesFormula", False.ToString)
				Return False
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "SeriesFormula")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SeriesFormula du point : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_SeriesFormula_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "SeriesFormula")
			Throw e

		Finally

			_oSeriesFormula1 = Nothing
			_oSeriesFormula2 = Nothing
			_oSeriesFormula3 = Nothing
			_oSeriesFormula4 = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "SeriesFormula", True.ToString)
		Return True

	End Function

	''' <summary>
	''' Returns True as soon as a title is found on the chart, then on the primary category axis,
	''' then on the primary value axis, and False only when none has one; Test treats True as a
	''' failure. The axes are read without HasAxis because Test calls this only after ValueAxis and
	''' CategoryAxis confirmed both exist.
	''' </summary>
	Private Function TitleChart(ByVal ochart As ExcelInterop.Chart) As Boolean

		Dim _oAxeXAxis As ExcelInterop.Axis = Nothing
		Dim _oAxeYAxis As ExcelInterop.Axis = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "TitleChart")
		Try

			If ochart.HasTitle = True Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TitleChart", True.ToString)
				Return True
			End If

			_oAxeXAxis = CType(ochart.Axes(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary), ExcelInterop.Axis)
			If _oAxeXAxis.HasTitle = True Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TitleChart", True.ToString)
				Return True
			End If

			_oAxeYAxis = CType(ochart.Axes(ExcelInterop.XlAxisType.xlValue, ExcelInterop.XlAxisGroup.xlPrimary), ExcelInterop.Axis)
			If _oAxeYAxis.HasTitle = True Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TitleChart", True.ToString)
				Return True
			End If

		Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "TitleChart")
			Throw

		Catch ex As Exception

			Dim e As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TitleChart du point : " & Me.GetType.ToString, ex)
			e.ErrorNumber = enuExceptionNumber.AU4x4401_TitleChart_Error
			Trace.TraceError("Error : " & e.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TitleChart")
			Throw e


		Finally

			'VOUS DEVEZ VIDER LES VARIABLES UTILISEES
			_oAxeXAxis = Nothing
			_oAxeYAxis = Nothing

		End Try

		' No title anywhere, which is the passing outcome for Test.
		TraceHelp.FinTrace(Me.GetType.ToString, "TitleChart", False.ToString)
		Return False

	End Function

#End Region

End Class
