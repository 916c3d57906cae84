' Grades one spreadsheet exercise about formatting several series in a clustered column chart,
' through the lifecycle methods of an assigned-unit manager. PreInit checks the application and
' saves user settings, and Init copies the exercise workbook into a working folder and opens it.
' PreTest runs a chain of guards on that workbook, ending with this class's own check on series 2.
' Test then scores the chart, and TestComplete closes the files and restores the settings that
' PreInit saved. The saved user parameters and the Paths object are the state shared across these
' phases.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' -----------------------------------------------------------------------------
''' Project	 : Assigned_Units
''' Class	 : AU4x4405
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Classe d'unité assignée (AssignedUnit) pour le point "Mise en forme de plusieurs séries dans un graphique croisé"
''' </summary>
''' -----------------------------------------------------------------------------
Class AU4x4405
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Stockage des valeurs Utilisateurs "
	''' <summary>
	''' Filled by PreInit and handed back to RestoreParamUser in TestComplete, so both phases must
	''' run on the same instance. If PreInit returns early or throws before the save, this stays
	''' Nothing.
	''' </summary>
	Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
#End Region


#Region " Property GUID "

	''' -----------------------------------------------------------------------------
	''' <summary>GUID de l'unité assignée.</summary>
	''' -----------------------------------------------------------------------------
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

#End Region

#Region " Méthodes "

#Region " Property Paths "

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Chemin de sélection du fichier
	''' </summary>
	''' -----------------------------------------------------------------------------
	Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
		Get
			' Shadows the base Paths member and is backed by pioPaths. Indexing it with Resources
			' yields the working folder used by Init, PreTest and TestComplete.
			Return pioPaths
		End Get
		Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
			pioPaths = Value
		End Set
	End Property
#End Region

