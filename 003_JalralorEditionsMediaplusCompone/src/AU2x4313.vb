' Runs one PowerPoint exercise through the plugin's assigned-unit lifecycle. PreInit checks the
' installed application, empties the template folder and saves the user's settings. Init copies
' the exercise file into the working folder and opens it, and InitComplete tags slide 1 and saves.
' PreTest runs readiness checks on that presentation, Test scores the tagged shape's text shadow,
' and TestComplete restores settings, closes files and quits. The field pioUserParameters is
' filled in PreInit and then read by Init and TestComplete, so PreInit must run first.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports PPT = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Every override pairs DebutTrace with a FinTrace on each exit, including early returns and both
''' catch branches, so a new return path needs its own FinTrace call. A WindowsApplicationException
''' is rethrown unchanged so it keeps its ErrorNumber, while any other exception is logged and
''' wrapped.
''' </summary>
Friend Class AU2x4313
	Inherits V1.AssignedUnit.Manager


#Region "Déclaration des variables"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Variable interne pour stocker les parametres de l'application
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Dim pioUserParameters As Tools.UserParameters

#End Region

#Region "Définition des énumérations"
	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Numéros des exceptions levées par la classe
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Friend Enum enuExceptionNumber
		''' <summary>
		''' Each value becomes the ErrorNumber of the wrapper exception thrown by the matching
		''' method when an exception other than WindowsApplicationException escapes its Try block.
		''' </summary>
		AU2x1313_PreInit_Error = 2031577
		AU2x1313_Init_Error = 2031578
		AU2x1313_InitComplete_Error = 2031579
		AU2x1313_PreTest_Error = 2031580
		AU2x1313_Test_Error = 2031581
		AU2x1313_TestComplete_Error = 2031583
		AU2x1313_ShapeSameStyle_Error = 2031584
	End Enum
#End Region

