#Region " Imports "

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Xml
Imports System.Xml.Xpath

#End Region

Friend Class AU2x4413
   Inherits V1.AssignedUnit.Manager

#Region " Variables "

   ''' <summary>
   ''' Filled by PreInit, passed to Init to save the presentation settings, and used by TestComplete
   ''' to restore them. It stays Nothing if PreInit stops before the save.
   ''' </summary>
   Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Enumerateurs "

   ''' <summary>
   ''' Enumération des codes d'erreur
   ''' </summary>
   ''' <remarks></remarks>
   Friend Enum enuExceptionNumber
      ''' <summary>
      ''' One code per phase, set as ErrorNumber on the wrapping exception. Keep them distinct so a
      ''' logged number points to its phase.
      ''' </summary>
      AU2x4413_PreInit_Error = 2031832
      AU2x4413_Init_Error = 2031833
      AU2x4413_InitComplete_Error = 2031834
      AU2x4413_PreTest_Error = 2031835
      AU2x4413_Test_Error = 2031836
      AU2x4413_TestComplete_Error = 2031837
      AU2x4413_AnalyseSmartArt_Error = 2031838
   End Enum

#End Region

#Region " Déclarations des propriétés "

   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
         Return Nothing
      End Get
   End Property

   ''' <summary>
   ''' Shadows the base Paths with the PowerPoint Paths type, kept in the base field pioPaths. Calls
   ''' made through a base-typed reference reach the base member instead.
   ''' </summary>
   Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
      Get
         Return Me.pioPaths
      End Get
      Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
         Me.pioPaths = Value
      End Set
   End Property

#End Region

#Region " Méthodes surchargées "

#Region " 1. Pre-initialization Actions "

   Public Overrides Function PreInit() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Try

         ' Vérification de la version
         ' Check of the version
         Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
         ' Returns before the template folder is emptied, so nothing is deleted when this check
         ' fails.
         If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return oReadyState
         End If

         ' Vidage du dossier contenant les fichiers générés à chaque test
         ' Deleting the content of the folder containing the working files
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

         ' Si une fenêtre de dialogue est ouverte, on renvoie faux
         ' If a dialog window is open, false is returned
         oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
         ' This check runs before CommonTasks, so an open dialog stops PreInit before the
         ' application is closed or the user parameters are saved.
         If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return oReadyState
         End If


         ' Fermeture de l'application
         ' Closing the application
         My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

         ' Sauvegarde des parametres utilisateurs
         ' Backup of the user's parameters
         Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

      Catch ex As WindowsApplicationException
         ' A WindowsApplicationException is rethrown as it is, so the number it already carries is
         ' kept. Any other exception is wrapped below with this phase's code.
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw
      Catch ex As Exception
         Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
         Me.GetType.ToString, ex)
         oEx.ErrorNumber = enuExceptionNumber.AU2x4413_PreInit_Error
         Trace.TraceError("Error : " & oEx.ToString)
         ' Finn d'exécution du 'PreInit'
         ' End of the 'PreInit'
         TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw oEx
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      ' The base PreInit runs only after all the steps above have succeeded.
      Return MyBase.PreInit()
   End Function

#End Region

