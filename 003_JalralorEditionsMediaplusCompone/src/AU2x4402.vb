Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Class AU2x4402
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " variables "

    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Enumers "

    ''' <summary></summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Values run upward from 2031724, so PreInit is 2031724, Init 2031725, InitComplete
        ''' 2031726 and PreTest 2031727.
        ''' </summary>
        AU2x4402_PreInit_Error = 2031724
        AU2x4402_Init_Error
        AU2x4402_InitComplete_Error
        AU2x4402_PreTest_Error
        ''' <summary>
        ''' Test is set to PreTest + 2, so it is 2031729 and TestComplete follows as 2031730; this
        ''' class never assigns 2031728.
        ''' </summary>
        AU2x4402_Test_Error = AU2x4402_PreTest_Error + 2
        AU2x4402_TestComplete_Error

    End Enum

#End Region

#Region " property "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' pioPaths is held as the base type; CType throws InvalidCastException if it holds a
            ' Paths of any other type than the PowerPoint one.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methodes Public "

#Region " Methodes Overrides "

#Region " PreInit "

    ''' <summary> _
    ''' Méthode exécuté avant l'initialisation de l'AU _
    ''' </summary> 
    ''' <returns> _
    ''' Un enum qui indique si l'AU est prête, si le client doit la forcer ou si elle doit être annulé et pourquoi _
    ''' </returns> 
    ''' <remarks> _
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Each check returns its non-Ok result at once, so later steps run only once the
        ' application is installed and no dialog box is open. pioUserParameters is filled only
        ' when every step succeeds, and Init and TestComplete pass it on, so they depend on
        ' PreInit having reached that point.
        Try

            'Vérification que l'application est installé 
            Dim oResult As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ''vider le dossier jalralorTemplates
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            '' Vérifie qu'aucune fenêtre de dialogue n'est ouverte
            oResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ''Faire les tâches qui sont nécessaires à cette AU 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources)

            ''sauvegarder les paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ' A WindowsApplicationException is rethrown with Throw, which keeps its stack trace
            ' and its own ErrorNumber; only other exceptions get wrapped with the phase number
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'On lance l'exception 
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped here so the caller always receives a
            ' WindowsApplicationException carrying AU2x4402_PreInit_Error.
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x4402_PreInit_Error
            Trace.TraceError("Error : " & exWinApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ''On lance l'exception ( c'est toujours la même création ) 
            Throw exWinApp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ''Ne pas mettre à jour ce fichier 

        Return MyBase.PreInit()
    End Function


#End Region

