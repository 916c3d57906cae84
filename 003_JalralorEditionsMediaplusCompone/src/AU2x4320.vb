Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.v1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Shortcuts
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Friend Class AU2x4320
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumérations "

#Region " Constantes d'erreurs "

    ''' <summary>
    ''' These are consecutive numbers, one per phase plus NbPictureOK. Each catch block sets the
    ''' matching value as the ErrorNumber of the exception it wraps.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ' lorsqu'une erreur se produit dans la procédure événementiell 'PreInit'
        AU2x1320_PreInit_Error = 2031686
        ' lorsqu'une erreur se produit dans la procédure événementielle 'Init'
        AU2x1320_Init_Error = 2031687
        ' lorsqu'une erreur se produit dans la procédure événementielle 'InitComplete'
        AU2x1320_InitComplete_Error = 2031688
        ' lorsqu'une erreur se produit dans la procédure événementielle 'PreTest'
        AU2x1320_PreTest_Error = 2031689
        ' lorsqu'une erreur se produit dans la procédure événementielle 'Test'
        AU2x1320_Test_Error = 2031690
        ' lorsqu'une erreur se produit dans la procédure événementielle 'TestComplete'
        AU2x1320_TestComplete_Error = 2031691
        ' lorsqu'une erreur se produit dans la procédure 'NbPictureOK'
        AU2x1320_NbPictureOK_Error = 2031692
    End Enum

#End Region

#End Region

#Region " Déclaration des variables "

    ''' <summary>
    ''' This is filled at the end of PreInit and used by Init and TestComplete to save and
    ''' restore settings. It stays Nothing if PreInit returns early on a failed check.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Déclaration des Propriétés "

    ''' <Pré-requis>
    ''' - Autoriser l'accès au modèle objet du VBA de Powerpoint dans le menu
    ''' "Outils/Macros/Sécurité/Sources sûres/Accès approuvé au modèle d'objet du projet VBA"
    ''' </Pré-requis>

