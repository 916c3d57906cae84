Option Strict On
Option Explicit On 

Imports System.Xml
Imports System.Xml.XPath


Friend Class AU2x4403
	Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declarations "

	''' <summary>
	''' Filled by SaveParamApplication in PreInit, then used by Init and restored in
	''' TestComplete. It stays Nothing if PreInit returned before that step.
	''' </summary>
	Private pioUserParameters As Tools.UserParameters

	''' <summary>
	''' Enumération des numéros d'erreur de cette AU.
	''' </summary>
	''' <remarks>
	''' Code : 2xxzzzz => 2 : composant Office ; xx : <see cref="Jalralor.Editions.Mediaplus.Client.Component.Common.Office.ApplicationVersion"/> ; zzzz : code exception unique au niveau du composant
	''' </remarks>
	Friend Enum enuExceptionNumber
		''' <summary>
		''' Each phase has its own number, so a logged error identifies both this AU and the
		''' phase that failed. The values must stay unique within the component.
		''' </summary>
		AU2x4403_PreInit_Error = 2031813
		AU2x4403_Init_Error = 2031814
		AU2x4403_InitComplete_Error = 2031815
		AU2x4403_PreTest_Error = 2031816
		AU2x4403_Test_Error = 2031817
		AU2x4403_TestComplete_Error = 2031818
		AU2x4403_GetGraphInformation_Error = 2031819
	End Enum

	''' <summary>
	''' Définition du type utilisé pour retourner les différentes informations du graphique.
	''' </summary>
	Private Structure GraphInformation
		Public GraphType As String
		Public DataSeriesCount As Integer
		Public SsGraphType As String
	End Structure

#End Region

#Region " Properties "
	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Shadows the base Paths and casts the shared pioPaths field. The setter writes that same
	''' field, so the base class and this class use one object. The cast fails if pioPaths holds
	''' another Paths type.
	''' </summary>
	Protected Shadows Property Paths() As Component.Paths
		Get
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property
#End Region