#Region "Définition des propriétés"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Identifiant de l'unité
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Dim guidValue As System.Guid
			Return guidValue
		End Get
	End Property


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Cette propriété crée l'objet Paths
	''' </summary>
	''' <remarks>
	''' noter le mot Shadows devant le nom de la propriété qui permet de la réecrire
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Protected Shadows Property Paths() As Component.Paths
		Get
			' Shadows hides any base member named Paths, so Me.Paths in this class resolves here.
			' Reads and writes go straight to pioPaths with no check, and a Nothing value would
			' make the Paths(Resources), FullTemplatePath and SourceFilePath calls below throw.
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property


#End Region

#Region "Implémentations des méthodes"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Phase de pré-initialisation
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function PreInit() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try

			'Vérifier si la version de l'application est correcte
			Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
			' Each readiness check returns a ReadyState, and any state other than Ok goes straight
			' back to the caller. As a result, the template folder is emptied only after the
			' installed application has passed this check.
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If

			'Si la version est correcte, le dossier Template est vidé
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

			'Si une boîte de dialogue est ouverte, la fermer
			oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
			' A non-Ok state here returns after the template folder was emptied but before
			' CommonTasks and the settings snapshot, so pioUserParameters is not refreshed in that
			' case.
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return oReadyState
			End If

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			' Snapshot of the user's application settings. Init passes it to SaveParamPresentation
			' and FinalTasks, and TestComplete passes it to both restore calls.
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

			' Throw with no operand rethrows the same exception object, so a lower-level
			' ErrorNumber is not replaced by PreInit_Error.
			Throw

		Catch ex As Exception

			Dim wiexPreInitError As WindowsApplicationException
			' Any other exception becomes the InnerException of a new wrapper, which is logged
			' through Trace.TraceError and rethrown. Exceptions leaving the Try block therefore
			' reach callers as WindowsApplicationException.
			wiexPreInitError = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
			wiexPreInitError.ErrorNumber = enuExceptionNumber.AU2x1313_PreInit_Error
			Trace.TraceError("Error : " + wiexPreInitError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

			Throw wiexPreInitError

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when every check returned Ok. The returned state comes from the base
		' PreInit, not from oReadyState.
		Return MyBase.PreInit
	End Function


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Initialisation
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function Init() As AssignedUnit.ReadyState

		Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim oFolderInfos2 As Client.Plugin.Base.Component.FolderInfos
		Dim objPPTPresentation As PPT.Presentation = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try

			oFolderInfos = New Client.Plugin.Base.Component.FolderInfos

			' The copy goes from the source folder to the per-resource working folder.
			' DestinationFolder is reused below to build the absolute path given to
			' Presentations.Open.
			oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
			oFolderInfos.DestinationFolder = Me.Paths(Resources)

			' One FileInfos entry pairs the source name with a destination name, both read from
			' resources. PreTest rebuilds the same destination path from File_DestinationName_1 to
			' find this presentation again.
			oFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
			oFolderInfos.FileInfosList.Add(oFileInfos)

			Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

			' Activate runs before Open. The window maximized below is taken from ActiveWindow,
			' not from the returned presentation.
			CType(My.Component.ApplicationManager.Application, PPT._Application).Activate()

			' After the path, the Open arguments are ReadOnly = false, Untitled = false and
			' WithWindow = true, so the copy opens editable, under its own file name and in a
			' visible window. GetFullPath turns the combined folder and name into an absolute
			' path.
			objPPTPresentation = CType(My.Component.ApplicationManager.Application, PPT._Application).Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

			' The window is maximized only when Open returned a presentation. The settings save
			' and final tasks below run either way.
			If Not (objPPTPresentation Is Nothing) Then
				CType(My.Component.ApplicationManager.Application, PPT._Application).ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
			End If

			' Receives the pioUserParameters object created by PreInit. TestComplete later passes
			' that same object to RestoreParamPresentation.
			My.Component.Init.SaveParamPresentation(pioUserParameters)

			My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "Init")

			Throw

		Catch ex As Exception

			Dim wiexInitError As WindowsApplicationException
			wiexInitError = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
			wiexInitError.ErrorNumber = enuExceptionNumber.AU2x1313_Init_Error
			Trace.TraceError("Error : " + wiexInitError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Init")

			Throw wiexInitError

		Finally

			' Only local references are cleared here. The opened presentation stays open in
			' PowerPoint until TestComplete closes the working file.
			oFolderInfos = Nothing
			oFileInfos = Nothing
			oFolderInfos2 = Nothing
			objPPTPresentation = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		' The base Init supplies the returned state once copying, opening and the final tasks have
		' all completed without an exception.
		Return MyBase.Init
	End Function


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Finalisation de l'initialisation
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function InitComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		' When no presentation is open, the whole block is skipped and the base InitComplete
		' result is returned without error or save.
		Try

			' Récupérer le nombre de présentations ouvertes
			If CType(My.Component.ApplicationManager.Application, PPT._Application).Presentations.Count > 0 Then

				'-----------------------------------------------------------------------
				' Activer la première fenêtre
				' Activer la première diapositive en affichage normal
				' Mettre un tag sur chaque élément
				' sauvegarder la présentation
				'-----------------------------------------------------------------------

				'Activer la première fenêtre
				'Mettre un tag sur chaque élément
				My.Component.InitComplete.CommonTasks(CType(My.Component.ApplicationManager.Application, PPT._Application).ActivePresentation)

				'Activer la première diapositive
				My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)

				'Mettre le tag sur la forme
				My.Component.InitComplete.TagShapes(CType(My.Component.ApplicationManager.Application, PPT._Application).ActivePresentation, 1, False)

				'---------------------------
				'Sauvegarder la présentation
				'---------------------------
				CType(My.Component.ApplicationManager.Application, PPT._Application).CommandBars.ExecuteMso("FileSave")

			End If

		Catch ex As WindowsApplicationException

			' Same rethrow-or-wrap pattern as PreInit, here with InitComplete_Error for wrapped
			' exceptions.
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

			Throw

		Catch ex As Exception

			Dim wiexInitCompleteError As WindowsApplicationException
			wiexInitCompleteError = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
			wiexInitCompleteError.ErrorNumber = enuExceptionNumber.AU2x1313_InitComplete_Error
			Trace.TraceError("Error : " + wiexInitCompleteError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

			Throw wiexInitCompleteError

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Phase de pré-test
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function PreTest() As AssignedUnit.ReadyState

		Dim pptPresentation As PPT.Presentation = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try

			'Vérifier si la version de l'application est correcte
			Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
			' CommonTasks is checked before PowerPoint is activated, so a non-Ok state returns
			' without bringing PowerPoint forward.
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' Activer PowerPoint
			My.Component.ApplicationManager.Activate()

			'------------------------------------------------------------------------
			'Vérifier si la présentation existe dans la collection
			'Si elle existe, afficher la présentation et vérifier si elle a bien le focus
			'------------------------------------------------------------------------
			oReadyState = My.Component.PreTest.GetPresentation(Resources, pptPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
			' The lookup above builds its path exactly as Init does, from Paths(Resources) and
			' File_DestinationName_1, so a change to either must be made in both places for the
			' copied file to be found.
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			' The checks run in a fixed order (presence, focus, tags, slides) and stop at the
			' first non-Ok state. The same pptPresentation variable passed to GetPresentation is
			' handed to each later check.
			oReadyState = My.Component.PreTest.IsPresentationActive(Resources, pptPresentation)
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.TagOk(Resources, pptPresentation)
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

			oReadyState = My.Component.PreTest.SlidesOk(Resources, pptPresentation, 4)
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return oReadyState
			End If

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

			Throw

		Catch ex As Exception

			Dim wiexPreTestError As WindowsApplicationException
			wiexPreTestError = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
			wiexPreTestError.ErrorNumber = enuExceptionNumber.AU2x1313_PreTest_Error
			Trace.TraceError("Error : " + wiexPreTestError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

			Throw wiexPreTestError

		Finally

			' Clears only the local reference; the presentation itself is left open for Test.
			pptPresentation = Nothing

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Modifié suite à la refonte du stockage des informations de test
	''' Ajout du flag d'ombre modifié !
	''' </summary>
	''' <param name="result"></param>
	''' <returns>A Return object</returns>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

		Dim numSlide As Integer
		Dim oCommon As New Tools.Common()
		Dim objPPTPresentation As PPT.Presentation = Nothing
		Dim oShapeState As Tag.ShapeState
		Dim oShapeTag As New Tag
		Dim objPPTShape As PPT.Shape = Nothing

		TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		' result is replaced with a fresh object before any check, so a caller's earlier Score or
		' Message never survives. Every graded outcome below sets both fields and returns Ok; only
		' failures throw.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result

		objPPTPresentation = CType(My.Component.ApplicationManager.Application, PPT._Application).ActivePresentation

		Try

			' CheckPresentationShape searches slide 1 of the active presentation for the shape
			' tagged with the Var_TagTitle resource value. LessShape and ShapeIndex from its
			' result drive all the grading below.
			oShapeState = oShapeTag.CheckPresentationShape(CType(My.Component.ApplicationManager.Application, PPT._Application).ActivePresentation, 1, CType(Resources, V1.ResourceManager).GetStringValue("Var_TagTitle"), True)
			numSlide = oShapeState.ShapeIndex

			' The first failing check picks the message: A for no tagged shape, B for no text, C
			' for a hidden shadow, E when ShapeSameStyle is false, and D for a wrong style or
			' offsets. Only a shape that passes all five scores 100.
			If oShapeState.LessShape = True Then

				result.Score = 0
				result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
				TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

			Else

				' numSlide holds ShapeIndex, which is used as a position in slide 1's Shapes
				' collection, not as a slide number.
				objPPTShape = CType(objPPTPresentation.Slides(1), PPT._Slide).Shapes(numSlide)

				If objPPTShape.TextFrame.HasText = MsoTriState.msoFalse Then

					result.Score = 0
					result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
					TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
					Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

				Else

					' TextFrame2 exposes the Office shadow format of the text runs themselves, not
					' the shadow of the shape outline.
					If objPPTShape.TextFrame2.TextRange.Font.Shadow.Visible = MsoTriState.msoFalse Then

						result.Score = 0
						result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
						TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
						Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

					Else

						If Not ShapeSameStyle(objPPTShape) Then

							result.Score = 0
							result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
							TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
							Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

						Else
							' Or evaluates all three operands, so both offsets are read and both
							' resource strings converted even when the style already differs; a
							' failed conversion ends as Test_Error. Offsets are rounded to four
							' decimals before an exact comparison: OffsetX 3.00004 rounds to 3.0
							' and matches a Var_ShadowX of 3, while 3.0002 stays 3.0002 and gives
							' Html_Response_D.
							If (objPPTShape.TextFrame2.TextRange.Font.Shadow.Style <> MsoShadowStyle.msoShadowStyleOuterShadow) Or (Math.Round(CType(objPPTShape.TextFrame2.TextRange.Font.Shadow.OffsetX, Double), 4) <> Convert.ToDouble(oCommon.convertDecimalSeparator(CType(Resources, V1.ResourceManager).GetStringValue("Var_ShadowX")))) Or (Math.Round(CType(objPPTShape.TextFrame2.TextRange.Font.Shadow.OffsetY, Double), 4) <> Convert.ToDouble(oCommon.convertDecimalSeparator(CType(Resources, V1.ResourceManager).GetStringValue("Var_ShadowY")))) Then
								result.Score = 0
								result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
								TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
								Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

							Else
								' HtmlWellDone is read directly from Resources, not through the
								' V1.ResourceManager cast that the failure messages use.
								result.Score = 100
								result.Message = Resources.HtmlWellDone()
							End If
						End If
					End If
				End If
			End If

		Catch ex As WindowsApplicationException

			' A WindowsApplicationException from ShapeSameStyle passes through here unchanged,
			' keeping its ShapeSameStyle_Error number.
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")

			Throw

		Catch ex As Exception

			Dim wiexTestError As WindowsApplicationException
			wiexTestError = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
			wiexTestError.ErrorNumber = enuExceptionNumber.AU2x1313_Test_Error
			Trace.TraceError("Error : " + wiexTestError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "Test")

			Throw wiexTestError

		Finally

			' Return statements inside the Try still run this block, so the locals are cleared on
			' every path out of Test.
			objPPTPresentation = Nothing
			oShapeState = Nothing
			oShapeTag = Nothing
			objPPTShape = Nothing
			oCommon = Nothing

		End Try

		' Reached only on the full-score path, because every failing branch returns from inside
		' the Try.
		TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)

	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Finalisation
	''' </summary>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Public Overrides Function TestComplete() As AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try

			' Vérifier si la version de l'application est correcte
			' Fermer tous les fichiers du dossier Jalralor Editions
			Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				' With None, the files in the Jalralor folders are still closed before
				' the message is returned. If that close fails, its state is returned instead.
				' Any other non-Ok state returns with nothing closed.
				If oReadyState.ReadyState = EnuReadyState.None Then
					' Uses the same working folder and template path as the normal close further
					' down.
					Dim oCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
					If oCloseState.ReadyState <> EnuReadyState.Ok Then
						TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return oCloseState
					End If
				End If
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'remettre les paramètres de PP avant modifications par l'UO
			'si la présentation est cachée, le ActivePreseantion est nothing
			My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

			'------------------------------
			'Fermer le fichier cible de PP
			'------------------------------
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			'----------------------------------
			'Fermer les autres fichiers de PP
			'----------------------------------
			oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
			' Only the state from CloseOtherFiles can end the sequence at this point. A non-Ok
			' state returns before the application settings are restored and before the Jalralor
			' folders are closed.
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'remettre les paramètres de PP avant modifications par l'UO
			'si la présentation est cachée, le ActivePreseantion est nothing
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			'--------------------------------------------
			'Fermer les fichiers du dossier Jalralor Editions
			'--------------------------------------------
			oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
			' A non-Ok state from closing the two folders returns before
			' QuitAppForHiddenPresentation, so PowerPoint is not quit in that case.
			If oReadyState.ReadyState <> EnuReadyState.Ok Then
				TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return oReadyState
			End If

			'----------------------------
			'Quitter l'application PP
			'----------------------------
			My.Component.TestComplete.QuitAppForHiddenPresentation()

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

			Throw

		Catch ex As Exception

			Dim wiexTestCompleteError As WindowsApplicationException
			wiexTestCompleteError = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
			wiexTestCompleteError.ErrorNumber = enuExceptionNumber.AU2x1313_TestComplete_Error
			Trace.TraceError("Error : " + wiexTestCompleteError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

			Throw wiexTestCompleteError

		End Try

		TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		' Reached after every close step returned Ok; the base TestComplete supplies the final
		' state.
		Return MyBase.TestComplete
	End Function

#End Region

#Region "Implémentations des fonctions"

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Retourne si le texte de la forme porte une ombre définie
	''' </summary>
	''' <param name="oShape"></param>
	''' <returns>A Boolean object</returns>
	''' <remarks>False -> Ombre mixte ou ombre extérieure avec le décalage par défaut
	''' 		 True -> Analyser le décalage de l'ombre</remarks>
	''' -----------------------------------------------------------------------------
	Private Function ShapeSameStyle(ByVal oShape As PPT.Shape) As Boolean

		' Sentinel compared with both shadow offsets below; it is assigned only here.
		Dim shadeOffsetDefault As Double = -2147483648.0

		TraceHelp.DebutTrace(Me.GetType.ToString, "ShapeSameStyle")

		Try

			'--------------------------------------------------------------
			' Cas où l'ombre n'existe pas
			'--------------------------------------------------------------
			If oShape.TextFrame2.TextRange.Font.Shadow.Style = MsoShadowStyle.msoShadowStyleMixed Then

				' A mixed style, where runs in the text carry different shadow styles, returns
				' False at once without looking at the offsets.
				TraceHelp.FinTrace(Me.GetType.ToString, "ShapeSameStyle", "False")
				Return False

			Else
				'--------------------------------------------------------------
				' Cas où l'ombre existe avec le décalage par défaut en X et en Y
				'--------------------------------------------------------------
				If (oShape.TextFrame2.TextRange.Font.Shadow.Style = MsoShadowStyle.msoShadowStyleOuterShadow) And (oShape.TextFrame2.TextRange.Font.Shadow.OffsetX = shadeOffsetDefault) And (oShape.TextFrame2.TextRange.Font.Shadow.OffsetY = shadeOffsetDefault) Then

					' False needs the outer style and both offsets equal to shadeOffsetDefault.
					' For example, an outer style with OffsetX equal to the sentinel but OffsetY =
					' 2 returns True, and Test then compares the offsets with the resource values.
					' And evaluates all three property reads.
					TraceHelp.FinTrace(Me.GetType.ToString, "ShapeSameStyle", "False")
					Return False

				Else
					'--------------------------------------------------------------
					' Cas où les attributs sur la forme sont identique à ceux demandés
					'		Sauf pour le décalage de l'ombre en X et en Y
					'--------------------------------------------------------------
					TraceHelp.FinTrace(Me.GetType.ToString, "ShapeSameStyle", "True")
					' Any non-mixed style that is not the outer-with-sentinel case returns True,
					' including non-outer styles. Test still rejects those through its own style
					' check with Html_Response_D.
					Return True

				End If
			End If

		Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString, "ShapeSameStyle")

			Throw

		Catch ex As Exception

			Dim wiexShapeSameStyleError As WindowsApplicationException
			wiexShapeSameStyleError = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ShapeSameStyle du point : " + Me.GetType.ToString, ex)
			' The wrapper thrown here reaches Test's WindowsApplicationException branch, which
			' rethrows it unchanged, so the ShapeSameStyle_Error number reaches Test's caller.
			wiexShapeSameStyleError.ErrorNumber = enuExceptionNumber.AU2x1313_ShapeSameStyle_Error
			Trace.TraceError("Error : " + wiexShapeSameStyleError.ToString)
			TraceHelp.FinTrace(Me.GetType.ToString, "ShapeSameStyle")

			Throw wiexShapeSameStyleError

		End Try

	End Function

#End Region

End Class
