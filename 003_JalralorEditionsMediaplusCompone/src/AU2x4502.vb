Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Friend Class AU2x4502
    Inherits V1.AssignedUnit.Manager
    'Gestion des erreurs
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' There is one number per phase and per helper, set on wrapped exceptions, so a logged
        ''' error shows which step failed. The values run consecutively from 2031777 to 2031784.
        ''' </summary>
        AU2x4502_PreInit_Error = 2031777
        AU2x4502_Init_Error = 2031778
        AU2x4502_InitComplete_Error = 2031779
        AU2x4502_PreTest_Error = 2031780
        AU2x4502_Test_Error = 2031781
        AU2x4502_TestComplete_Error = 2031782
        AU2x4502_TextBox_Error = 2031783
        AU2x4502_AreaNOK_Error = 2031784

    End Enum
    ''' <summary>
    ''' PreInit sets this, Init extends it through SaveParamPresentation, and both restores in
    ''' TestComplete read it. It stays Nothing when PreInit returns early, so the restores
    ''' depend on PreInit having completed on this same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    'Gestion des objets avant CustomTasks
    Private iShapecount As Integer
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' CType throws InvalidCastException if the base field holds anything other than
    ''' Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Methode appelée juste avant la mise à disposition du fichier à l'utilisateur
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Vérification de l'ouverture de PowerPoint
            Dim Readystate As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' An early return skips saving the application parameters and MyBase.PreInit,
            ' leaving pioUserParameters as Nothing.
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return Readystate
            End If
            'effacer le dossier modèle de Medisplus VBA
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Vérification si la boite de dialogue est fermee
            Readystate = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return Readystate
            End If
            'List des taches Communes
            Call My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, Resources)
            'Sauvegarde des params de PPT
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_PreInit_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Méthode lancée avant la mise a disposition du fichier a l'utilisateur
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>* Cette fonction effectue la creation et la copie de fichier dans le dossier de l'utilisateur
    '''</para>
    ''' <para>* Enregistre l'etat des options d'affichage de la fenetre PowerPoint</para>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim FolderPairs As FolderInfos
        Dim myFileInfo As FileInfos
        Dim DestinationFolder As FolderInfos
        Dim Output As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'creation des dossiers
            FolderPairs = New FolderInfos()
            FolderPairs.SourceFolder = Paths.SourceFilePath
            FolderPairs.DestinationFolder = Paths(Resources)
            ' The key File_DestinationName_1 is also used to open the file below and to locate
            ' it in PreTest. All three must read the same key, or PreTest looks for a
            ' different file.
            myFileInfo = New FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            FolderPairs.FileInfosList.Add(myFileInfo)
            'copie des dossiers dans le dossier de l'utilisateur
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderPairs)
            My.Component.ApplicationManager.Application.Activate()
            'Ouvrir le fichier
            Output = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(FolderPairs.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            'Mettre la fenetre en etat normal
            If Not Output Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowNormal
            'Sauvegarder les param pres modification 
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'List des taches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_Init_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appEx
        Finally
            ' Setting these to Nothing only drops the references. The opened presentation
            ' stays open for the learner.
            FolderPairs = Nothing
            myFileInfo = Nothing
            DestinationFolder = Nothing
            Output = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tagger des objets
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>							 </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim Tag As New Tools.Tag()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' With no presentation open, nothing is tagged or saved, and the phase still
            ' reports the base state.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                For index As Integer = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                    'Pour toutes les slides
                    My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, index, False)
                Next
                'Se placer sur la 1ere slide
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
                'CustomTask : Tagger les shapes de SlideMaster
                Me.iShapecount = Tag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
                'CustomTask : Tagger les layouts de SlideMaster
                Tag.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
                'CustomTasks : Tagger les CustomLayouts d'un SlideMaster
                Tag.TagSlideMasterLayout(My.Component.ApplicationManager.Application.ActivePresentation.Designs(1).SlideMaster.CustomLayouts(1))
                ' CustomLayouts(1) and (2) are the same two layouts that Test checks with
                ' AreaNOK. Changing the indexes here means changing them there too.
                Tag.TagSlideMasterLayout(My.Component.ApplicationManager.Application.ActivePresentation.Designs(1).SlideMaster.CustomLayouts(2))
                'Sauvegarder le fichier
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appEx
        Finally
            Tag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Cette methode est appelee avant le test du fichier modifie par l'utilisateur
    ''' </summary>
    ''' <returns>ReadyState read only property</returns>
    ''' <remarks>
    ''' <para>Vérification du nom de la présentation</para>
    ''' <para>Vérification que le bon fichier est actif</para>
    ''' <para>Verification des commentaires de toutes les presentations</para>
    ''' <para>Vérification du nombre de slides</para>
    ''' <para>Vérification du nombre de designs</para>
    ''' <para>Vérification du tag de tous les objets du SlideMaster de la presentation exemple</para>
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim Input As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'List des taches Communes
            Dim Readystate As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
            'Activer le logiciel
            My.Component.ApplicationManager.Activate()
            'ouvrir la presentation exemple
            Readystate = My.Component.PreTest.GetPresentation(Resources, Input, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), (CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")))))
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
            'Test si la presentation d'exemple est active
            Readystate = My.Component.PreTest.IsPresentationActive(Resources, Input)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
            'Verification de tous les commentaires
            Readystate = My.Component.PreTest.TagOk(Resources, Input)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
            'Verification du nombre de Slides
            Readystate = My.Component.PreTest.SlidesOk(Resources, Input, 5)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
            'Verification du nombre de Designs 
            Readystate = My.Component.PreTest.NumberDesignsOk(Resources, Input, 2)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
            'Vérification du nombre d'éléments dans le Design
            Readystate = My.Component.PreTest.TagShapesDesignsOk(Resources, Input, iShapecount)
            If Not Readystate.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return Readystate
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_PreTest_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appEx
        Finally
            Input = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cette méthode effectue les tests d'acquisition d'une note et lance les messages utilisateurs associés
    ''' </summary>
    ''' <param name="result">Structure de retour</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' <para>Vérification de la présence du titre dans le layout 1</para>
    ''' <para>Vérification de la présence du titre dans le layout 2</para>
    ''' <para>Vérification de l'absence de zones de texte sur les slides</para>
    ''' <para>Vérification du décochage du numéro de slides sur la première slide</para>
    ''' <para>Vérification du cochage du numéro de slides sur les autres slides</para>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oCustomLayout As CustomLayouts = Nothing
        Dim isExist As Boolean = False
        Dim objPresentation As Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' This is assigned before anything can fail, so the caller's result is always
        ' replaced, even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This is read outside the Try, so a failure here propagates without the Test_Error
        ' number. Test grades whatever presentation is active. PreTest's IsPresentationActive
        ' check runs before it.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            'Verification de la presence du titre dans le 1er layout du design
            oCustomLayout = objPresentation.Designs(1).SlideMaster.CustomLayouts
            ' AreaNOK returns True when it finds a shape carrying the tag, so Not here means
            ' the title area is missing from layout 1. The value from resource Var_TagN°1-1
            ' must equal a shape's "Identite" tag exactly. Otherwise every learner fails with
            ' Html_Response_B.
            If Not AreaNOK(oCustomLayout, 1, CType(Resources, V1.ResourceManager).GetStringValue("Var_TagN°1-1")) Then
                ' Scoring is all or nothing. The first failing check sets 0 with its own
                ' message and returns Ok, so later checks are never reached and the learner
                ' sees one message at a time. The order of the checks therefore decides which
                ' feedback appears.
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'Verification de la presence du titre dans le 2e layout du design
            If Not AreaNOK(oCustomLayout, 2, CType(Resources, V1.ResourceManager).GetStringValue("Var_TagN°1-2")) Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'Verification de l'absence de zones de textes sur les slides de la presentation
            If TextBox(objPresentation) Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'Verification que dans les autres slides, "Afficher numeros de diapositive" est coche
            For index As Integer = 2 To objPresentation.Slides.Count
                ' Only msoFalse fails here, and only msoTrue fails on slide 1 below. Any other
                ' MsoTriState value passes both checks. This loop starts at 2 and runs before
                ' the slide 1 check, so a file wrong on both gets Html_Response_C, not D.
                If objPresentation.Slides(index).HeadersFooters.SlideNumber.Visible = MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
                End If
            Next
            'Verification de "Afficher numeros de diapositive" est decoche sur la slide 1
            If objPresentation.Slides(1).HeadersFooters.SlideNumber.Visible = MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            'Note reussie
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_Test_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appEx
        Finally
            objPresentation = Nothing
            oCustomLayout = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Méthode lancée après l'achèvement du test du fichier modifié par l'utilisateur et avant la fermeture du logiciel
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' <para>Fermeture des documents du dossier utilisateur</para>
    ''' <para>Restaurer les parametres de l'application</para>
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'List des taches Communes
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok state from the common tasks returns before parameters are restored or
            ' files are closed. Only Broke also closes the files in the user folders, and if
            ' that close fails, its state is returned instead.
            If Not ReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                If ReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    'Fermeture de tous les fichiers dans le dossier utilisateur
                    Dim CloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not CloseState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return CloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
            'restorer les parametres de la presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermer tous les fichiers ouverts
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not ReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
            'restorer les parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            'Fermeture de tous les fichiers dans le dossier utilisateur
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not ReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
            'quitte l app si TestComplete(hiddenPresentation=true)
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Vérification de la présence de la zone de titre sur les sldie
    ''' </summary>
    ''' <param name="oCustomLayouts">CustomLayouts</param>
    ''' <param name="nNumCustomLayout">Numéro du CustomLayout</param>
    ''' <param name="sTag">Balise recherché</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Private Function AreaNOK(ByVal oCustomLayouts As CustomLayouts, ByVal nNumCustomLayout As Integer, ByVal sTag As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString(), "AreaNOK")
        Try
            ' Any match returns True at once, so scanning from the last shape down gives the
            ' same result as scanning up. A layout with no shapes returns False. An index
            ' beyond the layout count throws and is wrapped as AreaNOK_Error.
            For index As Integer = oCustomLayouts(nNumCustomLayout).Shapes.Count To 1 Step -1
                If oCustomLayouts(nNumCustomLayout).Shapes(index).Tags("Identite") = sTag Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "AreaNOK", "True")
                    Return True
                End If
            Next
            TraceHelp.FinTrace(Me.GetType().ToString(), "AreaNOK", "False")
            Return False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "AreaNOK")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la vérification de la fonction AreaNOK du point : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_AreaNOK_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "AreaNOK")
            Throw appEx
        End Try
    End Function

    ''' <summary>
    ''' Vérifie l'absence de zones de texte sur les slides
    ''' </summary>
    ''' <param name="oPresentation">Presentation</param>
    ''' <returns>Boolean ou exception</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function TextBox(ByVal oPresentation As Presentation) As Boolean
        Dim tag As New Tools.Tag
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TextBox")
        Try
            'Workaround pour parcourir les slides
            For indexSlide As Integer = 1 To oPresentation.Slides.Count
                'Workaround pour parcourir les shapes
                For indexShape As Integer = 1 To oPresentation.Slides(indexSlide).Shapes.Count
                    ' And, unlike AndAlso, evaluates both sides, so CheckTag runs on every
                    ' shape, text box or not, and any exception it raises surfaces as
                    ' TextBox_Error. A shape counts only when CheckTag is true and its type is
                    ' msoTextBox. The first such shape on any slide ends the scan with True.
                    If tag.CheckTag(oPresentation.Slides(indexSlide).Shapes(indexShape), "") And oPresentation.Slides(indexSlide).Shapes(indexShape).Type = MsoShapeType.msoTextBox Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TextBox", "True")
                        Return True
                    End If
                Next
            Next
            TraceHelp.FinTrace(Me.GetType().ToString(), "TextBox", "False")
            Return False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TextBox")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException( _
                                "Une erreur est survenue durant la vérification de la fonction TextBox du point : " & Me.GetType().ToString(), _
                                ex)
            appEx.ErrorNumber = CType(enuExceptionNumber.AU2x4502_TextBox_Error, Integer)
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TextBox")
            Throw appEx
        End Try
    End Function
End Class
