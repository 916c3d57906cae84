Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Office.Core
Imports VBTools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
''' <summary>
''' Grades one chart exercise on slide 4: copies and opens the working file, tags the slide, then
''' checks the learner's chart through the presentation's flat XML.
''' </summary>
Class AU2x4404
 Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

 ''' <summary>
 ''' Filled at the end of PreInit and read by Init and TestComplete for saving and restoring
 ''' settings. It stays Nothing if PreInit returned early or failed.
 ''' </summary>
 Private pioUserParameters As VBTools.UserParameters

#Region "GUID"
 Public Overrides ReadOnly Property Guid() As System.Guid
   Get
     Return New System.Guid()
   End Get
 End Property
#End Region

#Region "Paths"
 ''' <summary>
 ''' The setter writes the base field; the getter casts it back, so anything else stored in
 ''' pioPaths fails on read.
 ''' </summary>
 Protected Property Paths() As Powerpoint.Component.Paths
   Get
     Return CType(pioPaths, Powerpoint.Component.Paths)
   End Get
   Set(ByVal value As Powerpoint.Component.Paths)
     pioPaths = value
   End Set
 End Property
#End Region

#Region "PreInit"
#Region "PreInit - Override"
 ''' <summary>
 ''' Implémente les instructions communes à exécuter au premier lancement de l'unité 
 ''' Fonctions utilisées : 
 '''  - isApplicationInstalled
 '''  - IsDialogBoxClosed
 '''  - CommonTasks
 '''  - SaveParamApplication
 ''' Variables de ressources utilisées : 
 '''  - ApplicationProcessName
 ''' </summary>
 ''' <returns>Statut de fonctionnement de l'unité</returns>
 Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
   Try
     'Vérifie que l'application est installée
     Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState
     oReady = My.Component.PreInit.isApplicationInstalled(Resources)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
       Return oReady
     End If

     ' Supprime les fichiers se trouvant dans le dossier des modèles
     Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

     ' Vérifie que la boîte de dialogue est fermée
     oReady = My.Component.PreInit.IsDialogBoxClosed(Resources)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
       Return oReady
     End If

     'Effectue des tâches communes
     My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

     ' Must run after the application checks succeed; the parameters saved here are restored by
     ' RestoreParamApplication in TestComplete.
     pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     Throw

   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
           "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_PreInit_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
     Throw oEx
   End Try
   VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

   Return MyBase.PreInit
 End Function
#End Region
#End Region

#Region "Init"
#Region "Init - Override"
 ''' <summary>
 ''' Implémente les instructions d’initialisation propres à une unité, 
 ''' cette méthode est appelée avant chaque mise en fonctionnement 
 ''' de l’unité (quand on affiche le document en tant que démo ou tâche)
 ''' Fonctions utilisées : 
 '''   - FileCopy
 '''   - FinalTasks
 '''   - SaveParamPresentation
 ''' Propriétés utilisées :
 '''   - SourceFilePath
 '''   - FullWorkingPath
 ''' Variable de ressource utilisée 
 '''   - File_SourceName_1
 '''   - File_DestinationName_1
 ''' </summary>
 ''' <returns>Statut de fonctionnement de l'unité</returns>
 Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
   Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
   Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
   'Déclaration des variables
   Dim oTempFolderInfos As Client.Plugin.Base.Component.FolderInfos
   Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
   Try
     'Copie du fichier (réponse) 
     oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
     oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
     oFolderInfos.DestinationFolder = Me.Paths(Resources)

     oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
     oFolderInfos.FileInfosList.Add(oFileInfos)
     Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

     '**************    Personnalisation de la présentation ou document de [TEMPLATENAME]     ***************
     My.Component.ApplicationManager.Application.Activate()
     ' The path reuses File_DestinationName_1 from the copy above, so the opened file is the
     ' fresh copy. PreTest builds the same path to find it again.
     oPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
     FileName:=IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
     [ReadOnly]:=MsoTriState.msoFalse, _
     Untitled:=MsoTriState.msoFalse, _
     WithWindow:=MsoTriState.msoTrue)
     If oPresentation IsNot Nothing Then
       ' WithWindow is true, so ActiveWindow is taken to be the window just opened for this file.
       My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
     End If
     '*********************************  FIN des traitements spécifiques  **********************************

     ' sauvegarde des paramètres de présentation
     My.Component.Init.SaveParamPresentation(pioUserParameters)

     'Efffectue les tâches finales communes à toutes les unités
     My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Throw

   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
           "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_Init_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
     Throw oEx
   Finally
     oFolderInfos = Nothing
     oFileInfos = Nothing
     oTempFolderInfos = Nothing
     oPresentation = Nothing
   End Try
   VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

   Return MyBase.Init
 End Function
#End Region
#End Region

#Region "InitComplete"
#Region "InitComplete - Override"
 ''' <summary>
 ''' Cette méthode est exécutée après l'intialisation de la présentation reproduction 
 ''' Traitements effectués: 
 '''   - CommonTasks
 '''   - ActiveSlide
 '''   - TagShapes
 '''   - Sauvegarde
 ''' Propriété utilisée : 
 '''  - Application de type PowerPoint.Application 
 '''  - Presentation de type PowerPoint.Presentation
 ''' </summary>
 ''' <returns>Statut de fonctionnement de l'unité</returns>
 Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
   Try
     With My.Component.ApplicationManager.Application
       ' With no presentation open, slide activation, tagging and saving are skipped and the base
       ' result is still returned.
       If .Presentations.Count > 0 Then

         Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

         '**************    Personnalisation de la présentation ou document de [TEMPLATENAME]     ***************

         My.Component.InitComplete.CommonTasks(oPresentation)

         'Active la diapositive 4
         My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

         '# Taguage 
         My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

         '*********************************  FIN des traitements spécifiques  **********************************
         'Sauvegarde de la présentation
         My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
       End If
     End With
   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Throw

   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
           "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_InitComplete_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
     Throw oEx
   End Try
   VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

   Return MyBase.InitComplete
 End Function
#End Region
#End Region

#Region "Pretest"
#Region "Pretest - Override"
 ''' <summary>
 ''' Implémente les instructions de pré test
 ''' Méthodes utilisées : 
 '''   - CommonTasks
 '''   - GetPresentation
 '''   - IsPresentationActive
 '''   - TagOk
 '''   - SlidesOk
 ''' Propriétés utilisées : 
 '''   - Active Presentation
 '''   - Tag 
 ''' Variables de ressources utilisées:
 '''   - File_DestinationName_1
 ''' </summary>
 ''' <returns>Statut de fonctionnement de l'unité</returns>
 Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
   Try
     'Tâches communes 
     Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReady
     End If

     My.Component.ApplicationManager.Activate()

     'Verification des différentes parties
     oReady = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReady
     End If

     oReady = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReady
     End If

     oReady = My.Component.PreTest.TagOk(Resources, oPresentation)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReady
     End If

     oReady = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
       Return oReady
     End If

   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     Throw

   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
           "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_PreTest_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
     Throw oEx
   Finally
     oPresentation = Nothing
   End Try
   VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

   Return MyBase.PreTest
 End Function