#Region " Methods "
	Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

		Try
			Dim osrReady As Client.Plugin.Base.AssignedUnit.ReadyState

			' Vérifie si les applications nécessaires à cette AU sont installés.
			osrReady = My.Component.PreInit.isApplicationInstalled(Resources)
			' Any state other than Ok is returned as is. MyBase.PreInit is then never
			' called and the later steps are skipped.
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return osrReady
			End If

			' Vide le répertoire des modèles de fichiers.
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
			

			' Vérifie si toutes les boites de dialogues ont été fermées par l'étudiant.
			' (Avec rafraichissement du temps affecté.)
			osrReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return osrReady
			End If

			' Réalise les tâches communes.
			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

			' Récupère les paramétres de l'application.
			' (Cette fonction renvoi les paramètres courant de l'Utilisateur, réinitialise ceux par défaut.)
			pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

		Catch jalralorEx As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw

		Catch ex As Exception
			' Alimente la sortie de debuging
			Dim jalralorNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
			jalralorNewException.ErrorNumber = enuExceptionNumber.AU2x4403_PreInit_Error

			Trace.TraceError("Error : " & jalralorNewException.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

			Throw jalralorNewException

		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

		Return MyBase.PreInit()

	End Function

	Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim ofiInfos As Client.Plugin.Base.Component.FileInfos
		Dim ofdInfos, ofoInfos As Client.Plugin.Base.Component.FolderInfos
		Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

		Try
			ofdInfos = New Client.Plugin.Base.Component.FolderInfos
			ofdInfos.SourceFolder = Paths.SourceFilePath
			ofdInfos.DestinationFolder = Paths(Resources)

			ofiInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
			ofdInfos.FileInfosList.Add(ofiInfos)

			Client.Plugin.Base.Component.FileSystem.FileCopy(ofdInfos)

			' Activation de l'application.
			My.Component.ApplicationManager.Application.Activate()

			' The presentation is opened read-write (ReadOnly = False) under its own name
			' (Untitled = False). Later saves therefore go back to the file in the working
			' folder.
			oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ofdInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
			' Active la fenetre de l'application.
			If Not oPresentation Is Nothing Then
				My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
			End If

			' Enre la présentation de l'étudiant avec les paramétres d'Utilisateur.
			My.Component.Init.SaveParamPresentation(pioUserParameters)

			' Réalise les tâches finales.
			My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

		Catch Exp As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw

		Catch ex As Exception
			' Alimente la sortie de debuging
			Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			jalralorEx.ErrorNumber = enuExceptionNumber.AU2x4403_Init_Error

			Trace.TraceError("Error : " & jalralorEx.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

			Throw jalralorEx

		Finally
			ofdInfos = Nothing
			ofiInfos = Nothing
			ofoInfos = Nothing
			oPresentation = Nothing

		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init()

	End Function

	Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Try
			' With no open presentation, nothing is tagged or saved and the base InitComplete
			' still runs.
			If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

				' Réalise les tâches communes.
				My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

				' Affiche la diapositive avec le focus sur le graphique.
				My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, Tools.Tag.PresentationShapeType.Graph, True)

				' Ajout de tags aux shapes.
				My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, Tools.Tag.PresentationShapeType.Graph, False)
				' Saves the presentation so that the shape tags just added are written to disk
				' before the test phases read it.
				My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
			End If

		Catch jalralorEx As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw

		Catch ex As Exception
			' Alimente la sortie de debuging
			Dim jalralorNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			jalralorNewException.ErrorNumber = enuExceptionNumber.AU2x4403_InitComplete_Error

			Trace.TraceError("Error : " & jalralorNewException.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

			Throw jalralorNewException

		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

		Return MyBase.InitComplete()

	End Function

	Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Try
			Dim osrReady As Client.Plugin.Base.AssignedUnit.ReadyState

			' Réalise les tâches communes.
			osrReady = My.Component.PreTest.CommonTasks(Resources)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return osrReady
			End If

			' Activation de la présentation 
			My.Component.ApplicationManager.Activate()

			' Vérifie si la présentation existe et la déplace dans le répertoire de travail.
			osrReady = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return osrReady
			End If

			' Vérifie si la présentation est active
			osrReady = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return osrReady
			End If

			' Vérifie si tous les tags ont bien été insérés par l'étudiant.
			osrReady = My.Component.PreTest.TagOk(Resources, oPresentation)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return osrReady
			End If

			' Vérifie si toutes les diapositives se trouvent dans la présentation.
			osrReady = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return osrReady
			End If

		Catch jalralorEx As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw

		Catch ex As Exception
			' Alimente la sortie de debuging
			Dim jalralorNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			jalralorNewException.ErrorNumber = enuExceptionNumber.AU2x4403_PreTest_Error

			Trace.TraceError("Error : " & jalralorNewException.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

			Throw jalralorNewException

		Finally
			oPresentation = Nothing

		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

		Return MyBase.PreTest()

	End Function

	Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
		Dim assCommon As New Tools.Common
		Dim AUTag As New Tools.Tag
		Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
		Dim listGraphInfo As List(Of Tools.Common.GraphResult) = Nothing
		Dim oGraphInfo As GraphInformation

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

		result = New Client.Plugin.Interfaces.AssignedUnit.Result
		' This runs before the Try, so an error here is not wrapped with AU2x4403_Test_Error
		' and skips the end trace.
		oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

		Try

			' Vérifie si le graphique est unique et récupère son Id.
			listGraphInfo = assCommon.GetGraphCount(oPresentation, -1)
			' Both zero charts and several charts give Html_Response_A. The analysis below
			' assumes exactly one chart.
			If listGraphInfo.Count <> 1 Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")

				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Vérifie si l'utilisateur a placer un tag dans le graphique.
			If Not AUTag.CheckPresentationShape(oPresentation, Tools.Tag.PresentationShapeType.Graph, Resources.GetStringValue("Var_TagName"), True).ShapeFound Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_A")

				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Analyse le fichier XML du template pour vérifier le type de graphique
			oGraphInfo = GetGraphInformation(oPresentation)
			' The checks run in a fixed order and the first failure decides the message with a
			' score of 0. Only a presentation that passes all of them scores 100. Every
			' outcome still returns Ok, because the verdict is carried by result.
			If oGraphInfo.GraphType <> Resources.GetStringValue("Var_GraphType") Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")

				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Analyse le fichier XML du template pour vérifier le sous type de graphique
			If oGraphInfo.SsGraphType <> Resources.GetStringValue("Var_GraphSsType") Then
				result.Score = 0
				result.Message = Resources.GetStringValue("Html_Response_C")

				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Vérifie le nombre de série de données. 
			If oGraphInfo.DataSeriesCount <> 3 Then
				result.Score = 0
				' The #1 placeholder in the message is replaced with the counted number. For
				' example, a chart with 2 series reports 2.
				result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", oGraphInfo.DataSeriesCount.ToString)

				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

				Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If

			' Tag analysé avec succés
			result.Score = 100
			result.Message = Resources.HtmlWellDone

		Catch jalralorEx As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
			Throw

		Catch ex As Exception
			' Alimente la sortie de debuging
			Dim jalralorNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			jalralorNewException.ErrorNumber = enuExceptionNumber.AU2x4403_Test_Error

			Trace.TraceError("Error : " & jalralorNewException.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

			Throw jalralorNewException

		Finally
			oPresentation = Nothing
			assCommon = Nothing
			AUTag = Nothing
			listGraphInfo = Nothing
			oGraphInfo = Nothing
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

		Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			Dim osrReady As Client.Plugin.Base.AssignedUnit.ReadyState

			' Réalise les tâches communes.
			osrReady = My.Component.TestComplete.CommonTasks(Resources)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' Ferme tous les fichiers situés dans les répertoires JALRALOR.
				If osrReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim osrCloseReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
					If osrCloseReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return osrCloseReady
					End If
				End If

				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return osrReady
			End If

			' Réinitialise le style des paramétres d'Utilisateur.
			My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

			' Ferme tous les fichiers appartenant à l'étudiant.
			My.Component.TestComplete.CloseWorkingFile(Resources, 1)

			' Ferme tous les fichiers situés dans les répertoires JALRALOR.
			osrReady = My.Component.TestComplete.CloseOtherFiles(Resources)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return osrReady
			End If

			' Ré-initialise les paramètres de l'application.
			My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

			' A final sweep of the working and template folders runs before the application
			' may quit for a hidden presentation.
			osrReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
			If osrReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return osrReady
			End If

			' Quitte l'application si la présentation est invisible 
			My.Component.TestComplete.QuitAppForHiddenPresentation()

		Catch jalralorEx As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw

		Catch ex As Exception
			' Alimente la sortie de debuging
			Dim jalralorNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			jalralorNewException.ErrorNumber = enuExceptionNumber.AU2x4403_TestComplete_Error

			Trace.TraceError("Error : " & jalralorNewException.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

			Throw jalralorNewException

		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

		Return MyBase.TestComplete()

	End Function

#End Region

#Region " Sub Routines "
	''' <summary>
	''' Analyse le fichier XML du graphique.
	''' </summary>
	Private Function GetGraphInformation(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As GraphInformation
		Dim xmlDoc As New XmlDocument
		Dim oNS As XmlNamespaceManager = Nothing
		Dim xpNav As XPathNavigator = Nothing
		Dim xpNodeIter As XPathNodeIterator = Nothing
		Dim xpNodeIter2 As XPathNodeIterator = Nothing
		Dim xmlReader As Xml.XmlReader
		Dim strPptTempFilePath As String = Paths(Resources) & "\PowerPoint.xml"
		Dim oReturnInfo As New GraphInformation

		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetGraphInformation")

		Try
			' Enregistre une copie du objets en XML.
			oPresentation.SaveCopyAs(strPptTempFilePath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation)

			' With no resolver, Load does not fetch external DTDs or entities referenced by
			' the saved file.
			xmlDoc.XmlResolver = Nothing
			xmlDoc.Load(strPptTempFilePath)
			oNS = New XmlNamespaceManager(xmlDoc.NameTable)
			' The "pkg" prefix is bound to whatever namespace the root element uses, so the
			' query does not hard-code the package namespace URI.
			oNS.AddNamespace("pkg", xmlDoc.DocumentElement.NamespaceURI)

			' Crée un navigateur utilisé pour les requêtes XPath
			xpNav = xmlDoc.CreateNavigator

			' The first part named /ppt/charts/chartN.xml is read, whatever its number. If there is
			' none or it has no plotArea, the structure comes back with default fields: no type, no
			' subtype, zero series.
			xpNodeIter = xpNav.Select("/pkg:package/pkg:part[starts-with(@pkg:name,'/ppt/charts/chart')]/pkg:xmlData", oNS)
			If xpNodeIter.MoveNext Then
				' This moves to the first element inside pkg:xmlData, the root of the chart
				' part. The "c" prefix is then resolved from the namespaces in scope there, so
				' the c: queries below only match if the chart declares that prefix.
				xpNodeIter.Current.MoveToChild(XPathNodeType.Element)
				oNS.AddNamespace("c", xpNodeIter.Current.GetNamespace("c"))

				xpNodeIter2 = xpNodeIter.Current.Select("c:chart/c:plotArea", oNS)
				If xpNodeIter2.MoveNext Then
					xmlReader = xpNodeIter2.Current.ReadSubtree()

					' Place le reader sur la première balise
					If xmlReader.Read Then
						xmlReader.Read()
						xmlReader.Read()

						' Récupère le type du graphique à partir de la balise racine
						oReturnInfo.GraphType = xmlReader.LocalName
					End If

					' The loop continues from the chart-type node to the end of the plotArea
					' subtree, so it sees every chart group in the plot area. The c:ser
					' elements are counted across all groups. When several c:grouping elements
					' appear, the last one read sets SsGraphType.
					Do While xmlReader.Read
						' Cherche le sous-type du graphique (c:grouping)
						If xmlReader.Name = "c:grouping" And xmlReader.NodeType = XmlNodeType.Element AndAlso xmlReader.HasAttributes = True Then
							oReturnInfo.SsGraphType = xmlReader.GetAttribute(0)
						End If

						' Cherche le nombre de série de données.
						If xmlReader.Name = "c:ser" And xmlReader.NodeType = XmlNodeType.Element Then oReturnInfo.DataSeriesCount += 1
					Loop
				End If
			End If

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "oReturnInfo")

			Return oReturnInfo

		Catch jalralorEx As Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
			Throw

		Catch ex As Exception
			Dim jalralorNewException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
			jalralorNewException.ErrorNumber = enuExceptionNumber.AU2x4403_GetGraphInformation_Error

			Trace.TraceError("Error : " & jalralorNewException.ToString)

			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")

			' This exception is wrapped and carries the AU2x4403 error number.
			Throw jalralorNewException

		Finally
			xmlDoc = Nothing
			oNS = Nothing
			xpNav = Nothing
			xpNodeIter = Nothing
			xpNodeIter2 = Nothing

		End Try

	End Function

#End Region

End Class