#Region " 2. Initialization Actions "

   Public Overrides Function Init() As ReadyState
      Dim oCopyFolderInfos As FolderInfos = Nothing
      Dim oCopyFileInfos As FileInfos = Nothing
      Dim oNewFolderInfos As FolderInfos = Nothing
      Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

      Try
         Try
            ' Initialization des FolderInfos
            ' Initialization of the FolderInfos

            ' Chemin d'accès au fichier source
            ' Location of the source file
            oCopyFolderInfos = New FolderInfos()
            oCopyFolderInfos.SourceFolder = Me.Paths.SourceFilePath

            ' Chemin d'accès au fichier de destination
            ' Location of the destination file
            oCopyFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' On définit les paramètres du fichier source et destination 
            ' On set the source and destination file parameters
            oCopyFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Enfin nous ajoutons à la classe FolderInfos la class des informations sur le fichier
            ' And now we add to the class FolderInfos the information class about files
            oCopyFolderInfos.FileInfosList.Add(oCopyFileInfos)


            ' On copie le fichier en question
            ' We copy the file
            FileSystem.FileCopy(oCopyFolderInfos)

            ' Activation de l'application
            ' Activating the application
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier template
            ' Opening the template w ord document
            oPresentation = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Presentations.Open( _
            System.IO.Path.GetFullPath(System.IO.Path.Combine(oCopyFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' The window is maximized only when Open returned a presentation.
            If Not oPresentation Is Nothing Then
               Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde des paramètres de la presentation
            ' Backup of the presentation parameters
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' Tâches à la fin de la phase d'initialisation
            ' Final tasks
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

         Catch exWnd As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
         Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4413_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            ' Finn d'exécution du 'Init'
            ' End of the 'Init'
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
         End Try

      Finally
         oCopyFolderInfos = Nothing
         oCopyFileInfos = Nothing
         oNewFolderInfos = Nothing
         oPresentation = Nothing
      End Try

      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init()
   End Function

#End Region

#Region " 3. Post-initialization Actions "

   Public Overrides Function InitComplete() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try

         ' With no presentation open, nothing is shown, tagged or saved, and the base result is
         ' still returned. Otherwise the save comes after tagging, so the tags are stored in the
         ' file.
         If Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
            Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActivePresentation

            ' Actions communes
            ' Common tasks
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.InitComplete.CommonTasks(oPresentation)

            ' Affichage de la troisième page
            ' Showing the third page
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 3, True)

            ' Création de la balise
            ' Tagging of shapes
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.InitComplete.TagShapes(Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

            ' Sauvegarde du document
            ' Saving the document
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

         End If

      Catch exWnd As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch ex As Exception
         Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
         Me.GetType.ToString, ex)
         oEx.ErrorNumber = enuExceptionNumber.AU2x4413_InitComplete_Error
         Trace.TraceError("Error : " & oEx.ToString)
         ' Finn d'exécution du 'InitComplete'
         ' End of the 'InitComplete'
         TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw oEx
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete
   End Function

#End Region

#Region " 4. Pre-testing Actions "

   Public Overrides Function PreTest() As ReadyState
      Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

      TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
      Try
         Try

            ' Actions communes
            ' Common tasks
            Dim oReadyState As ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its own non-Ok state at once, so a later check runs only when
            ' every earlier one has passed.
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Return oReadyState
            End If

            ' Activation de l'application
            ' Activating the application
            My.Component.ApplicationManager.Activate()

            ' Getting the presentation
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, _
            System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Return oReadyState
            End If

            ' Is the presentation active?
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Return oReadyState
            End If

            ' Vérification de la balise
            ' Is there the tag?
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Return oReadyState
            End If

            ' La diapositive balisée a-t-elle été modifiée?
            ' Is the slide with the tag the one expected?

            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Return oReadyState
            End If

         Catch exWnd As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
         Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4413_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            ' Finn d'exécution du 'PreTest'
            ' End of the 'PreTest'
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
         End Try

      Finally
         oPresentation = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()
   End Function

#End Region

#Region " 5. Testing Actions "

   Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

      Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
      Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
      Dim nCompteurDeFormes As Integer = 0
      Dim bFindHierarchy As Boolean = False
      Dim bFindOrgChart As Boolean = False

      TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
      ' A new Result is assigned before any check, so the caller never sees values left from an
      ' earlier run.
      result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

      ' The active presentation is read before the Try, so an error here propagates without the
      ' Test_Error code.
      oPresentation = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActivePresentation
      Try
         Try
            ' Test si il n'y a qu’une seule zone SmartArt insérée dans la diapositive de titre 
            ' Is there one Smart Art only on the title page
            oSlide = oPresentation.Slides(3)
            ' Only slide 3 is inspected, the slide that InitComplete shows and tags. A SmartArt
            ' inside a content placeholder counts through its contained type, and a free SmartArt
            ' shape counts through its own type, so either form adds one.
            For i As Integer = 1 To oPresentation.Slides(3).Shapes.Count
               If oPresentation.Slides(3).Shapes(i).Type = MsoShapeType.msoPlaceholder AndAlso _
               oSlide.Shapes(i).PlaceholderFormat.ContainedType = MsoShapeType.msoSmartArt Then nCompteurDeFormes += 1
               ' A shape's type is either placeholder or SmartArt, never both, so one graphic is
               ' never counted twice by the two tests.
               If oSlide.Shapes(i).Type = MsoShapeType.msoSmartArt Then nCompteurDeFormes += 1
            Next
            ' No SmartArt on slide 3 gives response B and two or more give response C. The XML
            ' analysis runs only when the count is exactly one.
            If nCompteurDeFormes = 0 Then
               result.Score = 0
               result.Message = Me.Resources.GetStringValue("Html_Response_B")
               TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
               ' A failed grading still returns Ok. The state only says the test ran, while the
               ' score and message carry the verdict.
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If nCompteurDeFormes > 1 Then
               result.Score = 0
               result.Message = Me.Resources.GetStringValue("Html_Response_C")
               TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Analyse du contenu du fichier XML
            ' Analysing the content of the XML file
            AnalyseSmartArt(oPresentation, bFindHierarchy, bFindOrgChart)
            ' Test si il y a bien un hiérarchie inséré dans la diapositive de titre
            ' Is there a hierarchy in the page
            If Not bFindHierarchy Then
               result.Score = 0
               result.Message = Me.Resources.GetStringValue("Html_Response_D")
               TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Test si il y a bien un Organigramme
            ' Is there am organigramme in the page
            If Not bFindOrgChart Then
               result.Score = 0
               result.Message = Me.Resources.GetStringValue("Html_Response_E")
               TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
               Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 only when all four checks pass, otherwise 0.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

         Catch exWnd As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
         Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4413_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            ' Finn d'exécution du 'Test'
            ' End of the 'Test'
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
         End Try
      Finally
         oPresentation = Nothing
         oSlide = Nothing
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
      Return New ReadyState(ReadyState.EnuReadyState.Ok)
   End Function

#End Region

#Region " 6. Post-testing Actions "

   Public Overrides Function TestComplete() As ReadyState
      TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try

         ' Actions à la fin du test ; le comportement est complètement dépendant du type de test
         ' Tasks at the end of the test ; the behaviour is totally dependant of type of test

         ' Actions communes de fermeture
         ' Common tasks during closure
         Dim oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
         If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
            ' After a blocking error, the files in the working and template folders are closed as
            ' well. If that also fails, its state is returned in place of the original one.
            If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
               Dim oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
               If (oResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                  TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return oResult
               End If
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If

         ' Restauration des paramètres de la présentation
         ' Restoring the presentation parameters
         My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

         ' Fermeture du fichier contenant la correction
         ' Closing the file containing the correction
         My.Component.TestComplete.CloseWorkingFile(Me.Resources, CommonFileIndex.WorkingFileIndex1)

         ' Fermeture des fichiers créés pendant le Pretest
         ' Closing the files created during PreTest
         oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
         ' Reached after the presentation parameters were restored and the working file closed.
         ' The application parameters are restored only after this check, so a failure here
         ' returns without restoring them.
         If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If

         ' Restauration des paramètres de l'application
         ' Restoring the application parameters
         My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)


         ' Fermeture de tous les fichiers générés par l'UA dans les dossiers TEMPLATE et WORKING 
         ' Closing all the files generated by the AU in TEMPLATE and WORKING folders
         oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
         ' A failure here returns before QuitAppForHiddenPresentation runs.
         If (oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If


         ' Fermeture de l'application si elle est invisible
         ' Closing the application if it isn't visible
         My.Component.TestComplete.QuitAppForHiddenPresentation()

      Catch exWnd As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
         Me.GetType.ToString, ex)
         oEx.ErrorNumber = enuExceptionNumber.AU2x4413_TestComplete_Error
         Trace.TraceError("Error : " & oEx.ToString)
         ' Finn d'exécution du 'TestComplete'
         ' End of the 'TestComplete'
         TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw oEx
      End Try
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete()
   End Function

#End Region

#End Region

#Region "Private Methods"

   Private Sub AnalyseSmartArt(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef bHierarchyOk As Boolean, ByRef bOrganigramOk As Boolean)
      Dim oDoc As New XmlDocument()
      Dim oNMSM As XmlNamespaceManager = Nothing 'Permet de gérer les espaces de noms
      Dim oNav As XPath.XPathNavigator = Nothing 'Permet la navigation dans le fichier XML
      Dim oNodeIter As XPath.XPathNodeIterator = Nothing 'Permet de stocker la liste de noeud
      ' The XML copy has a fixed name in the working folder, so every run writes to the same path.
      Dim oPathFile As String = Me.Paths(Me.Resources) & "\PowerPoint.xml"
      Dim sSmartArtFileName As String = ""
      Dim sPredefinedLayoutName As String = ""
      Dim sPredefinedLayoutType As String = ""
      Dim nGotoElement As XPath.XPathNavigator = Nothing
      Dim oReaderXML As XmlReader = Nothing


      TraceHelp.DebutTrace(Me.GetType.ToString, "AnalyseSmartArt")

      ' SaveCopyAs writes the presentation as one flat XML package where each part is a pkg:part
      ' element named by its path. The open presentation keeps its own file.
      Try
         'On sauvegarde le document POWERPOINT sous un format XML
         'Save the document to XML
         oPresentation.SaveCopyAs(oPathFile, PpSaveAsFileType.ppSaveAsXMLPresentation)

         'On charge le document XML OpenXML dans le Document XmlDocument
         'OpenXML XML file is loaded in XmlDocument 
         oDoc.XmlResolver = Nothing
         ' The resolver was cleared just above, so loading fetches no external DTDs or entities.
         oDoc.Load(oPathFile)

         'Initialise le .Net Framework avec l'espace de nom 
         'Initialization of the .Net Framework with the name space
         oNMSM = New XmlNamespaceManager(oDoc.NameTable)
         'Ajoute l'espace de nom qui sera utiliser dans les requetes XPath
         'We add a name that will be using in XPATH queries
         oNMSM.AddNamespace("pkg", oDoc.DocumentElement.NamespaceURI)

         'Création de l'objet de navigation dans le document XML
         'Creation of the object of navigation in the XML document
         oNav = oDoc.CreateNavigator()

         'On définit une requête XPath pour récupérer les XmlDatas
         'We define a XPATH query to select the XmlData
         oNodeIter = oNav.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/_rels/slide3.xml.rels']/pkg:xmlData", oNMSM)

         ' When slide 3 has no relationship part or no diagramLayout entry, no layout file name is
         ' found. Both flags then come out false and Test reports response D.
         If oNodeIter.MoveNext Then
            'Lecture du fichier XML
            'We read the XML file
            oReaderXML = oNodeIter.Current.ReadSubtree()
            While oReaderXML.Read

               'Test si l'élément courant est de type élément
               'Test if the current element is an element type
               If XmlNodeType.Element = oReaderXML.NodeType Then
                  ' Only the first diagramLayout relationship is used. With exactly one SmartArt
                  ' on the slide there is one such relationship.
                  If oReaderXML.Name = "Relationship" AndAlso _
                  oReaderXML.GetAttribute("Type") = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/diagramLayout" Then
                     'Récuperer l'attribut target et 
                     'We retrieve the 'target''s attribute and 
                     sSmartArtFileName = oReaderXML.GetAttribute("Target")
                     ' The target is relative to /ppt/slides/, so "../diagrams/layout1.xml"
                     ' becomes "/ppt/diagrams/layout1.xml", the part name used in the flat XML
                     ' package. Every "../" in the target is replaced, not only the first.
                     sSmartArtFileName = sSmartArtFileName.Replace("../", "/ppt/")
                     Exit While
                  End If
               End If
            End While
         End If
         'Ajoute l'espace de nom qui sera utiliser dans les requetes XPath
         'We add a name that will be using in XPATH queries
         oNodeIter = oNav.Select("/pkg:package/pkg:part[@pkg:name='" & sSmartArtFileName & "']/pkg:xmlData", oNMSM)
         If oNodeIter.MoveNext Then
            ' Moves from the xmlData node to the root element of the layout part. The return value
            ' is not checked, so if there is no child element the navigator stays on xmlData.
            oNodeIter.Current.MoveToChild(XPath.XPathNodeType.Element)
            ' The dgm prefix is taken from the layout's own declarations, so the catLst query
            ' below uses whatever namespace URI the file binds to it.
            oNMSM.AddNamespace("dgm", oNodeIter.Current.GetNamespace("dgm"))

            'Récuperer l'attribut target et 
            'We retrieve the 'target' 's attribute 
            sPredefinedLayoutName = oNodeIter.Current.GetAttribute("uniqueId", "")
            ' Strips the standard layout URN, so
            ' "urn:microsoft.com/office/officeart/2005/8/layout/orgChart1" becomes "orgChart1". A
            ' layout id without that prefix keeps its full text and fails the org chart check.
            sPredefinedLayoutName = sPredefinedLayoutName.Replace("urn:microsoft.com/office/officeart/2005/8/layout/", "")

            nGotoElement = oNodeIter.Current.SelectSingleNode("dgm:catLst", oNMSM)
            If Not nGotoElement Is Nothing Then
               If nGotoElement.MoveToChild(XPath.XPathNodeType.Element) Then
                  ' Only the first category in catLst is read. A layout whose hierarchy category
                  ' is not listed first is not counted as a hierarchy.
                  sPredefinedLayoutType = nGotoElement.GetAttribute("type", "")
               End If
            End If
         End If

         ' Both comparisons are exact and case sensitive. Test checks the hierarchy flag first, so
         ' a non-hierarchy layout gives response D even when the name matches.
         bHierarchyOk = (sPredefinedLayoutType = "hierarchy")
         bOrganigramOk = (sPredefinedLayoutName = "orgChart1")

      Catch ex As WindowsApplicationException
         TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSmartArt")
         Throw
      Catch ex As Exception
         Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du fichier XML", ex)
         oEx.ErrorNumber = enuExceptionNumber.AU2x4413_AnalyseSmartArt_Error
         Trace.TraceError("Error : " & oEx.ToString)
         TraceHelp.FinTrace(Me.GetType.ToString, "AnalyseSmartArt")
         Throw oEx
      Finally
         oDoc = Nothing
         oNMSM = Nothing
         oNav = Nothing
         oNodeIter = Nothing
         nGotoElement = Nothing
         oReaderXML = Nothing
      End Try

   End Sub


#End Region

End Class