#Region " PreInit "

	''' <summary>
	''' Each exit path, including every catch, calls FinTrace so it pairs with the DebutTrace above
	''' it. A WindowsApplicationException is rethrown unchanged, and any other exception is wrapped
	''' with this phase's number from enuExceptionNumber.
	''' </summary>
	Public Overrides Function PreInit() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

		Try


			'------------------------------------------------------------------------------------
			' Vérifie si la version de Main App est OK (dernière version par rapport à l'installation actuelle)
			'------------------------------------------------------------------------------------
			Dim pioReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' A failed version check returns its own ReadyState at once. The common tasks and the
			' saving of user parameters are then skipped, so pioUserParameters is left unset.
			If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
				Return pioReadyState
			End If


			'------------------------------------------------------------------------------------
			' Appel de la premiere partie commune
			'------------------------------------------------------------------------------------
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)


			'------------------------------------------------------------------------------------
			' Sauvegarde des paramètres utilisateur modifiés par Jalralor.Editions
			'------------------------------------------------------------------------------------
			pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw

		Catch ex As Exception
			' The original exception is kept as the inner exception, so the real cause appears in
			' the traced ToString output.
			Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_PreInit_Error
			Trace.TraceError("Error : " & pioNewEx.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
			Throw pioNewEx
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

		' After its own work succeeds, the method still returns the base class's PreInit result
		' rather than a fixed Ok.
		Return MyBase.PreInit
	End Function
#End Region

#Region " Init "

	''' <summary>
	''' Copies the exercise file from the source folder into the working folder and opens the copy.
	''' The source file itself is never opened for editing.
	''' </summary>
	Public Overrides Function Init() As ReadyState

		Dim oFileInfos As FileInfos
		Dim oFolderInfos As FolderInfos
		Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

		Try
			'------------------------------------------------------------------------------------
			' COPIES & OUVERTURES DES FICHIERS DANS L'APPLICATION
			'------------------------------------------------------------------------------------
			'Création des dossiers contenant les fichiers sources (templates et corriges du chapitre)


			oFolderInfos = New FolderInfos

			'On définit ici le dossier source
			oFolderInfos.SourceFolder = Paths.SourceFilePath
			' The destination is the same folder that PreTest and TestComplete later derive from
			' Paths(Resources), so the opened copy and the checked copy match.
			oFolderInfos.DestinationFolder = Paths(Resources)

			'On complète la liste des fichiers à copier 
			oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			' Only one file pair is queued. Its destination name is the "File_DestinationName_1"
			' resource, which PreTest also uses to find the workbook again.
			oFolderInfos.FileInfosList.Add(oFileInfos)

			'------------------------------------------------------------------------------------
			' Appel de la méthode pour copier le dossier
			'------------------------------------------------------------------------------------
			FileSystem.FileCopy(oFolderInfos)

			' The path is built from the destination folder plus the destination name, then made
			' absolute with GetFullPath before it is passed to Excel.
			oWorkbook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

			oWorkbook.Activate()

			' Ne pas afficher les commentaires
			ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

			If Not (oWorkbook Is Nothing) Then
				ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
			End If

			' Appel de la dernière partie commune
			My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw


		Catch ex As Exception
			Dim pioNewEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_Init_Error
			Trace.TraceError("Error : " & pioNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
			Throw pioNewEx

		Finally
			' The Finally block drops the local references on every path, including after an
			' exception, so no Excel object is kept by this method.
			oWorkbook = Nothing
			oFileInfos = Nothing
			oFolderInfos = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

		Return MyBase.Init()
	End Function

#End Region

#Region " InitComplete "

	''' <summary>
	''' Saves the active workbook so the state set up by Init, such as hidden comment indicators, is
	''' written to the working copy.
	''' </summary>
	Public Overrides Function InitComplete() As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

		Try
			' This guard matters because ActiveWorkbook has nothing to return when no workbook is
			' open.
			If ApplicationManager.Application.Workbooks.Count > 0 Then
				ApplicationManager.Application.ActiveWorkbook.Save()
			End If


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw

		Catch ex As Exception
			Dim pioNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_InitComplete_Error
			Trace.TraceError("Error : " & pioNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
			Throw pioNewEx
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

		Return MyBase.InitComplete
	End Function

#End Region

#Region " PreTest "

	''' <summary>
	''' Runs the guards in a fixed order, and the first result that is not Ok goes straight back to
	''' the caller, so later checks never run. Test depends on what these guards establish: sheet 1
	''' holds a chart, the chart's series count passes SeriesNb4OK, and Serie2OK has found two
	''' values in series 2.
	''' </summary>
	Public Overrides Function PreTest() As ReadyState

		Dim oResultatLecture As ReadyState
		Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

		Try
			oResultatLecture = My.Component.PreTest.CommonTasks(Resources)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			ApplicationManager.Activate()

			oResultatLecture = My.Component.PreTest.IsInEditMode(Resources)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			' The workbook is located by the same combined path that Init opened. The later checks
			' pass the oWorkbook variable on after this call.
			oResultatLecture = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			oResultatLecture = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			oResultatLecture = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If


			oResultatLecture = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			oResultatLecture = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			' Checks the comment on sheet 1 at cell I9. Init only hid the comment indicators, so
			' the comment itself is still in the workbook.
			oResultatLecture = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "I9")
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			oResultatLecture = My.Component.PreTest.IsChartOK(Resources, oWorkbook, 1)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			'Nombre de séries du graphique
			oResultatLecture = My.Component.PreTest.SeriesNb4OK(Resources, oWorkbook, 1)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

			'Série 2 présente
			oResultatLecture = Serie2OK(Resources, oWorkbook, 1)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return oResultatLecture
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw

		Catch ex As Exception
			Dim pioNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_PreTest_Error
			Trace.TraceError("Error : " & pioNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw pioNewEx

		Finally
			oWorkbook = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

		Return MyBase.PreTest
	End Function

#End Region

#Region " Test "

	''' <summary>
	''' Every grading outcome returns ReadyState Ok, and the grade travels only in result.Score and
	''' result.Message. An exception is the only way this method signals failure.
	''' </summary>
	Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

		Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
		Dim oChartsObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
		Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing
		Dim oSerie As Microsoft.Office.Interop.Excel.Series = Nothing
		Dim oPoints As Microsoft.Office.Interop.Excel.Points = Nothing

		' The ByRef result is replaced with a fresh instance on every call, so nothing from an
		' earlier attempt remains.
		result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

		' Reads whichever workbook is active. PreTest's IsWorkBookActive check is what makes this
		' the exercise workbook.
		oWorkbook = ApplicationManager.Application.ActiveWorkbook

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

		Try


			'Vérifier si le graphique n'a pas été modifié car le résultat de la méthode Points.Item(2).Format.Fill.BackColor.RGB aura pour effet de changer le type de graphique en Barre Empilé(Cette méthode aurait du générer une erreur)
			oWorksheet = oWorkbook.Sheets(1)
			oChartsObjects = oWorksheet.ChartObjects
			oChart = oChartsObjects.Item(1).Chart
			' The chart type is checked first, so a chart that is not clustered columns gets
			' response C whatever its series look like.
			If oChart.ChartType <> Microsoft.Office.Interop.Excel.XlChartType.xlColumnClustered Then
				'Pas le bon type de graphique
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			oSerie = oChart.SeriesCollection(2)
			' Compares the fill of the whole of series 2 with a fixed expected value. If it
			' differs, the points are inspected to choose between responses B and A.
			If oSerie.Format.Fill.BackColor.RGB <> 3619790 Then

				oPoints = oSerie.Points
				' Example: the series fill differs, but point 2 alone has the expected value,
				' which gives response B with score 0. If neither point 1 nor point 2 matches, the
				' result is response A. Or evaluates both sides, so both points are always read.
				If (oPoints.Item(1).Format.Fill.BackColor.RGB = 3619790) Or (oPoints.Item(2).Format.Fill.BackColor.RGB = 3619790) Then
					'Bordure peut-être correcte
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_B")
					TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				Else
					'Erreur
					result.Score = 0
					result.Message = Resources.GetStringValue("Html_Response_A")
					TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
					Return New ReadyState(ReadyState.EnuReadyState.Ok)
				End If

			ElseIf CInt(oSerie.Border.ColorIndex) <> 18 Then
				'La couleur a été modifiée ou le format est Auto mais la largeur de la bordure a été modifiée. On voit cette erreur si l'utilisateur a essayé de faire une erreur sur ses séries 
				result.Score = 0
				' Reached only when the series fill matches but the border ColorIndex is not 18.
				' That case also scores 0 with response A.
				result.Message = Resources.GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
				Return New ReadyState(ReadyState.EnuReadyState.Ok)
			End If

			' Full marks need all of the following: a clustered column chart, the expected fill on
			' series 2, and border ColorIndex 18.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw

		Catch ex As Exception
			Dim pioNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_Test_Error
			Trace.TraceError("Error : " & pioNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw pioNewEx

		Finally
			oWorkbook = Nothing
			oWorksheet = Nothing
			oChartsObjects = Nothing
			oChart = Nothing
			oSerie = Nothing
			oPoints = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

		Return New ReadyState(ReadyState.EnuReadyState.Ok)

	End Function

#End Region

#Region " TestComplete "

	''' <summary>
	''' Closes the working files and returns control. RestoreParamUser receives pioUserParameters,
	''' which PreInit saved.
	''' </summary>
	Public Overrides Function TestComplete() As ReadyState

		Dim oResultatLecture As ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

		Try
			'Proposer dans un premier temps de faire les corrections 
			oResultatLecture = My.Component.TestComplete.CommonTasks(Resources)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' A None state from CommonTasks still triggers the folder cleanup before
				' returning. If the cleanup itself is not Ok, its result replaces the CommonTasks
				' result.
				If oResultatLecture.ReadyState = ReadyState.EnuReadyState.None Then
					'S'il n'y a plus de fichiers ouverts alors on ferme le classeur de l'exercice
					'a partir de cette ligne il va y avoir du nettoyage des fichiers jalralor, ceci devra être fait juste avant de rendre la main à un nouvel utilisateur
					Dim oResultatFermeture As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
					If oResultatFermeture.ReadyState <> ReadyState.EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
						Return oResultatFermeture
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				' Any other state that is not Ok returns without closing files or restoring
				' parameters.
				Return oResultatLecture
			End If

			oResultatLecture = My.Component.PreTest.IsInEditMode(Resources)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return oResultatLecture
			End If

			'On sauvegarde tous les documents et on les supprimes du conteneur office
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			'Fermeture de tous les fichiers restants dans le conteneur office (ex. fermeture de la page html lancée depuis Word)
			oResultatLecture = My.Component.TestComplete.CloseOtherFiles(Resources)
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return oResultatLecture
			End If

			'Restitution des paramètres utilisateur d'Jalralor.Editions
			My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

			'S'il n'y a plus de fichiers ouverts alors on ferme le classeur de l'exercice
			'a partir de cette ligne alors le classeur est fermé et donc il va y avoir du nettoyage des fichiers jalralor, ceci devra être fait juste avant de rendre la main à un nouvel utilisateur
			oResultatLecture = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
			' This final cleanup runs after the user parameters are restored, so the restore
			' happens while the exercise folders are still being processed.
			If oResultatLecture.ReadyState <> ReadyState.EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
				Return oResultatLecture
			End If

		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw

		Catch ex As Exception
			Dim pioNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_TestComplete_Error
			Trace.TraceError("Error : " & pioNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
			Throw pioNewEx
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

		Return MyBase.TestComplete
	End Function

#End Region

#Region " Séries "

	''' <summary>
	''' Checks that series 2 of the first chart on sheet NumSheet has two values and that neither is
	''' zero. Every failure returns ShowDialogAndStartAgain with the same warning message, so the
	''' user is asked to retry rather than being graded.
	''' </summary>
	Private Function Serie2OK(ByVal oResources As ResourceManager, ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook, ByVal NumSheet As Integer) As ReadyState

		Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
		Dim oChartsObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
		Dim oChart As Microsoft.Office.Interop.Excel.Chart = Nothing
		Dim oSerie As Microsoft.Office.Interop.Excel.Series = Nothing
		Dim oMsgBoxContent As New Forms.MessageBoxContent
		Dim sScale As String = ""
		Dim sPosition As String = ""

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Serie2OK")

		Try
			'Vérifier si le graphique n'a pas été modifié car le résultat de la méthode Values aura pour effet de changer le type de graphique en Barre Empilé(Cette méthode aurait du générer une erreur)
			oWorksheet = oWorkbook.Sheets(NumSheet)
			oChartsObjects = oWorksheet.ChartObjects
			oChart = oChartsObjects.Item(1).Chart
			oSerie = oChart.SeriesCollection(2)

			' Excel returns Values as an array with a lower bound of 1, so an upper bound of 2
			' means exactly two values. Any other count fails at once.
			If UBound(oSerie.Values) <> 2 Then
				'La série de chiffre n'a pas été modifiée
				With oMsgBoxContent
					.Message = oResources.GetStringValue("General_Message_D")
					.Title = oResources.GetStringValue("MessageBox_Title_Warning")
					.Buttons = Windows.Forms.MessageBoxButtons.OK
					.Icon = Windows.Forms.MessageBoxIcon.Exclamation
				End With
				TraceHelp.FinTrace(Me.GetType.ToString(), "Serie2OK", "ShowDialogAndStartAgain")
				Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBoxContent)
			Else
				Try
					'On vérifie si la série de chiffre est complete
					sScale = oSerie.Values.GetValue(1).ToString
					' Reading the values can throw, for example when an entry is empty and
					' ToString is called on Nothing. The inner Catch turns that into the same
					' retry dialog instead of an error.
					sPosition = oSerie.Values.GetValue(2).ToString
				Catch
					With oMsgBoxContent
						.Message = oResources.GetStringValue("General_Message_D")
						.Title = oResources.GetStringValue("MessageBox_Title_Warning")
						.Buttons = Windows.Forms.MessageBoxButtons.OK
						.Icon = Windows.Forms.MessageBoxIcon.Exclamation
					End With
					TraceHelp.FinTrace(Me.GetType.ToString(), "Serie2OK", "ShowDialogAndStartAgain")
					Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBoxContent)
				End Try
				' Example: values 5 and 0 give CInt(sPosition) = 0, which fails. A value that is
				' not numeric makes CInt throw outside the inner Try, and the outer Catch wraps
				' that with the Serie2OK error number. Or evaluates both conversions.
				If CInt(sScale) = 0 Or CInt(sPosition) = 0 Then
					'la série a été modifiée
					With oMsgBoxContent
						.Message = oResources.GetStringValue("General_Message_D")
						.Title = oResources.GetStringValue("MessageBox_Title_Warning")
						.Buttons = Windows.Forms.MessageBoxButtons.OK
						.Icon = Windows.Forms.MessageBoxIcon.Exclamation
					End With
					TraceHelp.FinTrace(Me.GetType.ToString(), "Serie2OK", "ShowDialogAndStartAgain")
					Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgBoxContent)
				End If
			End If


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "Serie2OK")
			Throw

		Catch ex As Exception
			Dim pioNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la série 2 du graphique dans le point : " & Me.GetType.ToString(), ex)
			pioNewEx.ErrorNumber = enuExceptionNumber.AU4x4405_Serie2OK_Error
			Trace.TraceError("Error : " & pioNewEx.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString(), "Serie2OK")
			Throw pioNewEx

		Finally
			oWorksheet = Nothing
			oChartsObjects = Nothing
			oChart = Nothing
			oSerie = Nothing
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "Serie2OK", "Ok")

		' Ok is returned only after both values have been read and found to be non-zero.
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

#End Region


#End Region


	''' <summary>
	''' Gives each lifecycle phase and the series check its own error code, seven consecutive values
	''' in all. The catch blocks store these in ErrorNumber, so a traced error shows which phase
	''' failed.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU4x4405_PreInit_Error = 2005235
		AU4x4405_Init_Error = 2005236
		AU4x4405_InitComplete_Error = 2005237
		AU4x4405_PreTest_Error = 2005238
		AU4x4405_Test_Error = 2005239
		AU4x4405_TestComplete_Error = 2005240
		AU4x4405_Serie2OK_Error = 2005241
	End Enum
End Class