#End Region
#End Region

#Region "Test"
#Region "Test - Override"
 ''' <summary>
 ''' Implémente les instructions d’évaluation
 ''' Retour possible : 
 '''  1 - Si le test s’est déroulé sans problèmes (même avec une mauvaise réponse) - Ready
 '''  2 - Si le test n’a pas pu s’exécuter - NotReady
 ''' Fonctions utilisées : 
 '''  - GetGraphCount 
 '''  - GetGraphInformation 
 ''' Propriété utilisée : 
 '''  - CheckPresentationShape
 ''' Variable de ressource utilisée: 
 '''  - Html_Response_X
 ''' </summary>
 ''' <param name="result">Structure de résultats des tests</param>
 ''' <returns>Statut de fonctionnement de l'unité</returns>
 Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
   Dim oActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
   Dim oTags As New Tools.Tag
   Dim oCommonTools As New VBTools.Common
   Dim oGraphResults As List(Of VBTools.Common.GraphResult)
   'Déclaration des variables
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
   result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
   oActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation
   Try
     ' un seul graphique dans la présentation 
     oGraphResults = oCommonTools.GetGraphCount(oActivePresentation, -1)
     ' Zero charts and several charts both score 0 with response A. A wrong answer still returns
     ' Ok; only an exception means the test could not run.
     If oGraphResults.Count <> 1 Then
       result.Score = 0
       result.Message = Resources.GetStringValue("Html_Response_A")
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
       Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
     End If

     ' Vérifier le tag 
     Dim oTagInfos As Tools.Tag.ShapeState
     ' Slide 4 must match the slide tagged in InitComplete, otherwise a correct chart is never
     ' found and scores 0.
     oTagInfos = oTags.CheckPresentationShape(oActivePresentation, 4, Resources.GetStringValue("Var_TagName"), True)
     If oTagInfos.ShapeFound = False Then
       result.Score = 0
       result.Message = Resources.GetStringValue("Html_Response_A")
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
     End If

     'Analyse du fichier XML 
     If Not (GetGraphInformation(oActivePresentation)) Then
       result.Score = 0
       result.Message = Resources.GetStringValue("Html_Response_B")
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
       Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
     End If
     result.Score = 100
     result.Message = Resources.HtmlWellDone

   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
     Throw
   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
      "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_Test_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
     Throw oEx
   Finally
     oActivePresentation = Nothing
     oTags = Nothing
     oCommonTools = Nothing
     oGraphResults = Nothing
   End Try
   VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
   Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

 End Function

#End Region

#End Region

#Region "TestComplete"
#Region "TestComplete - Override"
 ''' <summary>
 ''' Implémente les instructions d’évaluation
 ''' Traitements effectués : 
 ''' 1 - Restaurer les paramètres de présentation
 ''' 2 - Fermer uniquement le fichier de travail s’il est ouvert
 ''' 3 - Fermer tous les fichiers de la session en cours
 ''' 4 - Restaurer les paramètres de l’application
 ''' 5 - Fermer tous les fichiers des dossiers de l’unité
 ''' 6 - Quitter l’application s’il ne reste plus de fichiers ouverts
 ''' Fonctions utilisées :
 '''  - CommonTasks
 '''  - RestoreParamPresentation
 '''  - RestoreParamApplication
 '''  - CloseWorkingFile
 '''  - CloseOtherFiles
 '''  - CloseAllFilesInJalralorFolders
 '''  - QuitAppForHiddenPresentation
 ''' </summary>
 ''' <returns>Statut de fonctionnement de l'unité</returns>
 Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
   Try
     'Effectue des tâches communes
     Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       ' An Information state still closes the files in the unit folders, but the Information
       ' state is what gets returned if that closing succeeds.
       If oReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
         'Fermer tous les fichiers dans les dossiers de l’unité
         Dim otmpReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
         If otmpReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           Return otmpReady
         End If
       End If
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oReady
     End If

     'Restaurer les paramètres de présentation
     My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)


     '# Fermer le fichier de travail s’il est ouvert 
     My.Component.TestComplete.CloseWorkingFile(Resources, 1)
     '# Fermer tous les fichiers de la session en cours 
     oReady = My.Component.TestComplete.CloseOtherFiles(Resources)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oReady
     End If


     '# Restaurer les paramètres de l’application 
     My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
     '# Fermer tous les fichiers dans les dossiers de l’unité 
     oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
     If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
       VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
       Return oReady
     End If

     'Quitter l’application s’il ne reste plus aucun fichier ouvert
     My.Component.TestComplete.QuitAppForHiddenPresentation()

   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Throw

   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
           "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_TestComplete_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
     Throw oEx
   End Try
   VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

   Return MyBase.TestComplete
 End Function
