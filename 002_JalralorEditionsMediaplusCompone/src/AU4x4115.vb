Option Explicit On
Option Strict Off

Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Units
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base		' Fichier Commun définissant des éléments d'JALRALORPackage
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component		' Espace de nommage des outils fonctionnels communs à la solution
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component	' Espace de nommage des outils spécifiques à l'unité assignée
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

'##ModelId=48768D50028F
Friend Class AU4x4115
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

	''' <summary>
	''' Error numbers must stay inside the 2004900 to 2004999 block shown above. Each phase is an
	''' offset from PreInit, so PreInit is 2004905, Test is 2004909 and PropertyTheme is 2004911.
	''' </summary>
	Friend Enum enuExceptionNumber
#Region "Exception"
		' BaseNumber :   2004900
		' TopNumber  : 	 2004999
		AU4x4115_PreInit_Error = 2004905
		AU4x4115_Init_Error = AU4x4115_PreInit_Error + 1
		AU4x4115_InitComplete_Error = AU4x4115_PreInit_Error + 2
		AU4x4115_PreTest_Error = AU4x4115_PreInit_Error + 3
		AU4x4115_Test_Error = AU4x4115_PreInit_Error + 4
		AU4x4115_TestComplete_Error = AU4x4115_PreInit_Error + 5
		AU4x4115_PropertyTheme_Error = AU4x4115_PreInit_Error + 6
#End Region
	End Enum
	' Variables propres à l'unité:
	Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters		' Variable de récupération puis de remise en place des paramètres utilisateurs
	''' <summary>
	''' One helper serves two purposes: it turns a workbook theme into a comparable array, and it
	''' compares themes in Test.
	''' </summary>
	Private pioOfficeTheme As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.OfficeTheme()
	''' <summary>
	''' Starting theme snapshot, filled in InitComplete and compared in Test. It stays Nothing if no
	''' workbook was open when InitComplete ran.
	''' </summary>
	Private tPropertyThemeInit As System.Array = Nothing

#Region " Propriétés propres à l'AU "
	'------------------------------------------------------------------------
	' Procedure 	: Guid
	' Descriptif	: Guid de la classe
	' Prerequis 	: 
	'------------------------------------------------------------------------
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

	Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
		Get
			' CType fails with an invalid cast if the base class holds a paths object of another
			' type.
			Paths = CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
		End Get
		Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
			pioPaths = Value
		End Set
	End Property
#End Region

