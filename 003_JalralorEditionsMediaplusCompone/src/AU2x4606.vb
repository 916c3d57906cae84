Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp
#Region " Imports "
Imports App = Microsoft.Office.Interop.PowerPoint.Application
Imports PowerPointComponent = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
#End Region

''' -----------------------------------------------------------------------------
''' <summary>
''' Support de cours : 2x46 - Intégrez des données Excel à la Présentation 
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Class AU2x4606
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Constantes "
    ''' <summary>
    ''' Members after the first take consecutive values, from Init_Error = 2031997 up to
    ''' HasOnePresentationOpen_Error = 2032002. Inserting or reordering members renumbers every
    ''' later one.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4606_PreInit_Error = 2031996    'Erreur lors de la pré-initialisation
        AU2x4606_Init_Error                 'Erreur lors de l'initialisation
        AU2x4606_InitComplete_Error         'Erreur lors de l'initialisation complete
        AU2x4606_PreTest_Error              'Erreur lors du pre test
        AU2x4606_Test_Error                 'Erreur lors du test 
        AU2x4606_TestComplete_Error         'Erreur lors de testcomplete
        AU2x4606_HasOnePresentationOpen_Error   'Erreur lors du test de l'ouverture des présentations
    End Enum

#End Region

#Region " Propriétés "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' propriétés de type UserParameters qui contiendra les paramètres utilisateurs 
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Dim pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
#If Not Debug Then
            Return New Guid()
#Else
            Return New Guid
#End If
        End Get
    End Property
    ''' <summary>
    ''' Shadows hides the base property only for calls made through this class. Code holding a
    ''' base reference still gets the base Paths. The cast throws if pioPaths holds an object
    ''' that is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region " Méthodes "

#Region " PreInit "
    ''' <summary>
    ''' Checks run in order, and the first non-Ok state is returned unchanged. The template
    ''' folder is emptied only once the application is known to be installed. pioUserParameters
    ''' is set only at the last step, so it stays Nothing if an earlier step returns or throws,
    ''' yet Init and TestComplete read it.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString(), "PreInit")
        'Cette méthode créer des objets Excels qui deviennent intouchables par l'utilisateur
        '-> pas de traitement sur l'environnement utilisateur dans cette Phase

        Try
            '1- Vérifie qu'office est installé
            Dim currentReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreInit")
                Return currentReadyState
            End If

            '2- Vide le dossier Template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            '3- Vérifie que la boite de dialogue Windows n'est pas ouverte
            currentReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreInit")
                Return currentReadyState
            End If

            ' 4- Ferme l'application si l'instance ouverte est celle du support en cours
            'On ferme l'application si : Elle est ouverte, que ce n'est pas une appli enipseudohachée et que la présentation utilisateur n'est pas ouverte
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '5- Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its ErrorNumber is kept.
            ' Any other exception is wrapped with this phase's number. Every exit path calls
            ' FinTrace to match DebutTrace.
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim myWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myWinEx.ErrorNumber = enuExceptionNumber.AU2x4606_PreInit_Error
            Trace.TraceError("Error : " & myWinEx.ToString)
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw myWinEx
        End Try
        FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base phase runs only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise l'unité
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim myFolderInfos As FolderInfos
        Dim myFileInfos As FileInfos
        Dim myOtherFolderInfos As FolderInfos
        Dim myPresentationTutoriel As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString(), "Init")
        Try
            myFolderInfos = New FolderInfos
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            '3 - copie le fichier d'origine sous un nom différent (figé pour la durée des tests) dans le répertoire de travail
            myFileInfos = New FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ' The copy is given the File_DestinationName_1 name, and the same resource is read
            ' again to open it below.
            myFolderInfos.FileInfosList.Add(myFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos)

            '4-Active l'application
            ApplicationManager.Application.Activate()

            '5-Ouvre le Fichier tutoriel (le visible à ce stade provoque parfois des bugs)
            myPresentationTutoriel = ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(myFolderInfos.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The copy was opened read-write, under its own name and with a window, and the
            ' maximize assumes that new window is the active one.
            If Not myPresentationTutoriel Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized    'Maximise la fenetre tutoriel
            End If

            '6 Sauvegarde les paramètres niveau présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '7- Actions de fin d'unité
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWinEx.ErrorNumber = enuExceptionNumber.AU2x4606_Init_Error
            Trace.TraceError("Error : " & myWinEx.ToString)
            FinTrace(Me.GetType.ToString(), "Init")
            Throw myWinEx
        Finally
            ' Locals are cleared on every exit, dropping this method's reference to the
            ' presentation object.
            myFolderInfos = Nothing
            myFileInfos = Nothing
            myOtherFolderInfos = Nothing
            myPresentationTutoriel = Nothing
        End Try

        FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' With no presentation open nothing is saved, and the phase still completes
            ' through the base call. ActivePresentation is taken to be the tutorial opened in
            ' Init. FileSave goes through the ribbon command, so it saves the active
            ' presentation the way the user's Save would.
            If ApplicationManager.Application.Presentations.Count > 0 Then
                Dim myPresentationTuto As Microsoft.Office.Interop.PowerPoint.Presentation = ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(myPresentationTuto)

                '6 Sauvegarde de la presentation utilisateur avant la lancement du test
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message repeats Init's text. ErrorNumber 2031998 is what tells this phase
            ' apart in the logs.
            Dim winEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            winEx.ErrorNumber = enuExceptionNumber.AU2x4606_InitComplete_Error
            Trace.TraceError("Error : " & winEx.ToString)
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw winEx
        End Try

        '8- Fin de la méthode
        FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim myPresentationUser As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            '2- Réalise les actions communes
            Dim currentReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Common checks come before activating the application, and a non-Ok state returns
            ' without looking at presentations.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return currentReadyState
            End If

            'Active l'application
            ApplicationManager.Activate()

            '3- Vérifie qu'une présentation est ouverte
            currentReadyState = HasOnePresentationOpen()
            ' Zero open presentations returns ShowDialogAndStartAgain, so the learner is
            ' warned and the test is started again instead of being scored.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return currentReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myWinEx.ErrorNumber = enuExceptionNumber.AU2x4606_PreTest_Error
            Trace.TraceError("Error : " & myWinEx.ToString)
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw myWinEx
        Finally
            myPresentationUser = Nothing
        End Try
        FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test"
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim slideCount, i As Integer
        Dim fileName As String
        Dim myPresentationName As String
        Dim myPresentationPath As String
        Dim myPresentationCaption As String
        Dim isOpen As Boolean = False

        DebutTrace(Me.GetType.ToString(), "Test")

        ' result is replaced before the Try, so the caller receives a fresh result even when
        ' an exception leaves Score and Message unset.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            '2- Vérifie l'ouverture de la présentation
            myPresentationPath = IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2")))
            myPresentationName = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2")

            ' A wrong answer is not a failure. Every failed check sets score 0 and still
            ' returns Ok, so only unexpected exceptions end this phase in error.
            If Not IO.File.Exists(myPresentationPath) Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The Presentations collection starts at 1. Names are compared case-insensitively,
            ' so a file already open under different letter case counts as open and is neither
            ' reopened nor closed.
            For i = 1 To ApplicationManager.Application.Presentations.Count
                If CType(ApplicationManager.Application.Presentations.Item(i), Microsoft.Office.Interop.PowerPoint._Presentation).Name.ToLower() = myPresentationName.ToLower Then
                    isOpen = True
                    Exit For
                End If
            Next
            ' The active presentation's name is taken before the expected file may be opened,
            ' and it is used to give focus back after that file is closed. PreTest has already
            ' checked that at least one presentation is open.
            myPresentationCaption = CType(ApplicationManager.Application.ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Name

            If Not isOpen Then
                Try
                    ' The file is opened read-write with a window, as in Init. A file that
                    ' exists but cannot be opened scores 0 instead of raising a test error.
                    ApplicationManager.Application.Presentations.Open(myPresentationPath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                Catch ee As Exception
                    result.Score = 0
                    result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                    FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End Try
            End If

            '3- Vérifie le titre de la présentation à l'écran
            slideCount = CType(ApplicationManager.Application.Presentations.Item(myPresentationName), Microsoft.Office.Interop.PowerPoint._Presentation).Slides.Count
            ' The caption of its first window is read here, before the presentation may be
            ' closed below.
            fileName = CType(ApplicationManager.Application.Presentations.Item(myPresentationName), Microsoft.Office.Interop.PowerPoint._Presentation).Windows.Item(1).Caption

            '4- fermeture du fichier
            If Not isOpen Then
                ' Only a presentation opened by this test is closed. One the learner already
                ' had open is left as it is.
                CType(ApplicationManager.Application.Presentations.Item(myPresentationName), Microsoft.Office.Interop.PowerPoint._Presentation).Close()
                CType(ApplicationManager.Application.Presentations.Item(myPresentationCaption), Microsoft.Office.Interop.PowerPoint._Presentation).Windows.Item(1).Activate()
            End If

            ' A score of 100 needs at least one slide and a caption equal to one of the two
            ' accepted resource strings. For example, three slides and a caption equal to
            ' Var_Presentation2003_2 pass, while zero slides fail even with the right caption.
            ' Or and And evaluate both sides, so both resource lookups always run.
            If slideCount = 0 Or ((Not fileName = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Presentation2003_1")) And (Not fileName = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Presentation2003_2"))) Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

            'L'execution du test est correct et celui-ci a bien été réalisé

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim myWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myWinEx.ErrorNumber = enuExceptionNumber.AU2x4606_Test_Error
            Trace.TraceError("Error : " & myWinEx.ToString)
            FinTrace(Me.GetType.ToString(), "Test")
            Throw myWinEx
        End Try
        FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            '01 Réalise les actions communes
            Dim currentReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, the files in the work and template folders are closed first. If
                ' that fails, its state is returned instead of None.
                If currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Action de Restart redimencionnée
                    Dim restart As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not restart.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return restart
                    End If
                End If
                ' Any other non-Ok state is returned without restoring parameters or closing
                ' files.
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return currentReadyState
            End If

            'Remet la presentation à l'état initial 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '3- Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            '4- Ferme les autres fichiers
            currentReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Presentation parameters were restored above while the working file was still
            ' open. Application parameters are restored only after the other files close with
            ' Ok, so a non-Ok state here leaves them unrestored.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return currentReadyState
            End If

            'Restauration des paramétres de powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '- Fermeture de tous les fichiers présents dans les dossiers JALRALOR : Dossier travail et template
            currentReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' A non-Ok state here returns after both sets of parameters were already restored,
            ' and the application is then not quit.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return currentReadyState
            End If

            'Sortie de l'application si seule la présentation utilisateur est ouverte
            'On vérifie si on quitte ou pas l'application 
            'Dans ce cas on ferme l'application : seules les présentations utilisateurs sont ouvertes et il n'y en a pas d'autres...
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myWinEx.ErrorNumber = enuExceptionNumber.AU2x4606_TestComplete_Error
            Trace.TraceError("Error : " & myWinEx.ToString)
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw myWinEx
        End Try

        FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Function "

    ''' <summary>
    ''' Vérifie qu'au moins une présentation est ouverte dans l'environnement JALRALOR 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function HasOnePresentationOpen() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The dialog content is built on every call but is returned only when no presentation
        ' is open.
        Dim dialogBoxToOpen As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        DebutTrace(Me.GetType.ToString(), "HasOnePresentationOpen")
        Try
            'Si aucune présentation n'est ouverte
            If ApplicationManager.Application.Presentations.Count = 0 Then
                'envoie un message d'erreur à l'utilisateur
                With dialogBoxToOpen
                    .Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("General_Message_C")
                    .Title = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                'Recommence au lancement du test
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                FinTrace(Me.GetType.ToString(), "HasOnePresentationOpen", "ShowDialogAndStartAgain")
                ' Any open presentation, the tutorial included, counts. This check does not
                ' look for the learner's own file.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, dialogBoxToOpen)
            Else
                Trace.TraceInformation("Retour : Ok")
                FinTrace(Me.GetType.ToString(), "HasOnePresentationOpen", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "HasOnePresentationOpen")
            Throw
        Catch ex As Exception
            Dim myWinEx As New WindowsApplicationException("Une erreur est survenue durant la fonction HasOnePresentationOpen de la classe : " & Me.GetType.ToString, ex)
            myWinEx.ErrorNumber = enuExceptionNumber.AU2x4606_HasOnePresentationOpen_Error
            Trace.TraceError("Error : " & myWinEx.ToString)
            FinTrace(Me.GetType.ToString(), "HasOnePresentationOpen")
            Throw myWinEx
        End Try

    End Function

#End Region
#End Region

End Class
