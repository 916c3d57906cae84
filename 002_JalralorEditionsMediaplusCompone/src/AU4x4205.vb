Imports Jalralor.Editions.Common.Exceptions
Imports Component = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports XlInterop = Microsoft.Office.Interop.Excel


''' <summary>
''' Each phase below rethrows a WindowsApplicationException unchanged and wraps any other
''' exception with its own enuExceptionNumber code. Each phase closes its trace on every exit
''' path.
''' </summary>
Friend Class AU4x4205
	Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Variables privées"
	''' <summary>
	''' PreInit fills this and TestComplete hands it back to RestoreParamUser. It stays Nothing
	''' when PreInit returns early because the application is not valid.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Méthodes/propriétés propriétés"
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	''' <summary>
	''' Shadows hides the base member of the same name, so code holding a base-class reference
	''' does not go through this property.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(ByVal Value As Component.Paths)
			Me.pioPaths = Value
		End Set
	End Property
#End Region

#Region "Méthodes héritées"

#Region "PreInit"

	''' <summary>
	''' Réalise les opérations de pré-initialisation
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
		Try

			'Controle si l'application est valide
			Dim enuAssignedUnitReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			' A non-Ok state is returned as it is, so CommonTasks and SaveParamUser do not run
			' in that case.
			If enuAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
				Return enuAssignedUnitReadyState
			End If

			'Effectue les taches communes
			My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

			'Sauvegarde les paramètres utilisateurs
			pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_PreInit_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
			Throw objJalralorWindowsApplicationException
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
		' The base result is returned only after every step above has passed.
		Return MyBase.PreInit()
	End Function

#End Region

#Region "Init"

	''' <summary>
	''' Réalise les opérations d'initialisation relatives à l'unité
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim obj As XlInterop.Workbook = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
		Try
			objFolderInfos = New Client.Plugin.Base.Component.FolderInfos

			'Récupère les chemins des dossiers sources et cible
			objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			' PreTest and TestComplete resolve this folder again through
			' Me.Paths(Me.Resources), so the copy and the later lookups must agree on it.
			objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

			' Définit la source et la destination du fichier a déplacer
			objFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), (CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1")))
			' The File_DestinationName_1 key is read again to open the copy here, and to find
			' it in PreTest and IsWorkBookHide. A different value in any of these places
			' breaks the lookup.
			objFolderInfos.FileInfosList.Add(objFileInfos)

			' Copie le fichier dans le dossier frame de travail de l'utilisateur
			Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

			'Ouverture du classeur
			obj = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

			'Active le classeur
			obj.Activate()

			' Masque les indicateurs de commentaires
			My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlInterop.XlCommentDisplayMode.xlNoIndicator

			' On essai de Maximisé la fenetre
			If Not obj Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlInterop.XlWindowState.xlMaximized

			'Effectue les taches finales
			My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(CType(Me.Paths, Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, Me.Resources.JalralorExerciseFolder)))


		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_Init_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
			Throw objJalralorWindowsApplicationException
		Finally
			'Libère les ressources utilisées par la méthode
			obj = Nothing
			objFileInfos = Nothing
			objFolderInfos = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
		Return MyBase.Init()
	End Function

#End Region

#Region "InitComplete"

	''' <summary>
	''' Réalise les opérations supplémentaires d'initialisation relatives à l'unité
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objSheet As XlInterop.Worksheet = Nothing
		Dim objRange As XlInterop.Range = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
		Try
			' on vérifi qu'il y a au moins 1 classeur ouvert
			If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
				'Création d'un nom
				objSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), XlInterop.Worksheet)
				objRange = objSheet.Range("G9:G10")
				' The name JALRALOR points at G9:G10 on the first sheet, and checkRangeName
				' examines only this exact name. The third argument False creates it as not
				' visible.
				My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", objRange, False)

				''Ajout d'un espace dans les cellules G9 G10 pour forcer le reevaluation du moteur de calcul d'excel
				objRange = objSheet.Range("G9")
				' The R1C1 text is read and written back unchanged apart from the space, so
				' relative references in a formula keep the same targets.
				objRange.FormulaR1C1 = objRange.FormulaR1C1.ToString & " "
				objRange = objSheet.Range("G10")
				objRange.FormulaR1C1 = objRange.FormulaR1C1.ToString & " "

				'Sauvegarde le classeur
				My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
			End If

		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_InitComplete_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
			Throw objJalralorWindowsApplicationException
		Finally
			objSheet = Nothing
			objRange = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
		Return MyBase.InitComplete()
	End Function

#End Region

#Region "PreTest"

	''' <summary>
	''' Réalise les pré-vérifications du test
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objJalralorAssignedUnitReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objWorkBook As XlInterop.Workbook = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
		Try
			'Effectue les taches communes
			objJalralorAssignedUnitReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
			' Every check returns on the first non-Ok state, so the order of the checks
			' decides which message the learner sees.
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			'Activation de l'application Excel
			My.Component.ApplicationManager.Activate()

			'Vérifie si on est en Edition
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If


			' Recherche le classeur 
			objJalralorAssignedUnitReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche si le classeur est caché
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, (CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1")))
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche si le classeur est actif
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkBook)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le nombre de feuille dans le classeur
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkBook)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le nom de la premiere feuille
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkBook, 0)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le commentaire E12
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, 1, "E12")
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le commentaire L11
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, 1, "L11")
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le commentaire D11
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, 2, "D11")
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le commentaire D11
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, 3, "D11")
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

			' Recherche le commentaire D11
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, 4, "D11")
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
				Return objJalralorAssignedUnitReadyState
			End If

		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_PreTest_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
			Throw objJalralorWindowsApplicationException
		Finally
			objWorkBook = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
		Return MyBase.PreTest

	End Function

#End Region

#Region "Test"
	''' <summary>
	''' Réalise les test pour la vérification de l'unité assignée
	''' </summary>
	''' <param name="result">Un double entre 0 et 100, Qui note le résultat de l'unité assignée</param>
	''' <returns>Un double entre 0 et 100, Qui note le résultat de l'unité assignée</returns>
	''' <remarks></remarks>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim obj As XlInterop.Workbook = Nothing
		Dim objSheet As XlInterop.Worksheet = Nothing

		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		' Test grades whichever workbook is active at this moment, not a workbook found by its
		' path.
		obj = My.Component.ApplicationManager.Application.ActiveWorkbook

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

		Try
			' Vérifie qu'il n'y a pas de nom de plage de B9:B10
			If checkRangeName(obj, "$B$9:$B$10", True) = True Then
				result.Score = 0
				result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Vérifie qu'il existe un nom de plage de G9:G10
			If checkRangeName(obj, "$G$9:$G$10", False) = True Then
				result.Score = 0
				result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'Vérifie le contenu des cellules
			objSheet = CType(obj.Sheets(1), XlInterop.Worksheet)
			' Range.Text is the text as displayed, so a column too narrow for its value
			' compares by what is shown, such as ####. Or evaluates all four reads even when
			' the first pair already differs.
			If objSheet.Range("G9").Text.ToString <> objSheet.Range("B9").Text.ToString Or objSheet.Range("G10").Text.ToString <> objSheet.Range("B10").Text.ToString Then
				result.Score = 0
				result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			'Vérifie le format des cellules
			If objSheet.Range("B9").NumberFormat.ToString <> "@" Or objSheet.Range("B10").NumberFormat.ToString <> "@" Then
				result.Score = 0
				result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_D")
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_Test_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
			Throw objJalralorWindowsApplicationException
		Finally
			'Libère les ressources utilisées par la méthode
			obj = Nothing
			objSheet = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

#End Region

#Region "TestComplete"

	''' <summary>
	''' Réalise les taches n'ont pas réalisé dans la methode Test
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim objJalralorAssignedUnitReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

		Try
			'Effectue les taches communes
			objJalralorAssignedUnitReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' On Warning, the files in the working and template folders are closed before
				' the warning is returned. If that close fails, its own state is returned
				' instead of the warning.
				If objJalralorAssignedUnitReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim objCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
					If objCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
						Return objCloseReadyState
					End If
				End If
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return objJalralorAssignedUnitReadyState
			End If

			'Vérifie si on est en Edition
			objJalralorAssignedUnitReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return objJalralorAssignedUnitReadyState
			End If

			'Ferme le classeur
			My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

			' ferme tout les fichiers ouverts qui ne sont dans les dossiers Frame
			objJalralorAssignedUnitReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return objJalralorAssignedUnitReadyState
			End If

			'restore le registre user
			My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

			'Ferme l'application si aucun Excel n'est ouvert
			objJalralorAssignedUnitReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
			If objJalralorAssignedUnitReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
				Return objJalralorAssignedUnitReadyState
			End If

		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_TestComplete_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
			Throw objJalralorWindowsApplicationException
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
		Return MyBase.TestComplete()
	End Function

#End Region

#End Region

#Region "Méthodes propres"

	''' <summary>
	''' retourne true si ça match
	''' </summary>
	''' <param name="oWorkbook">Classeur dans lequel il faut chercher</param>
	''' <param name="sRangeValue">Nom de la plage à chercher </param>
	''' <param name="bIncludeRange">un boolean définissant le critère d'égalité  true <a href="">Formule=</a> false <a href="">Formule Inclu</a></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function checkRangeName(ByVal oWorkbook As XlInterop.Workbook, ByVal sRangeValue As String, ByVal bIncludeRange As Boolean) As Boolean
		' Only the name JALRALOR is examined. In True mode, the function returns True when its
		' reference contains sRangeValue; in False mode, it returns True when the reference
		' does not contain it. With no such name, it returns False in both modes. For example,
		' with a RefersTo of "=Sheet1!$G$9:$G$10" and "$G$9:$G$10", True mode gives True and
		' False mode gives False.
		Dim objName As XlInterop.Name = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "checkRangeName")

		Try
			If oWorkbook.Names.Count > 0 Then
				For Each objName In oWorkbook.Names
					If objName.Name = "JALRALOR" Then
						If bIncludeRange = True Then
							' InStr returns 0 when the text is absent. RefersTo holds the
							' whole reference with "=" and the sheet name in front, so the
							' address is matched as a substring and not as the full text.
							If InStr(1, objName.RefersTo.ToString, sRangeValue) <> 0 Then
								Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName", "True")
								Return True
							End If
						Else
							If InStr(1, objName.RefersTo.ToString, sRangeValue) = 0 Then
								Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName", "True")
								Return True
							End If
						End If
					End If
				Next
			End If

		Catch objJalralorWindowsApplicationException As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName")
			Throw
		Catch objException As Exception
			Dim objJalralorWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & Me.GetType.ToString, objException)
			objJalralorWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4205_checkRangeName_Error
			Trace.TraceError("Error : " & objJalralorWindowsApplicationException.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName")
			Throw objJalralorWindowsApplicationException
		Finally
			'Libère la mémoire des objets utilisés par la méthode
			objName = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName", "False")
		Return False
	End Function

#End Region

	''' <summary>
	''' Each method has one code, set as ErrorNumber when it wraps an exception that is not a
	''' WindowsApplicationException. The values must stay distinct so that a logged error points
	''' to one method.
	''' </summary>
	Friend Enum enuExceptionNumber As Integer
		AU4x4205_PreInit_Error = 2005006
		AU4x4205_Init_Error = 2005007
		AU4x4205_InitComplete_Error = 2005008
		AU4x4205_PreTest_Error = 2005009
		AU4x4205_Test_Error = 2005010
		AU4x4205_TestComplete_Error = 2005011
		AU4x4205_checkRangeName_Error = 2005012
	End Enum

End Class
