' Paramétres de l'application (sauvegardé à l'init et restitués au testcomplete)
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Configuration dez paramètres personnalisés
''' </summary>
Friend Class AU2x4105
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ' valeur des paramètre de l'application et des paramètres de la présentation à sauvegarder
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters

    ' valeur l'index du premier slide modifié par notre outil
    Private iStartTag As Integer

    ' GuidAssignedUnit
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ' chemins de l'unité
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds a Paths object of another type.
            ' The Shadows property hides the base one only when accessed through this class.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Exceptions"

    ' Numéros erreurs unité
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each later member takes the previous value plus one, so Init_Error is 2031317 and
        ''' TestComplete_Error is 2031321. Inserting or reordering members shifts every number after
        ''' it.
        ''' </summary>
        AU2x4105_PreInit_Error = 2031316
        AU2x4105_Init_Error
        AU2x4105_InitComplete_Error
        AU2x4105_PreTest_Error
        AU2x4105_Test_Error
        AU2x4105_TestComplete_Error
    End Enum

#End Region

#Region "Phases de DM"
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' On test si le logiciel est installé sur le poste (Registres, etc...)
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            ' A failed install check returns before the template folder is emptied and before the
            ' settings are saved. In that case pioUserParameters stays Nothing.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return (ReadyState)
            End If

            ' vide le repertoire de template de l'exercice (resource) 
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(MyBase.Resources))

            ' on teste si les dialogBox du formats sont bien fermes 
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ReadyState
            End If

            ' COMMON TASKS
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)

            ' paramétre les paramètres de l'application 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch jalralorEx As WindowsApplicationException
            ' Exceptions already of this type are rethrown as they are, so their own error number
            ' is kept. Only other exceptions are wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Fait suivre l'exception
            Throw

        Catch ex As Exception
            ' The original exception is kept as the inner exception and is logged through Trace
            ' before being thrown.
            Dim jalralorWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                            Me.GetType().ToString(), ex)
            jalralorWAEx.ErrorNumber = enuExceptionNumber.AU2x4105_PreInit_Error
            Trace.TraceError("Error : " & jalralorWAEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw jalralorWAEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' This is reached only when every check above returned Ok.
        Return (MyBase.PreInit())
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFileInfos As FileInfos
        Dim pioFilesToCopy As FolderInfos
        Dim pioFolderstoCreate As FolderInfos
        Dim pipAppPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            ' création de la colleciton « fichier à copier » 
            pioFilesToCopy = New FolderInfos
            ' source : le dossier « L’assistant Powerpoint » de mon matériel 
            pioFilesToCopy.SourceFolder = Paths.SourceFilePath

            ' destination : le dossier « Exercices » pour l’unité 2 Powerpoint 
            pioFilesToCopy.DestinationFolder = Paths(MyBase.Resources)

            ' création de l’élément à copier (FileInfos) : 
            ' SourceFile : le nom du fichier source obtenu par la resource : <File_SourceName_1> 
            ' DestinationFile : le nom du fichier de destination obtenu par la resource <File_DestinationName_1> 

            pioFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))

            ' ajoute l’élément dans la collection 
            pioFilesToCopy.FileInfosList.Add(pioFileInfos)

            ' Copie l’exercice dans son dossier 
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFilesToCopy)

            ' open the assigned file
            ' Init la présentation 
            ' Import de la présentation de l’assistant 
            My.Component.ApplicationManager.Application.Activate()
            ' Arguments are ReadOnly false, Untitled false and WithWindow true. The window is
            ' needed so that ActiveWindow exists for the maximize below. The path uses the same
            ' destination name as the copy above and the lookup in PreTest.
            pipAppPres = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFilesToCopy.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))), _
                Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' maximise la fenêtre 
            If Not (pipAppPres Is Nothing) Then
                ' This maximizes ActiveWindow, so it relies on the presentation just opened being
                ' the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' paramètre les paramètres de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' COMMON TASKS
            My.Component.Init.FinalTasks(MyBase.Resources, Paths, pioUserParameters)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            ' Fait suivre l'exception
            Throw

        Catch ex As Exception
            Dim jalralorWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType().ToString(), ex)
            jalralorWAEx.ErrorNumber = enuExceptionNumber.AU2x4105_Init_Error
            Trace.TraceError("Error : " & jalralorWAEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw jalralorWAEx

        Finally
            ' These only drop the local references. The presentation stays open in PowerPoint for
            ' the later phases.
            pioFilesToCopy = Nothing
            pioFileInfos = Nothing
            pioFolderstoCreate = Nothing
            pipAppPres = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return (MyBase.Init)
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' When no presentation is open, positioning and saving are skipped without error, and
            ' the base result is returned.
            If ((My.Component.ApplicationManager.Application.Presentations).Count > 0) Then

                ' déplace le curseur sur la 1ère balise 
                iStartTag = My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' This leaves the learner in normal view on slide 1, the state that Test later
                ' measures against.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                ' sauvegarde le document 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' Fait suivre l'exception
            Throw

        Catch ex As Exception
            Dim jalralorWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType.ToString, ex)
            jalralorWAEx.ErrorNumber = enuExceptionNumber.AU2x4105_InitComplete_Error
            Trace.TraceError("Error : " & jalralorWAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorWAEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pipPresentationToCheck As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' COMMON TASKS
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            ' Checks run in sequence, and the first state that is not Ok is returned
            ' unchanged. Later checks only run once the earlier ones pass.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' active l'application 
            My.Component.ApplicationManager.Activate()

            ' récupére la présentation active 
            ReadyState = My.Component.PreTest.GetPresentation(MyBase.Resources, pipPresentationToCheck, IO.Path.GetFullPath(IO.Path.Combine(Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' teste si la présentation attendue est active 
            ReadyState = My.Component.PreTest.IsPresentationActive(MyBase.Resources, pipPresentationToCheck)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' vérifie que le tag existe 
            ReadyState = My.Component.PreTest.TagOk(MyBase.Resources, pipPresentationToCheck)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' vérifie que les modifs ont été effectuées depuis le slide attendu 
            ReadyState = My.Component.PreTest.SlidesOk(MyBase.Resources, pipPresentationToCheck, 3)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' Fait suivre l'exception
            Throw

        Catch ex As Exception
            Dim jalralorWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                            Me.GetType.ToString, ex)
            jalralorWAEx.ErrorNumber = enuExceptionNumber.AU2x4105_PreTest_Error
            Trace.TraceError("Error : " & jalralorWAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorWAEx

        Finally
            ' This only releases the local reference. The presentation is not closed here.
            pipPresentationToCheck = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return (MyBase.PreTest)
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim bFound As Boolean = False
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is created before the Try, so the caller's ByRef variable is never left as
        ' Nothing, even when an exception is thrown.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' UNITE PRETTE AU TEST

        Try
            ' teste si la présentation est affichée en mode diaporama. 
            ' Cela signifie qu’il existe un objet SlideShowWindow actif 

            ' boucle de 1 au nombre de slideShow ouvert 
            For i As Integer = 1 To My.Component.ApplicationManager.Application.SlideShowWindows.Count

                ' si l’un des objet s’appel <File_DestinationName_1> 
                If My.Component.ApplicationManager.Application.SlideShowWindows(i).Presentation.Name.ToLower() = MyBase.Resources.GetStringValue("File_DestinationName_1").ToLower Or
                    My.Component.ApplicationManager.Application.SlideShowWindows(i).Presentation.Name.ToLower() & MyBase.Resources.GetBaseStringValue("AppExt") = MyBase.Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    ' activewindow = true 
                    bFound = True
                    Exit For
                End If
            Next i

            ' teste si la présentation n’est pas screenpresentation et que la vue normale n’est pas affiché 
            If bFound OrElse My.Component.ApplicationManager.Application.ActiveWindow.ViewType <> Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal Then

                ' A wrong attempt is reported through the score and message. The phase itself
                ' still returns Ok, so only exceptions count as errors.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Teste si l'un des volets affiche la vue « diapositive » 
            For i As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count

                If My.Component.ApplicationManager.Application.ActiveWindow.Panes(i).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlide Then
                    ' activewindow = true 
                    bFound = True
                    Exit For
                End If
            Next i

            ' Si la vue « diapositive » n’est pas visible 
            ' Affiche un commentaire et retourne au menu 
            If Not (bFound) Then

                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' si un slide est sélectionner / si l’un des slides sélectionner est le slide dont le nom à été attribué par l’unité 
            ' Affiche un commentaire et retourne au menu 
            Try
                ' A Nothing SlideRange skips the name check and falls through to a score of 100.
                If Not My.Component.ApplicationManager.Application.ActiveWindow.Selection.SlideRange Is Nothing Then
                    ' Soit on a aucune sélection et la sélection est forcément effectuer sur le 1er slide 
                    ' Soit on à un String Vide… 
                    If My.Component.ApplicationManager.Application.ActiveWindow.Selection.SlideRange.Name <> MyBase.Resources.GetStringValue("Var_Slide2Name") Then
                        ' Affiche un commentaire et retourne au menu 
                        result.Score = 0
                        result.Message = MyBase.Resources.GetStringValue("Html_Response_B")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Html_Response_B"))
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Catch ex As System.Runtime.InteropServices.COMException

                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' Full marks are given only after the view, pane and selection checks have all passed.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' Fait suivre l'exception
            Throw

        Catch ex As Exception
            Dim jalralorWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                            Me.GetType.ToString, ex)
            jalralorWAEx.ErrorNumber = enuExceptionNumber.AU2x4105_Test_Error
            Trace.TraceError("Error : " & jalralorWAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorWAEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' COMMON TASKS
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None the files in the working and template folders are still
                ' closed. The original state is returned unless closing fails, in which case the
                ' close state is returned.
                If ReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
                    If CloseState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return CloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

            ' restitue les paramétres de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Ferme la présentation de travail 
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ' sauvegarde le fichier et ferme tout les fichiers ouverts 
            ReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' If this fails, RestoreParamApplication and the folder cleanup below are skipped, so
            ' the application settings saved in PreInit are not restored.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

            ' RestoreParamApplication
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' supprimer les fichiers se trouvant dans le dossier unit/exercices
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

            ' Si l'application a été ouverte par l'assistant, on la ferme
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            ' Fait suivre l'exception
            Throw

        Catch ex As Exception
            Dim jalralorWAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                            Me.GetType().ToString, ex)
            jalralorWAEx.ErrorNumber = enuExceptionNumber.AU2x4105_TestComplete_Error
            Trace.TraceError("Error : " & jalralorWAEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw jalralorWAEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return (MyBase.TestComplete())
    End Function
#End Region

End Class