#End Region
#End Region


#Region "GetGraphInformation"
 ''' <summary>
 ''' Retourne vrai si la présentation reprend toutes les caractéristiques
 ''' </summary>
 ''' <param name="oPresentation">Présentation à vérifier</param>
 ''' <returns>Vrai ou faux</returns>
 Private Function GetGraphInformation(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
   Dim oXmlDocument As New XmlDocument()
   Dim oLegendPos As XPathNavigator
   Dim oLegend As XPathNavigator
   Dim oNamespaceManager As XmlNamespaceManager = Nothing
   Dim oDocNavigator As XPathNavigator = Nothing
   Dim oNodes As XPathNodeIterator = Nothing
   Dim oChartNodes As XPathNodeIterator = Nothing
   Dim sTitle, oCatAxis, oValueAxis, oSerAxis As XPathNavigator
   ' The XML copy is written into the working folder next to the exercise file.
   Dim sXmlFileName As String = Paths(Resources) & "\" & "PowerPoint.xml"
   VBTools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetGraphInformation")
   Try
     ' The flat XML format puts every package part inline as pkg:part/pkg:xmlData, which is what
     ' the XPath below walks. SaveCopyAs leaves the open working file and its name untouched.
     oPresentation.SaveCopyAs(sXmlFileName, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)
     oXmlDocument.Load(sXmlFileName)

     oNamespaceManager = New System.Xml.XmlNamespaceManager(oXmlDocument.NameTable)
     ' The pkg prefix is bound to whatever namespace the root element uses rather than a fixed
     ' URI.
     oNamespaceManager.AddNamespace("pkg", oXmlDocument.DocumentElement.NamespaceURI)
     oDocNavigator = oXmlDocument.CreateNavigator()

     ' The first part named /ppt/charts/chartN.xml is examined, whatever its number. If there is
     ' none, or it holds no c:chart, none of the checks run and the method returns True.
     oNodes = oDocNavigator.Select("/pkg:package/pkg:part[starts-with(@pkg:name,'/ppt/charts/chart')]/pkg:xmlData", oNamespaceManager)
     If oNodes.MoveNext Then
       ' Moves Current from pkg:xmlData to its first element child, the root of the chart part,
       ' so the prefix lookup and c:chart query start there.
       oNodes.Current.MoveToChild(XPathNodeType.Element)
       ' The "c" prefix is read from that element's in-scope declarations, so the c: queries
       ' below only match when the chart part declares that prefix.
       oNamespaceManager.AddNamespace("c", oNodes.Current.GetNamespace("c"))
       oChartNodes = oNodes.Current.Select("c:chart", oNamespaceManager)
       If oChartNodes.MoveNext Then

         'Verification du titre 
         sTitle = oChartNodes.Current.SelectSingleNode("c:title", oNamespaceManager)
         ' A chart without c:title fails before any axis is looked at.
         If sTitle Is Nothing Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:title")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If

         'S'assurer que le titre ne possede pas de balise Chevauchement
         If sTitle.SelectSingleNode("c:overlay", oNamespaceManager) IsNot Nothing Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:overlay")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If

         'Vérifier la suppression des axes
         oCatAxis = oChartNodes.Current.SelectSingleNode("c:plotArea/c:catAx", oNamespaceManager)
         oValueAxis = oChartNodes.Current.SelectSingleNode("c:plotArea/c:valAx", oNamespaceManager)
         oSerAxis = oChartNodes.Current.SelectSingleNode("c:plotArea/c:serAx", oNamespaceManager)
         ' Category and value axes must not carry a c:delete element, while the series axis must
         ' carry one. Only the element's presence counts, never its val attribute.
         If oCatAxis Is Nothing OrElse oValueAxis Is Nothing OrElse oSerAxis Is Nothing _
           OrElse (oCatAxis.SelectSingleNode("c:delete", oNamespaceManager) IsNot Nothing) _
           OrElse (oValueAxis.SelectSingleNode("c:delete", oNamespaceManager) IsNot Nothing) _
           OrElse (oSerAxis.SelectSingleNode("c:delete", oNamespaceManager) Is Nothing) Then

           Diagnostics.Trace.TraceInformation("Retour : False -> c:delete")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If

         'Verifier Titres_oCatAxe
         If oCatAxis.SelectSingleNode("c:title", oNamespaceManager) Is Nothing Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:titleX")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If
         'Verifier Titres_oValAXe 
         If oValueAxis.SelectSingleNode("c:title", oNamespaceManager) Is Nothing Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:titleY")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If

         oLegend = oChartNodes.Current.SelectSingleNode("c:legend", oNamespaceManager)
         ' A chart without a c:legend element fails before its position is checked.
         If oLegend Is Nothing Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:legendPos")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If

         'PositionLegende
         oLegendPos = oLegend.SelectSingleNode("c:legendPos", oNamespaceManager)

         'S'assurer que la legende est à droite et ne possede pas de balise Chevauchement
         If Not (oLegendPos Is Nothing OrElse oLegendPos.GetAttribute("val", "") = "r") _
           Or (oLegend.SelectSingleNode("c:overlay", oNamespaceManager)) IsNot Nothing Then

           Diagnostics.Trace.TraceInformation("Retour : False -> c:overlay+val")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If

         'VerifyMajorTickMark
         If oCatAxis.SelectSingleNode("c:majorTickMark", oNamespaceManager) Is Nothing Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:majorTickMark1")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If
         If oCatAxis.SelectSingleNode("c:majorTickMark", oNamespaceManager).GetAttribute("val", "") <> "none" Then
           Diagnostics.Trace.TraceInformation("Retour : False -> c:majorTickMark2")
           VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "False")
           Return False
         End If
         'Le graphique respecte toutes les conditions 
       End If
     End If
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation", "True")
     Return True



   Catch eException As Common.Exceptions.WindowsApplicationException
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
     Throw
   Catch eException As Exception
     Dim oEx As New Common.Exceptions.WindowsApplicationException( _
         "Une erreur est survenue durant la phase d'analyse du fichier XML", eException) With {.ErrorNumber = enuExceptionNumber.AU2x4404_GetGraphInformation_Error}
     Diagnostics.Trace.TraceError("Error : " & oEx.ToString)
     VBTools.TraceHelp.FinTrace(Me.GetType.ToString, "GetGraphInformation")
     Throw oEx
   Finally
     oXmlDocument = Nothing
     oNamespaceManager = Nothing
     oDocNavigator = Nothing
     oNodes = Nothing
     oChartNodes = Nothing
     sTitle = Nothing
     oCatAxis = Nothing
     oValueAxis = Nothing
     oSerAxis = Nothing
     oLegend = Nothing
     oLegendPos = Nothing
   End Try
 End Function
#End Region

#Region "enuExceptionNumber"
 ''' <summary>
 ''' One code per phase, set as ErrorNumber on the wrapping exception so each failure can be traced
 ''' to its phase.
 ''' </summary>
 Friend Enum enuExceptionNumber As Integer
   AU2x4404_PreInit_Error = 2031731
   AU2x4404_Init_Error = 2031732
   AU2x4404_InitComplete_Error = 2031733
   AU2x4404_PreTest_Error = 2031734
   AU2x4404_Test_Error = 2031735
   AU2x4404_TestComplete_Error = 2031736
   AU2x4404_GetGraphInformation_Error = 2031737
 End Enum
#End Region

End Class
