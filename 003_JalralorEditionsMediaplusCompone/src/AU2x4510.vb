Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Friend Class AU2x4510
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations publiques"

    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Later members number upward from here: Init_Error is 2031896 and TestComplete_Error
        ''' is 2031900. Inserting or reordering members shifts those numbers.
        ''' </summary>
        AU2x4510_PreInit_Error = 2031895
        AU2x4510_Init_Error
        AU2x4510_InitComplete_Error
        AU2x4510_PreTest_Error
        AU2x4510_Test_Error
        AU2x4510_TestComplete_Error
    End Enum
#End Region

#Region "Propriétés  privées"

    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés  privées"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field is cast to Component.Paths. If it holds an object of another
            ' type, any read here throws.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes publiques"

#Region "PreInit"
    ''' <summary>
    ''' Phase de pré-initialisation de l'activité .
    ''' </summary>
    ''' <returns>Un objet ReadyState permettant de savoir si l'étape suivante
    ''' peut être lancée.</returns>
    ''' <remarks>Cette étape permet d'effectuer des tests avant le lancement de l'initialisation
    ''' de l'activité, comme par exemple : Version de l'application installée ,
    ''' verification de l'existence des applications nécessaires ....</remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim rState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' si la version de l'application n'est pas la bonne 
            rState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rState
            End If


            'vidage du répertoire contenant les templates powerpoint
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' si la fenêtre de dialogue est ouverte
            rState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rState
            End If

            ' si la version de l'application n'est pas la bonne 
            ' si l'application n'est pas installée 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des reglages specifiques de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)



        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x4510_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when every check above returned 1.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Phase d'initialisation de l'activité .
    ''' </summary>
    ''' <returns>Un objet ReadyState permettant de savoir si l'étape suivante
    ''' peut être lancée.</returns>
    ''' <remarks>Cette phase de l'activité permet d'effectuer les opérations suivantes :
    ''' - Vidage d'un répertoire
    ''' - Copie des fichiers nécessaires à l'activité
    ''' - Lancement de l'application nécessaire à l'activité
    ''' - Ouverture/création du fichier nécessaire à l'activité</remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim lstrPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'infos sur les fichiers à copier
            Dim FolderInfo As New Client.Plugin.Base.Component.FolderInfos
            FolderInfo.SourceFolder = Paths.SourceFilePath
            FolderInfo.DestinationFolder = Paths(Resources)

            Dim fi As New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfo.FileInfosList.Add(fi)

            'copie du fichier 1
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfo)

            'activation de l'application
            My.Component.ApplicationManager.Application.Activate()

            'ouverture du fichier source
            lstrPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(FolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), False, False, True)
            ' The window is maximised only when Open returned a presentation.
            If Not lstrPresentation Is Nothing Then
                'maximiser la fenetre en cours
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'sauvegarde des paramètres courants de la présentation 
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            'taches communes d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x4510_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' The reference to the presentation COM object is dropped whatever the outcome.
            lstrPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Phase de finalisation de l'installation de l'activité .
    ''' </summary>
    ''' <returns>Un objet ReadyState permettant de savoir si l'étape suivante
    ''' peut être lancée.</returns>
    ''' <remarks>Cette phase d'initialisation complémentaire permet :
    ''' - De tagger les esclaves
    ''' - Selectionner la première view de tous les utilisateurs
    ''' - Selectionner la première slide de tous les utilisateurs
    ''' - Sauvegarder la présentation</remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lobjTag As New Tools.Tag

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no presentation open, tagging and saving are skipped and the phase still
            ' returns the base result.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                lobjTag.TagHandoutMaster(My.Component.ApplicationManager.Application.ActivePresentation)

                ' The learner starts on slide 1 in normal view, so Test only passes once they
                ' have switched to the handout master themselves.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
                ' The save runs after tagging and view setup, so the file on disk holds both.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x4510_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        Finally
            ' libérer toutes les ressources
            lobjTag = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Phase de pré-test de l'activité .
    ''' </summary>
    ''' <returns>Un objet ReadyState permettant de savoir si l'étape suivante
    ''' peut être lancée.</returns>
    ''' <remarks>Cette phase permet de vérifier que l'utilisateur n'a pas changer le tag de la présentation, n'a pas 
    ''' quitter la présentation, n'a pas supprimé des diapositives.
    ''' Les tests sont fais dans l'ordre tag/présentation ouverte/diapositives</remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lstrPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim rState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' doit appeler le premier des tests communs 
            rState = My.Component.PreTest.CommonTasks(Resources)
            ' Any state other than 1 stops the phase and is handed back unchanged to the
            ' caller.
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'activation de l'application
            My.Component.ApplicationManager.Activate()

            ' This path must stay the same as the one Init opens: Paths(Resources) combined
            ' with File_DestinationName_1.
            rState = My.Component.PreTest.GetPresentation(Resources, lstrPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            rState = My.Component.PreTest.IsPresentationActive(Resources, lstrPresentation)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            ' Vérifier si les slide master n'ont pas changé
            rState = My.Component.PreTest.TagOk(Resources, lstrPresentation)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            ' on a à peu près tout vérifié, on peut checker les slides 
            rState = My.Component.PreTest.SlidesOk(Resources, lstrPresentation, 5)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x4510_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        Finally
            lstrPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' Méthode qui notifie la note donnée à l'activité ( remarque pour un test )
    ''' </summary>
    ''' <param name="result">Contient le score de l'activité et le message ( au format HTML )
    ''' La remarque est alors enregistrée</param>
    ''' <returns>Retourne un objet ReadyState afin de savoir si la méthode suivante peut
    ''' être appelée par le programme </returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each flag records whether a handout-master shape with the matching Identite tag was
        ' seen.
        Dim blnMaster1 As Boolean = False
        Dim blnMaster2 As Boolean = False
        Dim blnMaster3 As Boolean = False
        Dim blnMaster4 As Boolean = False

        Dim lstrPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        lstrPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' si l'affichage n'est pas correct, message d'erreur et sortie
            If My.Component.ApplicationManager.Application.ActiveWindow.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewHandoutMaster Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim X As Integer

            ' On applique ici, pour le traitement des conditions, une structure de type 'ou exculsif'
            ' C'est à dire qu'à chaque condition remplie, on passe à la suivante
            ' Test N°1
            For X = 1 To lstrPresentation.HandoutMaster.Shapes.Count
                ' Il se peut que les indices des shapes soient modifiés. On gère cela.
                Try

                    ' A shape with no Identite tag, or one whose tag matches none of the four
                    ' values, leaves every flag unchanged.
                    Select Case lstrPresentation.HandoutMaster.Shapes(X).Tags("Identite")

                        Case "JALRALOR1"
                            blnMaster1 = True

                        Case "JALRALOR2"
                            blnMaster2 = True

                        Case "JALRALOR3"
                            blnMaster3 = True

                        Case "JALRALOR4"
                            blnMaster4 = True

                    End Select

                Catch ex As System.ArgumentOutOfRangeException
                End Try
            Next X

            ' Test N°2
            ' Si un master s'est ajoutée
            If blnMaster4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test N°3 : dernière condition
            If Not (blnMaster1) Or Not (blnMaster2) Or Not (blnMaster3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si tout est correct
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x4510_Test_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        Finally
            ' libérer les ressources
            lstrPresentation = Nothing
        End Try

        ' Note entre 0 et 100; : à tracer
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every outcome of Test returns Ok, so only Score and Message tell a pass from a
        ' fail.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Phase de finalisation de l'exercice .
    ''' </summary>
    ''' <returns>Un objet ReadyState permettant de savoir si l'étape suivante
    ''' peut être lancée.</returns>
    ''' <remarks>Cette phase permet de :
    ''' - Fermer le fichier soumis à l'utilisateur sans sauvegarder
    ''' - Restorer les paramètres spécifiques utilisateur
    ''' - Fermer les fichiers maitre
    ''' - Fermer l'application </remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim rStatus As Client.Plugin.Base.AssignedUnit.ReadyState
            rStatus = My.Component.TestComplete.CommonTasks(Resources)
            If rStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only None triggers the attempt to close files in the exercise folders.
                ' Any other state that is not Ok is returned at once.
                If rStatus.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then ' cela veut dire qu'on peut utiliser ErrorProcedure
                    ' A failed cleanup's state is returned in place of rStatus.
                    Dim rStatusClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If rStatusClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rStatusClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rStatus
            End If

            ' Restorer paramétres spécifiques utilisateur 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' fermer tous les autres fichiers 
            rStatus = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rStatus
            End If

            ' Application settings are restored only after the other files have closed. If
            ' CloseOtherFiles fails, they are not restored.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' essaye de fermer chaque fichier ouvert par l'application e la fin du répertoire distination
            rStatus = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            ' A failure here skips QuitAppForHiddenPresentation.
            If rStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rStatus
            End If

            'vérifie si PPT est caché/ouvert 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU2x4510_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        Return MyBase.TestComplete()
    End Function
#End Region
#End Region

End Class
