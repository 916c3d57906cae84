Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

''' <summary>
''' Each phase override wraps its work in DebutTrace/FinTrace and returns the base
''' implementation only after every check passed. Test is the exception: it returns its own Ok
''' state, and the score carries the outcome.
''' </summary>
Friend Class AU2x4305
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"
    'Classe contenant les propriétés liés aux applications Office
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters

#Region "Error Management"
    ''' <summary>
    ''' Each phase has its own number. It is assigned only when an exception of another type is
    ''' wrapped; a WindowsApplicationException is rethrown with the number it already has.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1305_PreInit_Error = 2031503
        AU2x1305_Init_Error = 2031504
        AU2x1305_InitComplete_Error = 2031505
        AU2x1305_PreTest_Error = 2031506
        AU2x1305_Test_Error = 2031507
        AU2x1305_TestComplete_Error = 2031508
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim lgGuid As System.Guid
            Return lgGuid
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '----------------------------------------------------------------
        ' Fonction        : PreInit
        ' Description     : Vérifie les pré-requis avant initialisation
        '-----------------------------------------------------------------
        ' Valeur renvoyée : Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Historique -------------------------------------------------------------------------------------------
        ' 26 / 03 / 2008 : Version initiale
        '-------------------------------------------------------------------------------------------------------
        'Ajout Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim lrsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Vérifie que Powerpoint est installé sur le poste
            lrsResult = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If PowerPoint is not installed, the template folder is left untouched and no
            ' process is killed.
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lrsResult
            End If

            'Suppression du fichier source copié dans les fichiers des stagiaires
            'pour éviter que la recherche dans le test de la fonction getPresentation
            'ne sélectionne le fichier source sans erreur à la place du résultat attendu
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérifie que l'utilisateur ne travaille pas avec Office
            lrsResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lrsResult
            End If

            'Tâches exécutées pour toutes les UA Powerpoint (Kill de processus, etc...)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde les paramètres de la présentation Powerpoint et de l'applicatipn
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            'La trace Error est faite dans l'appel de chaque sous fonction et n'est pas faite pour préserver le numéro d'erreur
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Rethrow as is so the ErrorNumber set by the inner call reaches the caller
            ' unchanged.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped so the caller always receives a
            ' WindowsApplicationException tagged with the PreInit number.
            Dim MyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x1305_PreInit_Error
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw MyException
        End Try

        'Ajout Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Fonction        : Init
        ' Description     : Initialisation de l'UA
        '-----------------------------------------------------------------
        ' Valeur renvoyée : Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Historique -------------------------------------------------------------------------------------------
        '
        ' 26 / 03 / 2008 : Version initiale
        '-------------------------------------------------------------------------------------------------------
        Dim lofiFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim lofoFoldersInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim lofoTempFoldersInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim lopoPresentation As Presentation = Nothing
        'Ajout Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            lofoFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            lofoFoldersInfos.SourceFolder = Paths.SourceFilePath
            lofoFoldersInfos.DestinationFolder = Paths(Resources)
            ' File_DestinationName_1 also names the file opened below and the file looked up
            ' in PreTest, so all three stay in step through this one key.
            lofiFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lofoFoldersInfos.FileInfosList.Add(lofiFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lofoFoldersInfos)

            'Tâches relatives à l'affichage de la fenêtre Powerpoint
            My.Component.ApplicationManager.Application.Activate()
            ' The arguments are read-only false, untitled false and with a window true, so the
            ' trainee edits the copied file in a visible window.
            lopoPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(lofoFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation.
            If lopoPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' This runs only after the working file has been opened. FinalTasks follows it and
            ' receives the same saved parameters.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            'La trace Error est faite dans l'appel de chaque sous fonction et n'est pas faite pour préserver le numéro d'erreur
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim MyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x1305_Init_Error
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw MyException
        Finally
            lofoFoldersInfos = Nothing
            lofiFileInfos = Nothing
            lofoTempFoldersInfos = Nothing
            lopoPresentation = Nothing
        End Try

        'Ajout Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' This is reached only when neither the copy nor the open threw.
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Fonction        : InitComplete
        ' Description     : Fin d'initialisation de l'UA
        '-----------------------------------------------------------------
        ' Valeur renvoyée : Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Historique -------------------------------------------------------------------------------------------
        ' 26 / 03 / 2008 : Version initiale
        '-------------------------------------------------------------------------------------------------------
        'Ajout Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' With no presentation open, the slide setup, tagging and save are all skipped and
            ' the phase still returns the base result.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                'Tâches relatives au calage des éléments dans Powerpoint
                Dim oPresentation As Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oPresentation)
                '----------------------------------------------------------------------------------------
                'Tâches relatives au fichier de travail Powerpoint
                '----------------------------------------------------------------------------------------
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
                ' Tags are placed on slide 1, the slide that Test later inspects by the same
                ' index.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' The save runs after tagging, so the tags are stored in the working file
                ' before the trainee starts editing.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'La trace Error est faite dans l'appel de chaque sous fonction et n'est pas faite pour préserver le numéro d'erreur
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim MyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x1305_InitComplete_Error
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw MyException

        End Try
        'Ajout Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Fonction        : PreTest
        ' Description     : 
        '-----------------------------------------------------------------
        ' Valeur renvoyée : Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Historique -------------------------------------------------------------------------------------------
        ' 26 / 08 / 2009 : Version initiale
        '-------------------------------------------------------------------------------------------------------
        Dim lrsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lopoPresentation As Presentation = Nothing

        'Ajout Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Tâches exécutées pour toutes les UA Powerpoint (Vérification versions, IE, résolution)
            lrsResult = My.Component.PreTest.CommonTasks(Resources)
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ajout Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lrsResult
            End If

            'Tâches relatives à l'affichage des différentes fenêtres Powerpoint
            My.Component.ApplicationManager.Activate()

            'Vérifie que le fichier de travail est ouvert
            lrsResult = My.Component.PreTest.GetPresentation(Resources, lopoPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ajout Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lrsResult
            End If

            'Vérifie que le fichier de travail est actif (pour éviter que l'utilisateur
            'n'ajoute le rectangle au bloc-notes du fichier actif par exemple)
            lrsResult = My.Component.PreTest.IsPresentationActive(Resources, lopoPresentation)
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ajout Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lrsResult
            End If

            'Vérifie que les informations posées par le stagiaire avant initialisation sont presentes (via dynamicTags)
            lrsResult = My.Component.PreTest.TagOk(Resources, lopoPresentation)
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ajout Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lrsResult
            End If

            'Vérifie que le stagiaire n'a pas ajouter de diapositives
            lrsResult = My.Component.PreTest.SlidesOk(Resources, lopoPresentation, 4)
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ajout Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lrsResult
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            'La trace Error est faite dans l'appel de chaque sous fonction et n'est pas faite pour préserver le numéro d'erreur
            'Ajout Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim MyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x1305_PreTest_Error
            Trace.TraceError("Error : " & MyException.ToString)
            'Ajout Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw MyException
        Finally
            lopoPresentation = Nothing
        End Try

        'Ajout Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Fonction        : Test
        ' Description     : Analyse du résultat pour l'UA
        '-----------------------------------------------------------------
        ' Valeur renvoyée : Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Historique -------------------------------------------------------------------------------------------
        ' 06 / 08 / 2009 : Version initiale
        '-------------------------------------------------------------------------------------------------------

        Dim lopoPresentation As Presentation = Nothing
        Dim lyouTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag
        Dim lopoCommon As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Common
        Dim liShapeIndex As Integer
        Dim lynbShapeTag As Integer = 0
        Dim lyouShapeState As Tag.ShapeState

        'Ajout Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result is assigned before anything else, so the caller never sees a score left
        ' over from an earlier call.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        lopoPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            'Vérifie si le stagiaire a ajouté le tag "rectangle" manuellement, auquel cas l'UA est en erreur 
            lyouShapeState = lyouTag.CheckPresentationShape(lopoPresentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)
            'Moins de 3 balises ont été posées par le stagiaire, c'est la faute dans l'UA précédente
            If lyouShapeState.LessShape Then
                ' Every scored outcome, including a score of 0, returns an Ok state. Only
                ' exceptions signal that the phase itself failed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Any positive ShapeLevel ends the test with score 0 and Html_Response_Z before
            ' the shape's type, fill or size is looked at.
            If lyouShapeState.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_Z")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' This index is read only when LessShape is false and ShapeLevel is not positive,
            ' so it points at the tagged shape on slide 1. The check below uses Or, which in
            ' Visual Basic does not short-circuit, so every property of the shape is read even
            ' after one condition is already true.
            liShapeIndex = lyouShapeState.ShapeIndex
            'Vérifie que le stagiaire a mis en couleur le rectangle.
            If _
            lopoPresentation.Slides(1).Shapes(liShapeIndex).AutoShapeType <> MsoAutoShapeType.msoShapeRectangle Or _
            lopoPresentation.Slides(1).Shapes(liShapeIndex).Fill.Visible = MsoTriState.msoFalse Or _
            lopoPresentation.Slides(1).Shapes(liShapeIndex).Fill.ForeColor.RGB.ToString <> Resources.GetStringValue("Var_ColorRectangle") Or _
            lopoPresentation.Slides(1).Shapes(liShapeIndex).Fill.Type <> MsoFillType.msoFillSolid Or _
            Math.Round(lopoPresentation.Slides(1).Shapes(liShapeIndex).Height, 2) <> Convert.ToDouble(lopoCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightRectangle"))) Or _
            Math.Round(lopoPresentation.Slides(1).Shapes(liShapeIndex).Width, 2) <> Convert.ToDouble(lopoCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthRectangle"))) _
                Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Compte les balises ajoutées par le stagiaire
            lynbShapeTag = lyouTag.CountTagShape(lopoPresentation, 1, Resources.GetStringValue("Var_TagRectangle"), Nothing)
            ' A count of exactly 1 and a count above 2 each score 0 with their own message.
            ' Any other count falls through to the full score.
            If lynbShapeTag = 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If lynbShapeTag > 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The full score is reached only when the shape, colour, size and tag count checks
            ' have all passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            'La trace Error est faite dans l'appel de chaque sous fonction et n'est pas faite pour préserver le numéro d'erreur
            'Ajout Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim MyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x1305_Test_Error
            Trace.TraceError("Error : " & MyException.ToString)
            'Ajout Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw MyException
        Finally
            'En toutes circonstances on libère la mémoire occupée par lopoPresentation
            lopoPresentation = Nothing
            lyouTag = Nothing
            lopoCommon = Nothing
            lyouShapeState = Nothing
        End Try

        'Ajout Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Fonction        : TestComplete
        ' Description     : Fin de test de l'UA
        '-----------------------------------------------------------------
        ' Valeur renvoyée : Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '----------------------------------------------------------------
        ' Historique -------------------------------------------------------------------------------------------
        ' 26 / 03 / 2008 : Version initiale
        '-------------------------------------------------------------------------------------------------------
        'Ajout Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim lrsResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Tâches exécutées pour toutes les UA Powerpoint (Ferme les Warning, les fichiers afin de libérer la mémoire)
            lrsResult = My.Component.TestComplete.CommonTasks(Resources)

            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None from CommonTasks gets one extra attempt to close the files in the
                ' working and template folders. If that attempt is not Ok, its result replaces
                ' the None; otherwise the None is returned. On any non-Ok result the
                ' restore and close steps below are skipped.
                If lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lrsResult1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not lrsResult1.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lrsResult1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lrsResult
            End If

            'Tâches relatives au fichier source Powerpoint et à l'application PowerPoint 
            'Restauration des paramètres de la présentation Powerpoint 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            'Fermeture du fichier Powerpoint
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '----------------------------------------------------------------------------------------
            'Fermeture des fichiers autres que les fichiers source et de travail
            lrsResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If CloseOtherFiles is not Ok, the application settings are not restored and the
            ' Jalralor folders are not cleared.
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lrsResult
            End If

            'Tâches relatives à l'application Powerpoint 
            'Restauration des paramètres de l'application Powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' Files still open in the working and template folders are closed after the
            ' application settings have been restored.
            lrsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not lrsResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lrsResult
            End If

            ' This is the last step and runs only after every close step above returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Common.Exceptions.WindowsApplicationException
            'La trace Error est faite dans l'appel de chaque sous fonction et n'est pas faite pour préserver le numéro d'erreur
            'Ajout Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim MyException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x1305_TestComplete_Error
            Trace.TraceError("Error : " & MyException.ToString)
            'Ajout Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw MyException
        End Try
        'Ajout Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region


End Class