#Region " Procédure d'initialisation, phase par phase "

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''      Fonction permettant de faire du pré initialisation
	''' </summary>
	''' <returns>
	''' </returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	'##ModelId=4879F3B60119
	Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
#End If

		' Every phase follows the same pattern. Any non-OK ready state returns at once. Already
		' wrapped errors are rethrown unchanged, and any other error is wrapped with this phase's
		' number.
		Try
			Dim oCurrentReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

			' Vérification que l'application sélectionnée correspond à l'unité assignée
			oCurrentReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' Returning early here also skips SaveParamUser, so pioUserParameters is not set for
			' this run.
			If oCurrentReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
				Return oCurrentReadyState
			End If

			' Travaux communs aux apprentissages d'Office Ent :
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

			' Sauvegarde des paramètres utilisateurs et modifications pour passage automatique en VBA des macros
			' @Specific : 
			pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If

			' Rethrowing with Throw keeps the stack trace and avoids wrapping an already wrapped
			' error a second time.
			Throw

		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_PreInit_Error
			Trace.TraceError("Error : " + oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
			Throw oGEX

		End Try
#If TRACE Then
		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If

		' The base PreInit is reached only when every check above returned OK.
		Return MyBase.PreInit()
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''      Procedure permettant de faire de l'initialisation  
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	'##ModelId=4879F4310317
	Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oFileinfs As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
		Dim oFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
		Dim oWorkbooks As Microsoft.Office.Interop.Excel.Workbook = Nothing

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
#End If

		Try
			' Traitement passage fichier Source dans le dossier Exercice (le travail de l'utilisataur ne portera que sur ce fichier Exercice et non sur le fichiers Source
			oFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
			oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
			oFoldersInfos.DestinationFolder = Me.Paths(Resources)
			' The destination name key is reused in PreTest to find and check the same workbook.
			' Renaming it here alone would make PreTest look for a file that was never copied.
			oFileinfs = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			oFoldersInfos.FileInfosList.Add(oFileinfs)

			' The copy must finish before Open below, because the learner works on the copy in the
			' destination folder and never on the source file.
			Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

			' @Specific >
			' Traitement >
			' Ouverture des fichiers Source ou Exercices
			oWorkbooks = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
			' Ouvre dans le classeur un classeur activé
			oWorkbooks.Activate()

			' Dans Excel, Masque de l'affichage des commentaires et pas d'affichage de l'ID de l'utilisateur dans la cellule quand il y a un commentaire
			My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

			' Dans Excel, Affichage du document en mode agrandi.
			If oWorkbooks IsNot Nothing Then
				' ActiveWindow is the window of the workbook activated just above, so this
				' maximises the exercise copy.
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
			End If

			' Travaux finaux de préparation à l'exercice commun à l'ensemble des apprentissages d'Office et de PAO : 
			My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

			' @Specific <

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End If

			Throw

		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_Init_Error
			Trace.TraceError("Error : " & oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End If

			Throw oGEX
		Finally
			' Only the local reference is dropped. The workbook stays open for the learner.
			oWorkbooks = Nothing

			oFileinfs = Nothing
			oFoldersInfos = Nothing
		End Try
#If TRACE Then
		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End If

		Return MyBase.Init()

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''      Fonction permettant de déclencher des actions lorsque la fenêtre de l'application est prête (automation/activex)
	''' </summary>
	''' <returns>
	''' 	
	''' </returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	'##ModelId=4879F4950109
	Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
#End If

		Try

			' With no workbook open, ActiveWorkbook would be Nothing, so both the save and the
			' theme snapshot are skipped.
			If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
				' The save runs before the snapshot, so the snapshot describes the saved exercise
				' copy.
				My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

				'@specific
				tPropertyThemeInit = pioOfficeTheme(My.Component.ApplicationManager.Application.ActiveWorkbook.Theme)
			End If

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If

			Throw

		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_InitComplete_Error
			Trace.TraceError("Error : " & oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If

			Throw oGEX
		End Try
#If TRACE Then
		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If

		Return MyBase.InitComplete()
	End Function

#End Region

#Region " Procédures de test, phase par phase "

	''' <summary>
	''' Effectue un pré traitement des tâches communes
	''' </summary>
	''' <remarks></remarks>
	'##ModelId=487A1E26006C
	Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		Dim oWorkbooks As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
#End If
		Try

			' Travaux communs aux apprentissages d'Office Ent :
			oReadyState = My.Component.PreTest.CommonTasks(Resources)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Focus sur l'application en cours de test
			My.Component.ApplicationManager.Activate()

			' Vérification que l'éditeur de VBE est à l'état fermé
			oReadyState = My.Component.PreTest.IsInEditMode(Resources)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' @Specific > 
			' Récupération de l'objet Workbooks de la classe Parent
			oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbooks, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Vérification de l'affichage du Workbook
			oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Vérification Workbook actif
			oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbooks)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Vérification du nombre de features et de la protection de la présentation 
			oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbooks)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Vérification des du nom de chaque feature
			oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbooks, 0)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Vérification des commentaires au niveau de la cellule D11 du premier 
			oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbooks, 1, "D11")
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' Vérification des commentaires au niveau de la cellule D11 du deuxussieme
			oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbooks, 2, "D11")
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
				Return oReadyState
			End If

			' @Specific <

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If

			Throw

		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_PreTest_Error
			Trace.TraceError("Error : " & oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If

			Throw oGEX

		Finally
			oWorkbooks = Nothing

		End Try
#If TRACE Then
		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If

		Return MyBase.PreTest()

	End Function

	''' <summary>
	''' Evaluation que les services correspondent et positionnent le bon résultat
	''' </summary>
	''' <remarks></remarks>
	'##ModelId=487E6DF901D5
	Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oWorkbooks As Microsoft.Office.Interop.Excel.Workbook = Nothing
		Dim tempArray As System.Array = Nothing

		' A new Result is created before anything can fail, so the caller never keeps a result
		' from an earlier attempt.
		result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
#End If
		Try

			' The active workbook is used rather than a path lookup. This relies on PreTest having
			' confirmed that the exercise workbook is active.
			oWorkbooks = My.Component.ApplicationManager.Application.ActiveWorkbook

			' The array is built the same way as the snapshot taken in InitComplete, so the two
			' can be compared element by element.
			tempArray = pioOfficeTheme(oWorkbooks.Theme)

			' @Specific > 

			' Test si la modification du thème a bien été effectuée par l'utilisateur :
			If pioOfficeTheme.isEqualArrayPropertiesTheme(tPropertyThemeInit, tempArray) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
#End If
				Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

			ElseIf Not pioOfficeTheme.isMedianTheme(oWorkbooks.Theme) Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_B")
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
#End If
				Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
			End If

			' Full marks only when the theme differs from the start and is the expected one. This
			' path then falls through to the common OK return.
			result.Score = 100
			result.Message = Resources.HtmlWellDone

			' @Specific < 

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
#End If

			Throw

		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_Test_Error
			Trace.TraceError("Error : " & oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")
#End If

			Throw oGEX

		Finally
			oWorkbooks = Nothing

		End Try
#If TRACE Then
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
#End If
		' Every path without an exception returns OK. Pass or fail is carried only by result.Score
		' and result.Message.
		Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

	End Function

	''' <summary>
	''' Ferme tous les fichiers et remet les paramètres utilisateurs enregistrés
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	'##ModelId=487A471F0297
	Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
#End If

		Try
			Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
			' Travaux communs aux apprentissages d'Office Ent :
			oReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
				' Only RecoveryKO triggers the attempt to close everything. If that attempt also
				' fails, its state is returned in place of the original one. Other non-OK states
				' return without closing any file.
				If oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					' En cas de KO du TestComplete sur les travaux communs, tentative de fermeture de tous les fichiers des dossiers JALRALOR : 
					Dim oCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
					oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
					If oCloseReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
						Return oCloseReadyState
					End If
				End If
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
				Return oReadyState

			End If

			' The VBA editor check from PreTest is repeated here, so files are closed only when
			' the editor is shut.
			oReadyState = My.Component.PreTest.IsInEditMode(Resources)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
				Return oReadyState
			End If

			' @Specific 
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' Fermeture du AutoOpen s'il n'a pas été lancé avec les fichiers de l'utilisateur
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
				Return oReadyState
			End If

			' Réaffectation des paramètres utilisateurs ou des paramètres par défaut sauegardés en Prétest
			My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

			' Appel à la fonction CloseAllExerciceFiles propre à l'unité assignée
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
			If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
#If TRACE Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
				Return oReadyState
			End If

			' @Specific 

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If

			Throw

		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_TestComplete_Error
			Trace.TraceError("Error : " & oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
			Throw oGEX
		End Try
#If TRACE Then
		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If

		Return MyBase.TestComplete()
	End Function
#End Region

	'------------------------------------------------------------------------
	' Fonction	: PropertyTheme
	' Objet		:Récupère un tableaux des propriete du thème du classeur
	' Paramètre	: Thèmes du classeur
	' Retour	:System.array tab
	' Prérequis : 
	'------------------------------------------------------------------------
	Private Function PropertyTheme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As System.Array

		Dim iThemeColorSchemeIndex As Microsoft.Office.Core.MsoThemeColorSchemeIndex
		Dim iFonteIndex As Microsoft.Office.Core.MsoFontLanguageIndex
		' A VB bound of 12 gives 13 slots (0 to 12). Only 0 to 11 are filled, so slot 12 stays
		' Nothing. Likewise tMajor and tMinor have 4 slots, and slot 3 stays Nothing.
		Dim tProperty(12) As String
		Dim tMajor(3) As String
		Dim tMinor(3) As String
		Dim tArray As System.Array

#If TRACE Then
		TraceHelp.DebutTrace(Me.GetType.ToString, "PropertyTheme")
#End If

		Try
			' The enum-typed counters are used as plain integers, which Option Strict Off allows.
			For iThemeColorSchemeIndex = 0 To 11
				' Office theme collections are 1-based, hence the +1. Element 0 holds scheme
				' colour 1, and element 11 holds colour 12.
				tProperty(iThemeColorSchemeIndex) = oTheme.ThemeColorScheme.Colors(iThemeColorSchemeIndex + 1).RGB.ToString()
			Next

			For iFonteIndex = 0 To 2
				tMajor(iFonteIndex) = oTheme.ThemeFontScheme.MajorFont.Item(iFonteIndex + 1).Name
			Next

			For iFonteIndex = 0 To 2
				tMinor(iFonteIndex) = oTheme.ThemeFontScheme.MinorFont.Item(iFonteIndex + 1).Name
			Next

			' Each slot holds a String array, so the array is typed Object rather than String.
			tArray = Array.CreateInstance(GetType(Object), 3)

			tArray.SetValue(CObj(tProperty), 0)
			tArray.SetValue(CObj(tMajor), 1)
			tArray.SetValue(CObj(tMinor), 2)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme", "tArray")
#End If
			Return tArray

		Catch oEX As WindowsApplicationException
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
#End If

			Throw
		Catch oEX As Exception
			Dim oGEX As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction PropertyTheme de la classe : " + Me.GetType.ToString, oEX)
			oGEX.ErrorNumber = enuExceptionNumber.AU4x4115_PropertyTheme_Error
			Trace.TraceError("Error : " + oGEX.ToString)
#If TRACE Then
			TraceHelp.FinTrace(Me.GetType.ToString, "PropertyTheme")
#End If
			Throw oGEX
		End Try

	End Function

End Class
