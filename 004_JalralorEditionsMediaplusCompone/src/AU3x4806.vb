' Grades a Word exercise on page-numbered footers as one assigned unit run through the base
' manager's lifecycle. PreInit checks that Word is installed, clears the template folder and saves
' the user's Word settings into pioUserParameters. Init copies the exercise file into the working
' folder, opens it maximised and records document settings. PreTest checks the open working copy's
' bookmark, section and page counts, and Test inspects its footers and scores 0 or 100.
' TestComplete restores both sets of settings and closes files, so the stages must run in this
' order because later ones read the field and the working copy set up earlier.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU3x4806
Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"
	''' <summary>
	''' Declaration des variables
	''' </summary>
	Private pioUserParameters As AssignedUnits.Tools.UserParameters
#End Region
#Region "Constructor"
#End Region
#Region "Properties"
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property
	''' <summary>
	''' Supplies the path set used by every stage: Paths(Resources) is the working folder holding
	''' the copied exercise, FullTemplatePath(Resources) is the template folder, and SourceFilePath
	''' is where the originals are read from.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return pioPaths
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property
#End Region
#Region "Method"
	''' <summary>
	''' Verifie les pré-requies pour cette unitée
	''' </summary>
	Public Overrides Function PreInit() As ReadyState
		DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			' The function's own name holds the return value here, so a non-OK installation state
			' is exactly what Exit Function hands back to the caller.
			PreInit = My.Component.PreInit.isApplicationInstalled(Resources)
			If PreInit.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreInit")
				Exit Function
			End If
			' Empties the template folder before Init copies into it, so files from an earlier run
			' don't stay behind.
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
			' Captures the user's Word settings before Init changes anything, so TestComplete can
			' put them back.
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_PreInit_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "PreInit")
			Throw oEx
		End Try
		FinTrace(Me.GetType.ToString, "PreInit")
		' Reached only when every step succeeded; the base class then supplies the final state.
		Return MyBase.PreInit
	End Function
	''' <summary>
	''' Initialise l'environnement pour cette unité
	''' </summary>
	Public Overrides Function Init() As ReadyState
		DebutTrace(Me.GetType.ToString, "Init")
		Dim oSrcFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim oSrcFileInfos As Client.Plugin.Base.Component.FileInfos
		Dim oDestFolderInfos As Client.Plugin.Base.Component.FolderInfos
		Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
		Try
			' Copies the single file named by File_SourceName_1 from the source folder into the
			' working folder under the File_DestinationName_1 name, so the exercise runs on a
			' copy.
			oSrcFolderInfos = New Client.Plugin.Base.Component.FolderInfos
			oSrcFolderInfos.SourceFolder = Paths.SourceFilePath
			oSrcFolderInfos.DestinationFolder = Paths(Resources)

			oSrcFileInfos = New Client.Plugin.Base.Component.FileInfos((CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_SourceName_1"), (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))
			oSrcFolderInfos.FileInfosList.Add(oSrcFileInfos)

			Client.Plugin.Base.Component.FileSystem.FileCopy(oSrcFolderInfos)

			' A second copy from the same source folder targets the template folder with no file
			' entries added to its list; FileCopy decides which files that moves.
			oDestFolderInfos = New Client.Plugin.Base.Component.FolderInfos

			oDestFolderInfos.SourceFolder = Paths.SourceFilePath
			oDestFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)

			Client.Plugin.Base.Component.FileSystem.FileCopy(oDestFolderInfos)
			'Utilise un fichier de travail
			oDocument = My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(oSrcFolderInfos.DestinationFolder, (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))))
			oDocument.Activate()
			'Affiche le doc en fenetre agrandie
			If Not oDocument Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
			End If

			' Records document-level settings in the same parameters object filled in PreInit;
			' TestComplete restores them before closing the working file.
			My.Component.Init.SaveParamDocument(pioUserParameters)

			'Enregistre le Path
			My.Component.Init.FinalTasks(Resources, Paths)

		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_Init_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "Init")
			Throw oEx
		Finally
			' Only the local references are dropped here; the opened document stays open in Word
			' for the later stages.
			oSrcFolderInfos = Nothing
			oSrcFileInfos = Nothing
			oDestFolderInfos = Nothing
			oDocument = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function
	''' <summary>
	''' Point d'entréle de l'activité
	''' </summary>
	Public Overrides Function InitComplete() As ReadyState
		DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
			' Saving is skipped when Word has no document open, since there would be no active
			' document to save. Otherwise the active working copy is written back to disk before
			' testing.
			If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
				My.Component.ApplicationManager.Application.ActiveDocument.Save()
			End If
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_InitComplete_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "InitComplete")
			Throw oEx
		End Try
		FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete
	End Function
	''' <summary>
	''' Test l'environnement aprés l'initialisation
	''' </summary>
	Public Overrides Function PreTest() As ReadyState
		Dim poReadyState As ReadyState
		Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing
		
		DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			'Tache commune
			poReadyState = My.Component.PreTest.CommonTasks(Resources)
			' Each check returns its own non-OK state at once, so the first failing condition is
			' the one reported and the later checks are skipped.
			If poReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return poReadyState
			End If
			'active l'application
			My.Component.ApplicationManager.Activate()
			'Test si le document existe
			poReadyState = My.Component.PreTest.GetDocument(Resources, objDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))))
			If poReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return poReadyState
			End If

			'Test si le document est actif
			poReadyState = My.Component.PreTest.IsDocumentActive(Resources, objDocument)
			If poReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return poReadyState
			End If

			' A one-element array (upper bound 0) naming the single bookmark the document must
			' contain.
			Dim arrayList As String() = New String(0) {}
			arrayList(0) = "e01"
			'Test si le bookmark a ete cre 
			poReadyState = My.Component.PreTest.IsBookmarkOK(Resources, objDocument, arrayList)
			If poReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return poReadyState
			End If
			'Test si le document contient 2 sections
			poReadyState = My.Component.PreTest.CountSectionOk(Resources, objDocument, 2)
			If poReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return poReadyState
			End If
			'Test si le document contient 6 pages
			poReadyState = My.Component.PreTest.CountPagesOk(Resources, objDocument, 6)
			If poReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return poReadyState
			End If

		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_PreTest_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw oEx
		Finally
			objDocument = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest
	End Function
	''' <summary>
	''' Action a effectuer pour la validation.
	''' </summary>
	''' <param name="result">contient le resultat </param>
	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
		Dim bHideAndShow As Boolean
		Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing
		bHideAndShow = False
		DebutTrace(Me.GetType.ToString, "Test")

		' The result is replaced with a new object before any check, so no earlier content can
		' leak into this grade.
		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		' Reads whichever document is active, relying on PreTest having confirmed that the working
		' copy is the active one.
		objDocument = My.Component.ApplicationManager.Application.ActiveDocument

		Try
			Dim oList As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter) = RecupFooter(objDocument)

			' Checks run in a fixed order and the first failure decides the message. For example,
			' a footer holding shapes but no page number gets response D before the missing-number
			' response A is ever considered.
			If ShapeinFooter(objDocument, oList) Then
				result.Score = 0
				result.Message = (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_D")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				' A failed check still returns an OK state; the grade is carried only by
				' result.Score and result.Message.
				Return New ReadyState(ReadyState.EnuReadyState.OK)
			End If

			If Not NumberinFooter(objDocument, oList) Then
				result.Score = 0
				result.Message = (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_A")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
				Return New ReadyState(ReadyState.EnuReadyState.OK)
			End If

			If Not TextBeforeNumber(objDocument, oList) Then
				result.Score = 0
				result.Message = (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_B")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
				Return New ReadyState(ReadyState.EnuReadyState.OK)
			End If

			' Reached only when every footer has a page number and the expected text, so this step
			' catches extra content beyond that text and the number field.
			If OtherTextinFooter(oList) Then
				result.Score = 0
				result.Message = (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_D")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
				Return New ReadyState(ReadyState.EnuReadyState.OK)
			End If

			' Alignment is checked last. It also fails when odd and even footers are not separate,
			' because AlignmentFooter then receives only two footers.
			If Not AlignmentFooter(oList) Then
				result.Score = 0
				result.Message = (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_C")
				FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
				Return New ReadyState(ReadyState.EnuReadyState.OK)
			End If

			' Full marks are given only after all five footer checks pass.
			result.Score = 100
			result.Message = Me.Resources.HtmlWellDone

		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "Test")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_Test_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "Test")
			Throw oEx
		Finally
			objDocument = Nothing
		End Try
		FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.OK)

	End Function
	''' <summary>
	''' Verification post test
	''' </summary>
	''' <remarks>Fermeture des documents</remarks>
	Public Overrides Function TestComplete() As ReadyState
		DebutTrace(Me.GetType.ToString, "TestComplete")
		Try
			'Ferme tous les documents ouverts
			TestComplete = My.Component.TestComplete.CommonTasks(Resources)
			' If the common tasks end with state None, the files in the working and template
			' folders are still closed. A failure there is returned; otherwise the original None
			' state is returned, not OK.
			If TestComplete.ReadyState <> ReadyState.EnuReadyState.OK Then
				If TestComplete.ReadyState = ReadyState.EnuReadyState.None Then
					Dim oReadyState As ReadyState
					oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					If oReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
						FinTrace(Me.GetType.ToString, "TestComplete")
						Return oReadyState
					End If
				End If
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return TestComplete
			End If
			' Document settings are restored while the working file is still open, before it is
			' closed on the next line.
			My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

			' Its return value is not checked, so only CloseOtherFiles and the folder sweep below
			' can stop the sequence with a non-OK state.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)
			TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
			If TestComplete.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return TestComplete
			End If

			'Remet les parametres utlisateurs de word
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			'Ferme tous les documents des dossiers de l'application
			TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If TestComplete.ReadyState <> ReadyState.EnuReadyState.OK Then
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return TestComplete
			End If
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_TestComplete_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "TestComplete")
			Throw oEx
		End Try
		FinTrace(Me.GetType.ToString, "TestComplete")
		' Reached only after every closing step returned OK.
		Return MyBase.TestComplete
	End Function

	''' <summary>
	''' fonction de vérification s'il y a un shape dans le footer
	''' </summary>
	Private Function ShapeinFooter(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal oList As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)) As Boolean

		DebutTrace(Me.GetType.ToString, "ShapeinFooter")
		Try
			' Returns True as soon as any footer has shapes but no page numbers. A footer that has
			' both is not flagged here.
			For Each oFooter As Microsoft.Office.Interop.Word.HeaderFooter In oList
				If oFooter.PageNumbers.Count = 0 AndAlso oFooter.Shapes.Count > 0 Then
					FinTrace(Me.GetType.ToString, "ShapeinFooter", "True")
					Return True
				End If
			Next
			FinTrace(Me.GetType.ToString, "ShapeinFooter", "False")
			Return False
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "ShapeinFooter")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ShapeinFooter du point : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_ShapeinFooter_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "ShapeinFooter")
			Throw oEx
		End Try
	End Function
	''' <summary>
	''' Fonction recupere les 4 footers de la page de garde et du corps de texte
	''' </summary>
	''' <returns>Renvoi tous les footers</returns>
	Private Function RecupFooter(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)
		Dim Footer1, Footer2, Footer3, Footer4 As Microsoft.Office.Interop.Word.HeaderFooter
		Footer1 = Nothing
		Footer2 = Nothing
		Footer3 = Nothing
		Footer4 = Nothing
		Dim oList As New Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)
		DebutTrace(Me.GetType.ToString, "RecupFooter")
		Try
			'recupere les footer
			Footer1 = oDocument.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
			Footer3 = oDocument.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
			'ajoute les footers page impaire
			oList.Add(Footer1)
			oList.Add(Footer3)
			'Si footer page paire actif
			If oDocument.PageSetup.OddAndEvenPagesHeaderFooter Then
				'recupere les footers
				Footer2 = oDocument.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
				Footer4 = oDocument.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
				'ajoutes les footers
				oList.Add(Footer2)
				oList.Add(Footer4)
			End If
			' The list holds two footers, or four when odd and even footers differ, with section 1
			' before section 2 in each pair.
			FinTrace(Me.GetType.ToString, "RecupFooter", "oList")
			Return oList
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "RecupFooter")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupFooter du point : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_RecupFooter_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "RecupFooter")
			Throw oEx
		End Try
	End Function


	''' <summary>
	''' fonction de vérification des numéros de pages 
	''' </summary>
	Private Function NumberinFooter(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal oList As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)) As Boolean
		DebutTrace(Me.GetType.ToString, "NumberinFooter")
		Try
			For Each oFooter As Microsoft.Office.Interop.Word.HeaderFooter In oList
				' One footer without page numbers is enough to fail the whole check.
				If oFooter.PageNumbers.Count = 0 Then
					FinTrace(Me.GetType.ToString, "NumberinFooter", "False")
					Return False
				End If
			Next
			FinTrace(Me.GetType.ToString, "NumberinFooter", "True")
			Return True
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "NumberinFooter")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NumberinFooter du point : " & Me.GetType.ToString, ex)
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "NumberinFooter")
			Throw oEx
		End Try
	End Function

	''' <summary>
	''' Fonction de vérification de l'objectif  demandé l'ajout du text "page" avant le numéro de page
	''' </summary>
	Private Function TextBeforeNumber(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal oList As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)) As Boolean
		DebutTrace(Me.GetType.ToString, "TextBeforeNumber")
		Try
			For Each oFooter As Microsoft.Office.Interop.Word.HeaderFooter In oList
				' Does a case-insensitive substring search for the Var_TextFooter resource text.
				' Only its presence is checked here; OtherTextinFooter enforces the exact layout.
				If oFooter.Range.Text.ToLower.IndexOf((CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_TextFooter").ToLower) = -1 Then
					FinTrace(Me.GetType.ToString, "TextBeforeNumber", "False")
					Return False
				End If
			Next
			FinTrace(Me.GetType.ToString, "TextBeforeNumber", "True")
			Return True
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "TextBeforeNumber")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextBeforeNumber du point : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_TextBeforeNumber_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "TextBeforeNumber")
			Throw oEx
		End Try
	End Function

	''' <summary>
	''' vérification d'objet non voulu dans le footer
	''' </summary>
	Private Function OtherTextinFooter(ByVal oList As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)) As Boolean

		Dim bShowFieldCodes As Boolean

		DebutTrace(Me.GetType.ToString, "OtherTextinFooter")
		Try
			' Saves the window's field-code display so it can be put back, then turns codes on so
			' the footer text is compared with field codes shown.
			bShowFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True
			For Each oFooter As Microsoft.Office.Interop.Word.HeaderFooter In oList
				' Each footer must match exactly, ignoring case: the Var_TextFooter text, then the
				' first field's code between Word's field begin Chr(19) and end Chr(21)
				' characters, then the closing paragraph mark Chr(13). For example, an extra space
				' after the field would break the match and flag the footer.
				If oFooter.Range.Text.ToLower <> (CType(Resources, Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_TextFooter").ToLower & Chr(19) & oFooter.Range.Fields(1).Code.Text.ToLower & Chr(21) & Chr(13) Then
					' Field-code display is restored on both return paths before leaving.
					My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = bShowFieldCodes
					FinTrace(Me.GetType.ToString, "OtherTextinFooter", "True")
					Return True
				End If
			Next
			My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = bShowFieldCodes
			FinTrace(Me.GetType.ToString, "OtherTextinFooter", "False")
			Return False
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "OtherTextinFooter")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction OtherTextinFooter du point : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_OtherTextinFooter_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "OtherTextinFooter")
			Throw oEx
		End Try
	End Function

	''' <summary>
	''' fonction de vérification de l'alignement à gauche des numéros de page impaire et à droite des numéros de page paire
	''' </summary>
	Private Function AlignmentFooter(ByVal oList As Collections.Generic.List(Of Microsoft.Office.Interop.Word.HeaderFooter)) As Boolean
		DebutTrace(Me.GetType.ToString, "AlignmentFooter")
		Try
			' With only the two primary footers there are no separate even-page footers to
			' right-align, so the check fails outright.
			If oList.Count = 2 Then Return False

			' Positions 0 and 1 (the odd-page footers of sections 1 and 2) must be left-aligned,
			' and positions 2 and 3 (their even-page footers) right-aligned. Any mismatch fails
			' the check.
			If oList(0).Range.Paragraphs.Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft Or _
					oList(1).Range.Paragraphs.Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft Or _
					oList(2).Range.Paragraphs.Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Or _
					oList(3).Range.Paragraphs.Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Then
				FinTrace(Me.GetType.ToString, "AlignmentFooter", "False")
				Return False
			End If
			FinTrace(Me.GetType.ToString, "AlignmentFooter", "True")
			Return True 
		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "AlignmentFooter")
			Throw
		Catch ex As Exception
			Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction AlignmentFooter du point : " & Me.GetType.ToString, ex)
			oEx.ErrorNumber = enuExceptionNumber.AU3x4806_AlignmentFooter_Error
			Trace.TraceError("Error : " & oEx.ToString)
			FinTrace(Me.GetType.ToString, "AlignmentFooter")
			Throw oEx
		End Try
	End Function

#End Region
#Region "Enum"
	''' <summary>
	''' Codes assigned to the wrapped WindowsApplicationException so that callers can tell which
	''' stage or footer check failed.
	''' </summary>
	Friend Enum enuExceptionNumber
		AU3x4806_PreInit_Error = 2021870
		AU3x4806_Init_Error = 2021871
		AU3x4806_InitComplete_Error = 2021872
		AU3x4806_PreTest_Error = 2021873
		AU3x4806_Test_Error = 2021874
		AU3x4806_TestComplete_Error = 2021875
		AU3x4806_ShapeinFooter_Error = 2021876
		AU3x4806_TextBeforeNumber_Error = 2021877
		AU3x4806_OtherTextinFooter_Error = 2021879
		AU3x4806_AlignmentFooter_Error = 2021880
		AU3x4806_RecupFooter_Error = 2021881
	End Enum
#End Region
#Region "Event"
#End Region
End Class 
