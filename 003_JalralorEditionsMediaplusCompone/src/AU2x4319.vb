' Drives one PowerPoint exercise through the base manager's phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit runs the install and dialog checks, empties the template
' folder and stores the result of SaveParamApplication in pioUserParameters. Init copies two
' resource-named files into the working folder, opens the first one and passes the same object to
' SaveParamPresentation and FinalTasks. PreTest runs helper checks on that presentation, and Test
' scores slide 4 as 0 or 100 from its shapes and from a flat XML copy read by ImageXML.
' TestComplete hands pioUserParameters to the two Restore helpers, so PreInit has to reach its
' last step before Init and TestComplete run. Each phase rethrows WindowsApplicationException
' unchanged and wraps any other exception under its own number from enuExceptionNumber.
Imports System.Xml.XPath
Imports System.Xml
Imports OfficePowerpoint = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Handler = Jalralor.Editions.Mediaplus.Client.Plugin.Base

Friend Class AU2x4319
    Inherits Handler.V1.AssignedUnit.Manager

    'Constantes contenant les numéros d'erreurs
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value, and each later member is one more than the
        ''' one before it: Init_Error is 2031680, InitComplete_Error is 2031681 and so on up to
        ''' ImageXML_Error at 2031685. Inserting a member in the middle shifts every number after
        ''' it.
        ''' </summary>
        AU2x1319_PreInit_Error = 2031679
        AU2x1319_Init_Error
        AU2x1319_InitComplete_Error
        AU2x1319_PreTest_Error
        AU2x1319_Test_Error
        AU2x1319_TestComplete_Error
        AU2x1319_ImageXML_Error
    End Enum

    ''' <summary>
    ''' Set only in PreInit, from SaveParamApplication. If PreInit returns early with a non-Ok
    ''' state, or throws before that step, the field keeps its previous value, or Nothing on a fresh
    ''' instance, when Init and TestComplete use it.
    ''' </summary>
    Private pioUserParameters As UserParameters

#Region "members"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. The code reads three locations from it: SourceFilePath as the copy source,
    ''' Item(Resources) as the working folder and FullTemplatePath(Resources) as the template
    ''' folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Set(value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

    '------------------------------------------------------------------------
    ' Procédure PreInit : correspond à la phase "d'installation" de
    ' "l'acquis".
    ' Permet de vérifier une installation nécessaire au fonctionnement.
    '------------------------------------------------------------------------
    Public Overrides Function PreInit() As Handler.AssignedUnit.ReadyState
        ' The helper results are checked in order, and the first state that is not Ok is returned
        ' as is. The base PreInit runs only when every check passes.
        Dim oReturnReadyState As Handler.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            oReturnReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReturnReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturnReadyState
            End If

            ' The template folder is emptied after the install check but before the dialog check,
            ' so it is already cleared even when IsDialogBoxClosed then returns a state that is
            ' not Ok.
            Handler.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            oReturnReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReturnReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturnReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' The settings are captured here, before Init opens anything, and the later phases
            ' reuse this object.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oException)
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oLocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all checks passed. Every early return above skips the base call.
        Return MyBase.PreInit()
    End Function

    '------------------------------------------------------------------------
    ' Procédure Init : correspond à la phase "d'initialisation" de "l'acquis".
    ' Permet de mettre en place les fichiers et d'initialiser l'application.
    '------------------------------------------------------------------------
    Public Overrides Function Init() As Handler.AssignedUnit.ReadyState
        Dim oFileInfos As Handler.Component.FileInfos
        Dim oFolderInfos, oFolderInfos2 As Handler.Component.FolderInfos
        Dim oPresentation As OfficePowerpoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'copie des fichiers
            oFolderInfos = New Handler.Component.FolderInfos
            ' The copy goes from SourceFilePath to the working folder. PreTest later rebuilds the
            ' path of the presentation from this same working folder.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' File pair 1 is the presentation that is opened below. Destination name 2 is the text
            ' that ImageXML compares with the descr or name attribute of each picture on slide 4.
            oFileInfos = New Handler.Component.FileInfos(CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New Handler.Component.FileInfos(CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_SourceName_2"), CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' Both files are copied in a single FileCopy call that uses the list built above.
            Handler.Component.FileSystem.FileCopy(oFolderInfos)

            My.Component.ApplicationManager.Application.Activate()

            ' Per the PowerPoint interop signature, the arguments are ReadOnly False, Untitled
            ' False and WithWindow True. GetFullPath turns the combined working path into an
            ' absolute one before Open.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_DestinationName_1"))), False, False, True)
            ' The window is maximized only when Open returned a presentation. The two helper calls
            ' below run either way.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = OfficePowerpoint.PpWindowState.ppWindowMaximized
            End If

            ' This call comes after the presentation is open and uses the object that PreInit
            ' filled.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Paths, pioUserParameters)

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oException As Exception
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oLocalException
        Finally
            'libération des ressources
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos2 = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' As in PreInit, the base result is returned only after every step completed without
        ' throwing.
        Return MyBase.Init()
    End Function

    '------------------------------------------------------------------------
    ' Procédure InitComplete : correspond à la fin de la phase 
    ' d'"initialisation" de "l'acquis". Permet d'activer la vue désirée 
    ' quand l'application est initialisée.
    '------------------------------------------------------------------------   
    Public Overrides Function InitComplete() As Handler.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no presentation open, the slide activation and save are skipped without an
            ' error, and the base InitComplete result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Slide index 4 is the same slide that PreTest passes to SlidesOk and that Test
                ' and ImageXML inspect.
                My.Component.InitComplete.ActiveSlide(OfficePowerpoint.PpViewType.ppViewNormal, 4, True)
                ' Runs the built-in Save command on the active presentation once the view is set.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As System.Exception
            ' The message text is the same as in Init. Only ErrorNumber, here InitComplete_Error,
            ' tells the two phases apart.
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oLocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '------------------------------------------------------------------------
    ' Procedure PreTest : Effectue les actions requises avant le lancement 
    ' du test, lorsque l'utilisateur clique sur l'onglet test. Affiche un 
    ' message d'erreur si la procedure n'a pu être effectuée
    '------------------------------------------------------------------------
    Public Overrides Function PreTest() As Handler.AssignedUnit.ReadyState
        Dim oPresentation As OfficePowerpoint.Presentation = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()

        Try
            Dim oReadyState As Handler.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' oPresentation starts as Nothing and is then handed to GetPresentation together with
            ' the working folder path and File_DestinationName_1, which is the file Init opened.
            ' The checks that follow receive whatever presentation that call leaves in the
            ' variable.
            My.Component.ApplicationManager.Activate()

            'ouverture de la présentation
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Me.Resources), CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' IsPresentationActive, TagOk and SlidesOk all inspect the same presentation that
            ' GetPresentation obtained.
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If oReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Each check returns the first state that is not Ok, so later checks run only
            ' when earlier ones pass.
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            If oReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oException As Exception
            ' Wrapped with PreTest_Error. The Finally below only drops the local reference to the
            ' presentation.
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oLocalException

        Finally
            'libération des ressources
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is returned only when all four helper checks came back Ok.
        Return MyBase.PreTest()
    End Function

    '------------------------------------------------------------------------
    'Verifie si l'image sélectionné est correct.
    '------------------------------------------------------------------------
    Private Function ImageXML(ByVal oPresentation As OfficePowerpoint.Presentation, Optional ByRef bPicture As Boolean = False) As Integer
        ' Saves a copy of the presentation as a flat XML package and looks for the part of slide 4
        ' in it. Each p:pic element under that slide's shape tree is counted, and bPicture is set
        ' when a picture's cNvPr has descr or name equal to File_DestinationName_2. bPicture is
        ' only ever set to True, never back to False, so the caller must pass False.
        Dim oXmlDoc As New XmlDocument() 'XML
        Dim oNsm As XmlNamespaceManager = Nothing
        Dim oXPn As XPathNavigator = Nothing
        Dim oXPNodeIter As XPathNodeIterator = Nothing
        Dim oXPNodeIter2 As XPathNodeIterator = Nothing
        ' The file name is fixed, so every call writes to the same PowerPoint.xml in the working
        ' folder.
        Dim sFilepathandfilename As String = Me.Paths.Item(Me.Resources) & "\PowerPoint.xml"
        Dim iCount As Integer = 0 'nombre d'image dans la slide

        TraceHelp.DebutTrace(Me.GetType.ToString, "ImageXML")

        Try
            ' SaveCopyAs writes the copy without changing the path of the open presentation, and
            ' the copy includes any edits not yet saved.
            oPresentation.SaveCopyAs(sFilepathandfilename, OfficePowerpoint.PpSaveAsFileType.ppSaveAsXMLPresentation)

            ' With no resolver, Load does not fetch external DTDs or entities referenced by the
            ' exported file.
            oXmlDoc.XmlResolver = Nothing
            oXmlDoc.Load(sFilepathandfilename)
            oNsm = New XmlNamespaceManager(oXmlDoc.NameTable)
            ' Binding pkg to whatever namespace URI the root element has makes the XPath below
            ' independent of that URI.
            oNsm.AddNamespace("pkg", oXmlDoc.DocumentElement.NamespaceURI)
            oXPn = oXmlDoc.CreateNavigator()

            'navigue le XML
            'recupere le xmldata dans la slide4.xml, pr alller dans les shapes
            oXPNodeIter = oXPn.Select("/pkg:package/pkg:part[@pkg:name='/ppt/slides/slide4.xml']/pkg:xmlData", oNsm)
            ' If the package has no part named /ppt/slides/slide4.xml, nothing is counted and the
            ' method returns 0 with bPicture unchanged.
            If oXPNodeIter.MoveNext = True Then
                ' Moves to the first element child of xmlData, which is the slide's root element.
                ' The namespace lookup and the relative XPath below both start from that element.
                oXPNodeIter.Current.MoveToChild(XPathNodeType.Element)
                'récupere le namespace "p" dans le slide4.xml
                oNsm.AddNamespace("p", oXPNodeIter.Current.GetNamespace("p"))
                oXPNodeIter2 = oXPNodeIter.Current.Select("p:cSld/p:spTree", oNsm)
                ' If the slide has no p:cSld/p:spTree, the method also returns 0.
                If oXPNodeIter2.MoveNext = True Then
                    'creer un subtree oXrIter pour ciblé le contenu du nœud ciblé,ici pic
                    Dim oXrIter As XmlReader = oXPNodeIter2.Current.ReadSubtree
                    Do While oXrIter.Read
                        ' The match is on the qualified name, so it depends on the exported XML
                        ' using the prefix p. For example, two pictures on slide 4 give iCount =
                        ' 2.
                        If oXrIter.Name = "p:pic" And oXrIter.NodeType = XmlNodeType.Element Then
                            iCount += 1
                            ' Two reads step to p:nvPicPr and then to its first child, p:cNvPr. If
                            ' any other node comes between them, the Name check below fails, and
                            ' the picture is counted but never matched.
                            oXrIter.Read()
                            oXrIter.Read()
                            'récupere le descr et name des images placées dans les slides
                            If oXrIter.Name = "p:cNvPr" AndAlso (oXrIter.GetAttribute("descr") = CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_DestinationName_2") Or oXrIter.GetAttribute("name") = CType(Resources, Handler.V1.ResourceManager).GetStringValue("File_DestinationName_2")) Then
                                bPicture = True
                            End If
                        End If
                    Loop

                End If
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ImageXML", "iCount")
            ' For example, one picture matching the resource text returns 1 with bPicture True,
            ' and a slide with no pictures returns 0.
            Return iCount

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ImageXML")
            Throw
        Catch oException As Exception
            ' Wrapped with ImageXML_Error. The caller, Test, rethrows the resulting
            ' WindowsApplicationException unchanged.
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ImageXML du point : " & Me.GetType.ToString, oException)
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_ImageXML_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ImageXML")
            Throw oLocalException
        Finally
            'libere les ressources
            oXmlDoc = Nothing
            oNsm = Nothing
            oXPn = Nothing
            oXPNodeIter = Nothing
            oXPNodeIter2 = Nothing
        End Try
    End Function

    '------------------------------------------------------------------------
    ' Procedure Test : Effectue le contrôle de validation du test
    '------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Handler.AssignedUnit.ReadyState
        Dim oPresentation As OfficePowerpoint.Presentation = Nothing
        Dim iCount As Integer = 0
        Dim bPicture As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before the Try, and ActivePresentation is read outside it, so an
        ' exception on that read reaches the caller without being wrapped.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            'verifie si le nombre d'image dans la slide 4 est correct
            If oPresentation.Slides.Item(4).Shapes.Count = 0 Then
                ' Every failing branch sets Score to 0 and still returns Ok. Ok means
                ' grading completed, and the score carries the outcome, which is only ever 0
                ' or 100.
                result.Score = 0
                result.Message = CType(Resources, Handler.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Handler.AssignedUnit.ReadyState(Handler.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Shapes are indexed from 1. The first embedded or linked OLE object found on slide 4
            ' ends grading with Html_Response_C, before the XML copy is made.
            For Y As Integer = 1 To oPresentation.Slides.Item(4).Shapes.Count
                If oPresentation.Slides.Item(4).Shapes(Y).Type = Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject Or oPresentation.Slides.Item(4).Shapes(Y).Type = Microsoft.Office.Core.MsoShapeType.msoLinkedOLEObject Then
                    'si objet OLE incorporé ou lié, renvoyé message erreur
                    result.Score = 0
                    result.Message = CType(Resources, Handler.V1.ResourceManager).GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Handler.AssignedUnit.ReadyState(Handler.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            '------- Check XML file ---------
            iCount = ImageXML(oPresentation, bPicture)

            ' The order of the branches decides the message. With two pictures the result is B
            ' even if one of them matches, one picture that does not match gives A, and a slide
            ' whose shapes include no p:pic also gives A.
            If iCount = 0 Then
                result.Score = 0
                result.Message = CType(Resources, Handler.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Handler.AssignedUnit.ReadyState(Handler.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iCount > 1 Then
                result.Score = 0
                result.Message = CType(Resources, Handler.V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Handler.AssignedUnit.ReadyState(Handler.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf bPicture = False Then
                result.Score = 0
                result.Message = CType(Resources, Handler.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Handler.AssignedUnit.ReadyState(Handler.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when exactly one picture on slide 4 matched File_DestinationName_2.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oException As Exception
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oException)
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oLocalException
        Finally
            'libération des ressources
            oPresentation = Nothing
        End Try
        ' Unlike the other phases, Test returns a new Ok state instead of the base result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Handler.AssignedUnit.ReadyState(Handler.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '------------------------------------------------------------------------
    'Effectue les tâches nécessaires à la clôture du test
    '------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Handler.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The CommonTasks result is checked first, and none of the restore or close steps
            ' below run unless it is Ok.
            Dim OReturnReadyState As Handler.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If OReturnReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers closing the files in the working and template
                ' folders before returning. Any other state that is not Ok is returned
                ' unchanged.
                If OReturnReadyState.ReadyState = Handler.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Handler.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OReturnReadyState
            End If

            ' Presentation settings are restored before the working file is closed, and
            ' application settings afterwards. A state that is not Ok from CloseOtherFiles or
            ' CloseAllFilesInJalralorFolders stops the remaining steps, so RestoreParamApplication
            ' is skipped if CloseOtherFiles returns such a state.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' The result of this call is not checked. The argument 1 is passed as is.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            OReturnReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If OReturnReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OReturnReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            OReturnReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If OReturnReadyState.ReadyState <> Handler.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return OReturnReadyState
            End If

            ' This is the last step, and it runs only after the folder files were closed with an
            ' Ok result.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oLocalWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oException As Exception
            Dim oLocalException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            ' Wrapped with TestComplete_Error.
            oLocalException.ErrorNumber = enuExceptionNumber.AU2x1319_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oLocalException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oLocalException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base result is returned only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function

End Class
