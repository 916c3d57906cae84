#Region "Imports"

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Forms

#End Region

''' <summary>
''' Assessment unit for PowerPoint. Each phase override does its own work and then defers to the
''' base implementation, except Test, which returns its own Ok state.
''' </summary>
Friend Class AU2x4215
    Inherits V1.AssignedUnit.Manager

#Region "Declarations"

    'Définition des numéros d'erreur
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase and helper has its own consecutive number, from 2031710 to 2031717. It is
        ''' set on the exception that wraps any unexpected error in that method.
        ''' </summary>
        AU2x4215_PreInit_Error = 2031710
        AU2x4215_Init_Error = 2031711
        AU2x4215_InitComplete_Error = 2031712
        AU2x4215_PreTest_Error = 2031713
        AU2x4215_Test_Error = 2031714
        AU2x4215_TestComplete_Error = 2031715
        AU2x4215_GetPresentationList_Error = 2031716
        AU2x4215_CheckWordDocument_Error = 2031717
    End Enum

    ''' <summary>
    ''' Snapshot taken at the end of PreInit and used by Init and TestComplete. It stays Nothing
    ''' if PreInit returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Full names of the presentations already open when Init runs, later handed to
    ''' CloseNewFilesCreated.
    ''' </summary>
    Private oListPresentation As New List(Of String)


#End Region

#Region "Proprietes"

    '''<link_to_talk>Ne rien modifier ici</link_to_talk>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    '''<link_to_talk>Attention de palcer cette propriete en protected</link_to_talk>
    Protected Shadows Property Paths() As Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"

    Public Overrides Function PreInit() As ReadyState
        Dim oReadyStateTemp As ReadyState

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            'On test si on a bien la bonne aplication
            oReadyStateTemp = My.Component.PreInit.isApplicationInstalled(Resources)
            ' On any non-Ok state the remaining steps are skipped, so the user parameters are
            ' not saved on that pass.
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyStateTemp
            End If

            'On vide le dossier s'il y a des fichiers qui trainent
            Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'On test si le document réponse est bien fermer
            oReadyStateTemp = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyStateTemp
            End If

            'On fait certaines actions génériques à tous powerpoint
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'On sauvegarde les paramètres de ppt
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Exceptions already wrapped are rethrown with Throw, which keeps the stack, and
            ' are not logged again. Every exit path calls FinTrace to close the trace opened
            ' on entry.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and logged once,
            ' here.
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_PreInit_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEX
        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        Dim oFolderInfosCopy As FolderInfos
        Dim oFileInfosCopy As FileInfos
        Dim oFolderInfosDelete As FolderInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            'On copie le document dans le bon répertoire si cela est nécessaire (éviter les conflits 2 documents avec le même nom dans des répertoires différents)
            oFolderInfosCopy = New FolderInfos
            oFolderInfosCopy.SourceFolder = Paths.SourceFilePath
            oFolderInfosCopy.DestinationFolder = Paths(Resources)

            ' The copy is saved under the destination name from resources. Test and
            ' CheckWordDocument look for that same name.
            oFileInfosCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfosCopy.FileInfosList.Add(oFileInfosCopy)

            Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosCopy)

            ' This has to run before Presentations.Add, so the presentation created for the
            ' learner is not recorded as pre-existing.
            For Each oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation In My.Component.ApplicationManager.Application.Presentations
                oListPresentation.Add(oPresentation.FullName)
            Next

            'On active l'aplication
            My.Component.ApplicationManager.Application.Activate()

            'On ajoute une presentation
            oPres = My.Component.ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)

            'Maximize the powerpoint windows
            If Not oPres Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Restaurer les paramètres de ppt
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Etapes finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_Init_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEX

        Finally
            oFolderInfosCopy = Nothing
            oFileInfosCopy = Nothing
            oFolderInfosDelete = Nothing
            oPres = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        'Actions a effectuer en fin d'init, mais en mode actif

        Dim oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'Si une présentation existe
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                oPres = My.Component.ApplicationManager.Application.ActivePresentation

                'On ajoute la diapo
                oCustomLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)
                ' Index 1 inserts the slide in front of any existing slides.
                My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, oCustomLayout)

            End If

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_InitComplete_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEX

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As ReadyState

        Dim oReadyStateTemp As ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'On fait certaines actions génériques à tous powerpoint
            oReadyStateTemp = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state from the common tasks is passed back unchanged, and PowerPoint is
            ' not activated.
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyStateTemp
            End If

            'On rend visible le document powerpoint
            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_PreTest_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEX

        Finally
            oPres = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim bFoundOnePresentation As Boolean
        Dim bFoundWith2Shape As Boolean
        Dim bFoundWithLayout As Boolean
        Dim oDialogText As New Tools.DialogBox

        'Début Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The result is created before the Try, so the caller holds a fresh object even when
        ' an exception escapes.
        result = New Result

        Try
            'Le fichier source ne doit pas être ouvert
            If oDialogText.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Au moins 1 présentation doit être ouverte
            If My.Component.ApplicationManager.Application.Presentations.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'On est obligé de le faire ainsi car on a qu'un seul break dans l'enum
            '1 - On cherche une présentation avec 4 slides
            '2 - On cherche une présentation avec 2 shapes dans chaque slide 
            '3 - On cherche une présentation avec le nouveau custom layout créé
            GetPresentationList(bFoundOnePresentation, bFoundWith2Shape, bFoundWithLayout)

            'Si la condition du plugin n'est pas respecté
            If Not bFoundOnePresentation Or Not bFoundWith2Shape Or Not bFoundWithLayout Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_Test_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oEX

        Finally
            oDialogText = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        Dim oReadyStateTemp As ReadyState
        Dim oDBox As New Tools.DialogBox 'Boite de dialogue

        'Début Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'On exécute les actions génériques de testcomplete 
            oReadyStateTemp = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Only a None state purges the working and template folders before returning.
                ' Any other non-Ok state returns without that cleanup.
                If oReadyStateTemp.ReadyState = ReadyState.EnuReadyState.None Then
                    'purge les fichiers dans le working dir et dans le template dir
                    Dim oReadyStateTempClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If the purge fails, its state is returned in place of None.
                    If oReadyStateTempClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return oReadyStateTempClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyStateTemp
            End If

            'On restaure les paramètres du plugin dans ppt
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)


            'On ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'On ferme les nouveaux fichiers créés
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            'On ferme tous les autres fichiers si ceux ci existent
            oReadyStateTemp = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyStateTemp
            End If

            'On teste le document word
            oReadyStateTemp = CheckWordDocument()
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyStateTemp
            End If

            'On restaure les paramètres s'ils ont été modifiés
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'purge les fichiers dans le working dir et dans le template dir
            oReadyStateTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyStateTemp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyStateTemp
            End If

            'Quitter l'application
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_TestComplete_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEX

        Finally
            oDBox = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

    Private Sub GetPresentationList(ByRef bFoundOnePresentation As Boolean, ByRef bFoundWith2Shape As Boolean, ByRef bFoundWithLayout As Boolean)

        Dim oPresList As New List(Of Microsoft.Office.Interop.PowerPoint.Presentation)
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' The flags are reset before anything else, so no caller value survives, even when an
        ' exception is thrown later.
        bFoundOnePresentation = False
        bFoundWith2Shape = False
        bFoundWithLayout = False

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "GetPresentationList")

        Try

            'On cherche des presentations avec 4 slides
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                oPres = My.Component.ApplicationManager.Application.Presentations(i)
                ' Only presentations with exactly four slides and an empty Path qualify. A
                ' presentation that has never been saved has an empty Path, so a file opened
                ' from disk does not count. And does not short-circuit, so both properties are
                ' read for every presentation.
                If oPres.Slides.Count = 4 And oPres.Path = "" Then
                    bFoundOnePresentation = True
                    oPresList.Add(oPres)
                End If
            Next

            'On cherche des presentations avec 2 shapes dans chaque slide 
            For i As Integer = oPresList.Count - 1 To 0 Step -1
                ' Slides is 1-based. Indexes 1 to 4 are always valid here because every entry
                ' has exactly four slides.
                For j As Integer = 1 To 4
                    If oPresList.Item(i).Slides(j).Shapes.Count <> 2 Then
                        ' A failing presentation is dropped, so the layout search below only
                        ' sees presentations that passed both earlier checks.
                        oPresList.RemoveAt(i)
                        Exit For
                    End If
                Next
            Next
            ' One presentation left with two shapes on each slide is enough.
            bFoundWith2Shape = oPresList.Count > 0

            'On cherche des presentations avec le nouveau custom layout créé
            For Each oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation In oPresList
                ' Exit For leaves only this inner loop, and the outer loop keeps scanning.
                ' That does no harm, since the flag only ever goes from False to True.
                For k As Integer = oPresentation.SlideMaster.CustomLayouts.Count To 1 Step -1
                    ' Layouts are matched by name against Var_CustomLayoutName. One remaining
                    ' presentation holding such a layout is enough.
                    If oPresentation.SlideMaster.CustomLayouts(k).Name = Resources.GetStringValue("Var_CustomLayoutName") Then
                        bFoundWithLayout = True
                        Exit For
                    End If
                Next
            Next

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetPresentationList")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la fonction GetPresentationList", ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_GetPresentationList_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetPresentationList")
            Throw oEX

        Finally
            oPres = Nothing
            oPresList = Nothing

        End Try

        'Fin Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "GetPresentationList")

    End Sub

    Private Function CheckWordDocument() As ReadyState

        Dim oMsgBoxContent As New V1.Forms.MessageBoxContent
        Dim oDBox As New Tools.DialogBox 'Boite de dialogue

        'Debut Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CheckWordDocument")

        Try

            'Vérifier que le document réponse est fermé
            If oDBox.IsWordDocumentOpened(Resources.GetStringValue("File_DestinationName_1")) Then

                'sinon, affiche un message qui informe l'utilisateur qu'il doit fermer tous ses documents et continue tant qu'il ne l'a pas fait.
                With oMsgBoxContent
                    .Message = Resources.GetStringValue("General_Message_G")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckWordDocument", "ShowDialogAndWaitForManualAction")
                ' The returned state carries the message box content for the caller to show.
                ' Ok is returned only when the answer file is not open.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgBoxContent)
            Else
                Trace.TraceInformation("Retour : OK")
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckWordDocument", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            'Error found, this Exception is not logged
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckWordDocument")
            Throw

        Catch ex As Exception
            Dim oEX As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckWordDocument", ex)
            oEX.ErrorNumber = enuExceptionNumber.AU2x4215_CheckWordDocument_Error
            Trace.TraceError("Error : " & oEX.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckWordDocument")
            Throw oEX

        Finally
            oDBox = Nothing

        End Try

    End Function

#End Region

End Class