#Region " Guid "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#End Region


    ''' <summary>
    ''' This exposes pioPaths. It is used as an indexed default member, Paths(Resources), and
    ''' also through FullTemplatePath and SourceFilePath.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Procédures événementielles "

#Region " RenameMe_PreInit() "

    ''' <summary>
    ''' On teste si l'application est installée, si les ébauches ont bien été intégrées dans le client. 
    ''' On libère le dossier temp de l' utilisateur. 
    ''' On vérifie que la boite de dialogue de Powerpoint est bien fermé. 
    ''' On sauvegarde les paramètres de l'utilisateur.
    '''  </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path calls FinTrace, so each DebutTrace is paired with a matching end
        ' trace in the log.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' On teste si l'application est installée.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' On teste si l'application est installée ne renvoie pas que c'est bon.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' On libère le dossier temp de l' utilisateur.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' On vérifie que la boite de dialogue de Powerpoint est bien fermé. 
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            ' On vérifie que la boite de dialogue de Powerpoint est bien fermée ne renvoie pas que c'est bon.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' On appelle les taches communes. 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' On sauvegarde les paramètres de l'utilisateur. 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                        & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_PreInit_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWinEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only after every check has passed.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init() "

    ''' <summary>
    ''' on copie et ouvre tous les fichiers
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolders As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ofilesourceToOpen As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' --- Copy fichiers de source vers destination ----
            ' Instanciation de classe des dossiers source et destination
            oFolders = New Client.Plugin.Base.Component.FolderInfos
            oFolders.SourceFolder = Me.Paths.SourceFilePath()
            ' The destination comes from the Paths default member. PreTest and TestComplete
            ' use the same call to locate the working copy.
            oFolders.DestinationFolder = Me.Paths(Me.Resources)

            ' Instanciation de classe de fichier à copier
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(me.Resources.GetStringValue("File_SourceName_1"), _
                                                 me.Resources.GetStringValue("File_DestinationName_1"))
            oFolders.FileInfosList.Add(oFileInfos)
            ' The practice file is copied under its destination name, which is opened just
            ' below. The learner works on the copy.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)

            ApplicationManager.Application.Activate()

            ' GetFullPath makes the opened path absolute. This is the same form that PreTest
            ' passes to GetPresentation.
            oPresentation = ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolders.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))

            ' ActiveWindow is maximised only when Open returned a presentation, which is then
            ' expected to be the active window.
            If oPresentation IsNot Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' On sauvegarde les paramètres de l'utilisateur. 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' On appelle les taches finales.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                        & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_Init_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWinEx

        Finally
            oFolders = Nothing
            oFileInfos = Nothing
            ofilesourceToOpen = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete() "

    ''' <summary>
    ''' On affiche les raccourcis clavier
    ''' </summary>
    ''' <remarks>
    ''' - on sauvegarde le fichier
    ''' - on ajoute un tag aux images pour le séquencage des captations
    ''' - on met l'activesheet au début
    ''' - on affiche les raccourcis clavier
    ''' </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' When no presentation is open, tagging and saving are skipped and the base result
            ' is still returned.
            If ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = ApplicationManager.Application.ActivePresentation

                ' On effectue les tâches communes
                My.Component.InitComplete.CommonTasks(oPresentation)

                ' Shapes on slide 4 are tagged before the save below, so the tags are stored
                ' in the file. TagOk in PreTest and CheckPresentationShape in Test both read
                ' these tags.
                My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 4, False)

                ' On met l'activesheet au début
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

                ' on sauvegarde
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                        & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_InitComplete_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWinEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " RenameMe_PreTest() "

    ''' <summary>
    ''' on contrôle que le fichier est bien ouvert pour le test
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' On effectue les tâches communes
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' On teste si le test est prêt de se lancer .
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ApplicationManager.Activate()

            ' On vérifie que la présentation est ouverte 
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' Si le fichier n'est pas ouvert, o renvoie le résultat de GetPresentation (qui a normalement envoyé un message d'erreur).
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' On vérifie que la présentation soit bien active .
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' On vérifie que la présentation ai bien ses tags .
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' On vérifie que les slides de la présentation Powerpoint sont  bien ok .
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' On vérifie le nombre d'image ok 
            oReadyState = NbPictureOK(Resources, oPresentation)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                        & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_PreTest_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWinEx
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test() "

    ''' <summary>
    ''' on teste la suppression des images
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Dim oTagShape As New Tag
        Dim oTag As Tag.ShapeState
        ' Test compares TransparencyColor on the tagged picture against this value, and a
        ' match is scored as Html_Response_B. A colour of 0 is scored as Html_Response_C, and
        ' any other colour passes.
        Dim transparent As Single = -2147483644
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' On crée une instance de la classe résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The presentation is read before the Try. The scoring below uses ActivePresentation
        ' both through this variable and directly.
        oPresentation = ApplicationManager.Application.ActivePresentation

        Try

            ' Test pour voir si l'image a bien été supprimé
            oTag = oTagShape.CheckPresentationShape(ApplicationManager.Application.ActivePresentation, 4, Resources.GetStringValue("Var_TagPicture"), True)
            ' The checks run in a fixed order: a missing tagged shape, then ShapeLevel, then
            ' transparency. The transparency check indexes Shapes(oTag.ShapeIndex), so it must
            ' stay after the first two have ruled out a missing shape.
            If oTag.LessShape Then
                ' Each failed check scores 0 but still returns ReadyState OK, so the attempt
                ' is graded rather than retried. Only exceptions abort the phase.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Any positive ShapeLevel fails with Html_Response_Z, even when the tagged picture
            ' is still present.
            If oTag.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Test pour voir si l'image est transparente
            If oPresentation.Slides(4).Shapes(oTag.ShapeIndex).PictureFormat.TransparencyColor = transparent Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            ElseIf oPresentation.Slides(4).Shapes(oTag.ShapeIndex).PictureFormat.TransparencyColor = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Marque l'exercice réussi
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                            & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_Test_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWinEx

        Finally
            oPresentation = Nothing
            oTagShape = Nothing
            oTag = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

#End Region

#Region " TestComplete() "

    ''' <summary>
    ''' on cloture les fichiers
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' On effectue les tâches communes
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' On teste si le test est prêt de se lancer .
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' A None triggers one attempt to close the files in the working folders. If
                ' that attempt is not OK, its state is returned; otherwise the original
                ' None is returned.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oMessageId As Client.Plugin.Base.AssignedUnit.ReadyState
                    oMessageId = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' On teste si c'est une avertissement du type 'FilesNotClosed' (récupérer par CloseAllFilesInJalralorFolders).
                    If oMessageId.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oMessageId
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' On ferme un fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' On ferme les fichiers restant
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' On vérifie l'état renvoyé par la méthode.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On vérifie si tout est ok 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On quitte l'application quand tous les fichiers sont fermés.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                            & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_TestComplete_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region " Fonctions privées "

    ''' <summary>
    ''' Vérifie si une seule image est présente dans la slide 4.
    ''' </summary>
    ''' <param name="resources"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function NbPictureOK(ByVal resources As Client.Plugin.Base.v1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMsgContent As New MessageBoxContent
        Dim NbPicture As Integer = 0
        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "NbPictureOK")
            ' Slides(4) is indexed directly, one-based, on every pass. Only shapes whose Type
            ' is msoPicture are counted, so pictures inside groups or of other shape types are
            ' not counted.
            For i As Integer = 1 To oPresentation.Slides(4).Shapes.Count
                If oPresentation.Slides(4).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                    ' Récupère le nombre d'image
                    NbPicture = NbPicture + 1
                End If
            Next i
            ' Two or more pictures send the learner back with a warning and
            ' ShowDialogAndStartAgain. Zero or one picture returns OK here, and a missing
            ' picture is left for Test to score.
            If NbPicture > 1 Then
                With oMsgContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour :ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString, "NbPictureOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMsgContent)
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "NbPictureOK", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "NbPictureOK")
            Throw
        Catch ex As Exception
            Dim oWinEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NbPictureOK du point : " _
                                        & Me.GetType.ToString, ex)
            oWinEx.ErrorNumber = enuExceptionNumber.AU2x1320_NbPictureOK_Error
            Trace.TraceError("Error : " & oWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "NbPictureOK")
            Throw oWinEx
        End Try
    End Function

#End Region

End Class