#Region " Init "
    ''' <summary> _
    ''' Méthode exécuté avant le chargement de l'AU dans le client _
    ''' </summary> 
    ''' <returns> _
    ''' Un enum qui indique si l'AU est prête, si le client doit la forcer ou si elle doit être annulé et pourquoi _
    ''' </returns> 
    ''' <remarks> _
    ''' </remarks>
    Public Overrides Function Init() As ReadyState

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim fInfos As FolderInfos
        Dim oPresentation As Presentation = Nothing

        ''Ne pas mettre à jour ce fichier 
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Travail sur les dossiers 
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath()
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name from File_DestinationName_1 is reused when opening the file
            ' here and when PreTest finds the presentation, so all three must stay the same key.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Presentations.Open below, which opens the copy in the
            ' destination folder and not the source file.
            FileSystem.FileCopy(oFolderInfos)

            ' ouvrir le document sur lequel vas travailler l'apprenant 
            My.Component.ApplicationManager.Application.Activate()
            ' The fourth argument of Presentations.Open is WithWindow; True opens the presentation
            ' in a visible window. ReadOnly is left at its default, so the learner can edit and
            ' save the copy.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), , , True)

            ' ' Maximise the window to full screen
            If Not oPresentation Is Nothing Then
                ' This maximises whichever window is active, on the assumption that the
                ' presentation just opened is the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '' Sauvegarder les paramètres de la présentation 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ''Faire les tâches qui sont nécessaires à cette AU 
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch exWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ''On lance l'exception
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x4402_Init_Error
            Trace.TraceError("Error : " & exWinApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ''On lance l'exception ( c'est toujours la même création ) 
            Throw exWinApp

        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            fInfos = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ''Ne pas mettre à jour ce fichier
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "

    ''' <summary> _
    ''' Méthode exécuté après le chargement de l'AU dans le client _
    ''' </summary> 
    ''' <returns> _
    ''' Un enum qui indique si l'AU est prête, si le client doit la forcer ou si elle doit être annulé et pourquoi _
    ''' </returns> 
    ''' <remarks> _
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Both catch clauses below reuse these variables, and their declared types act as filters:
        ' the first catches WindowsApplicationException, the second every other exception.
        Dim exWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
        Dim ex As System.Exception
        Try
            ' With no presentation open, the slide positioning, tagging and save are skipped
            ' without error and the base result is returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Slide 4 here must match the slide that TagShapes tags and the slide Test checks
                ' with CheckPresentationShape.
                Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                ' Faire les tâches d'initialisation du component 
                My.Component.InitComplete.CommonTasks(oPresentation)
                ' Se placer sur le slide numéro 4 
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 4, True)
                ' Poser un tag sur toutes les shapes 
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
                ' Enregister directement l'élève 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch exWinApp

            'On lance l'exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex

            ' Trace de l'exception 
            exWinApp = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x4402_InitComplete_Error ' error number 
            Trace.TraceError("Error : " & exWinApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On lance l'exception ( c'est toujours la même création )
            Throw exWinApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "
    ''' <summary> _
    ''' Méthode exécuté avant le test de l'AU par le client , elle ne sert qu'au prérequis du test  _
    ''' </summary> 
    ''' <returns> _
    ''' Un enum qui indique si l'AU est prêt à être testé, si le client doit la forcer ou si elle doit être annulé et pourquoi _
    ''' </returns> 
    ''' <remarks> _
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches de Pretest commune 
            Dim oResult As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '   Activer le client jalralor 
            My.Component.ApplicationManager.Activate()

            '   Récupérer la présentation 
            oResult = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation must find a presentation before the active, tag and slide checks,
            ' because each of them reads oPresentation.
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '   Est-ce la  présentation active ?
            oResult = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '   Tag OK ?
            oResult = My.Component.PreTest.TagOk(Resources, oPresentation)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            '   Slide OK ?
            oResult = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
        Catch exWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ''On lance l'exception 
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x4402_PreTest_Error
            Trace.TraceError("Error : " & exWinApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ''On lance l'exception ( c'est toujours la même création ) 
            Throw exWinApp

        Finally
            ' Libérer la mémoire de la variable oPresentation 
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ''Ne pas mettre à jour ce fichier 
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary> _
    ''' Méthode exécuté avant le test de l'AU par le client, à ce niveau on sait que toutes les prévalidations ont été effectuées  _
    ''' </summary> 
    ''' <returns> _
    ''' Un enum qui indique si l'AU est testée, si le client doit tenir compte du résultat pour le score ou non et si l'AU est bloqué et pourquoi _
    ''' </returns> 
    ''' <remarks> _
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pio as New Tools.Common
		Dim oTagTools As New Tools.Tag
        Dim pioPresentation As Presentation = Nothing
		Dim listGraph As List(Of Tools.Common.GraphResult) = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        

        ' result is replaced before anything else. The ActivePresentation read that follows is
        ' outside the Try, so an error there is not wrapped with AU2x4402_Test_Error.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Récupérer la presentation active 
        pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            '  ' Test ' 

            'Compte le nombre de Graphiques '
            listGraph = pio.GetGraphCount(pioPresentation, -1)

            'Un et juste un Graphique '
            If listGraph.Count <> 1 Then
                ' Zero charts and two or more charts both end here with score 0 and
                ' Html_Response_A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Graphique avec le tag Identité ''
            If Not oTagTools.CheckPresentationShape(pioPresentation, 4, Resources.GetStringValue("Var_TagName"), True).ShapeFound Then
                ' The single chart must also be the shape on slide 4 that carries the Var_TagName
                ' tag; otherwise it is treated the same as a wrong chart count.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Seul graphique sélectionner
            If My.Component.ApplicationManager.Application.ActiveWindow.Selection.Type <> PpSelectionType.ppSelectionShapes Then

                ' Selected text, a slide or nothing selected at all gives Html_Response_B, which
                ' separates "chart present but not selected" from the chart errors above.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                Try
                    ' The selection must be one shape whose "Identite" tag is Var_TagName; the
                    ' chart selected with other shapes fails too.
                    If My.Component.ApplicationManager.Application.ActiveWindow.Selection.ShapeRange.Count <> 1 _
                    OrElse My.Component.ApplicationManager.Application.ActiveWindow.Selection.ShapeRange.Tags("Identite") <> Resources.GetStringValue("Var_TagName") Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Catch ex As ArgumentOutOfRangeException
                    ' An ArgumentOutOfRangeException from reading the selection is graded as a
                    ' selection failure rather than raised as a test error.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End Try
            End If


            ' This point is reached only after all three checks above have passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch exWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ''On lance l'exception 
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x4402_Test_Error
            Trace.TraceError("Error : " & exWinApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            ''On lance l'exception ( c'est toujours la même création ) 
            Throw exWinApp

        Finally

            ' libérer la mémoire des variables 
            pioPresentation = Nothing
			pio = Nothing
            oTagTools = Nothing
            listGraph = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok means the test ran; pass or fail is carried by result.Score, and the failure
        ' branches above also return Ok.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary> _
    ''' Méthode exécuté après le test de l'AU par le client  _
    ''' </summary> 
    ''' <returns> _
    ''' Un enum qui indique si l'AU est prêt à être retestée et pourquoi _
    ''' </returns> 
    ''' <remarks> _
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The steps keep this order: presentation settings are restored while the working file is
        ' still open, then the working file and other files are closed, then the application
        ' settings are restored, then the folders are cleared of open files.
        Try

            ' Tâche de Testcomplete commune 
            Dim oResult As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Certaine mises à jour peuvent revenir comme non disponible
                If oResult.ReadyState = ReadyState.EnuReadyState.None Then
                    ' When the update is not available, files in both folders are still closed. A
                    ' failure to close is returned in place of the original result, and the
                    ' original result is returned otherwise.
                    Dim oResultClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not oResultClose.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResultClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Restaurer les paramètres de la présentation 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermer le document de travail 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les documents restants 
            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If


            'Restaurer les param de l'utilisateur 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermer les fichiers contenus dans contenu et jalralorTemplate 
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not oResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Quitter l'application si elle était en mode invisible 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch exWinApp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ''On lance l'exception 
            Throw

        Catch ex As Exception
            Dim exWinApp As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU2x4402_TestComplete_Error
            Trace.TraceError("Error : " & exWinApp.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ''On lance l'exception ( c'est toujours la même création ) 
            Throw exWinApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ''Ne pas mettre à jour ce fichier 
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#End Region

End Class
