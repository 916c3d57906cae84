' Runs one Word assigned unit through its lifecycle phases. PreInit checks that Word is installed,
' clears the template folder and saves the application's user parameters. Init copies the source
' document and templates into working folders and opens the working copy. InitComplete saves the
' copy and hides a command bar, PreTest checks the open document, and TestComplete restores the
' saved settings and closes the files. The user parameters captured in PreInit are read by Init,
' PreTest and TestComplete, so PreInit must run first; each phase returns early on a non-Ok ready
' state and otherwise ends by calling the base version of the same phase.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component


Friend Class AU3x4402
    Inherits Base.V1.AssignedUnit.Manager

#Region " Private ENUMs"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, so a WindowsApplicationException
    ''' caught by the caller can be traced back to the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4402_PreInit_Error = 2021121
        AU3x4402_Init_Error = 2021122
        AU3x4402_InitComplete_Error = 2021123
        AU3x4402_PreTest_Error = 2021124
        AU3x4402_Test_Error = 2021125
        AU3x4402_TestComplete_Error = 2021126
    End Enum
#End Region

#Region " Private variables "
    ''' <summary>
    ''' Holds what SaveParamApplication returns in PreInit. It stays Nothing until PreInit reaches
    ''' that step, and is later handed to the save, check and restore helpers of the other phases.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
#End Region

#Region " Public Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field. The getter uses CType, so pioPaths must hold a
    ''' Component.Paths or Nothing, or reading this property raises an InvalidCastException.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region " Public Methods "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Trace ON
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order here matters: the install check comes first, the template folder is emptied
        ' before Init copies templates into it, and the user parameters are captured last so later
        ' phases can restore them.
        Try
            ' Vérification que Word est bien installé
            Dim loReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' When Word is not reported as installed, no files are touched and that state is
            ' returned as is; MyBase.PreInit is not called in that case.
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            ' Suppression des fichiers si besoin
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' PreInit - Sauvegarde des paramètres applicatifs
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' PreInit - Sauvegarde des paramètres utilisateurs de l'applicatif
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number; only the trace is closed before it is rethrown.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and kept as the inner
            ' exception, so callers only need to handle one exception type.
            Dim loEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4402_PreInit_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loEx
        End Try

        ' Trace OFF
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded, and the base result becomes this phase's
        ' result.
        Return MyBase.PreInit()        ' appel l'initialisation standard de l'objet mère

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Déclaration des variables
        Dim loWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim loFileInfos As Base.Component.FileInfos
        Dim loFolderInfos As Base.Component.FolderInfos
        Dim loFolderInfosTemplate As Base.Component.FolderInfos

        ' Trace ON
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The outer Try exists for its Finally, which clears the local references whether the
        ' inner block succeeds or throws. The inner Try classifies exceptions the same way the
        ' other phases do.
        Try
            Try
                ' COM - Copie du fichier source vers le dossier de travail
                loFolderInfos = New Base.Component.FolderInfos
                ' Working copy: File_SourceName_1 from the source folder is copied into the folder
                ' that Paths yields for the current Resources, under the name
                ' File_DestinationName_1. PreTest later looks the document up by that same
                ' combined path.
                loFolderInfos.SourceFolder = Paths.SourceFilePath
                loFolderInfos.DestinationFolder = Paths(Me.Resources)
                loFileInfos = New Base.Component.FileInfos( _
                    Me.Resources.GetStringValue("File_SourceName_1"), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))
                loFolderInfos.FileInfosList.Add(loFileInfos)
                ' Éxécute la copie du fichier
                Base.Component.FileSystem.FileCopy(loFolderInfos)

                ' COM - Copie des templates
                loFolderInfosTemplate = New Base.Component.FolderInfos
                ' Second copy targets the template folder that PreInit emptied. No file entries
                ' are added to this FolderInfos, so FileCopy decides what gets copied.
                loFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
                loFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
                ' Éxécute la copie du fichier
                Base.Component.FileSystem.FileCopy(loFolderInfosTemplate)

                ' FILE - Ouverture du fichier de travail et activation de celui-ci
                loWordDocument = ApplicationManager.Application.Documents.Open( _
                    System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                    loFolderInfos.DestinationFolder, _
                    Me.Resources.GetStringValue("File_DestinationName_1"))))
                ' The document is opened from the absolute path of the destination copy, so Word
                ' edits the working copy rather than the source file.
                loWordDocument.Activate()

                ' COM - Afficher l'application en fenêtre agrandie
                If Not loWordDocument Is Nothing Then
                    ' Maximizes the active window, which is the window of the document just
                    ' activated.
                    ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' USR - Sauvegarde des paramètres utilisateurs du document
                My.Component.Init.SaveParamDocument(Me.pioUserParameters)

                ' InitFinal
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim loEx As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                loEx.ErrorNumber = enuExceptionNumber.AU3x4402_Init_Error
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw loEx
            End Try

        Finally
            ' Only the local references are released; the document itself stays open in Word for
            ' the later phases.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loFolderInfosTemplate = Nothing
            loWordDocument = Nothing
        End Try

        ' Trace OFF
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim lsStyleWindow As String = ""

        ' Trace ON
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no open document, both the save and the command bar hiding are skipped, and the
            ' phase still returns the base result.
            If ApplicationManager.Application.Documents.Count > 0 Then

                ' Sauvegarde du Document
                DirectCast(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()

                ' Cache la fenêtre
                lsStyleWindow = Me.Resources.GetStringValue("Var_StyleWindow")
                ' Scans the command bars from last to first and hides only the first one whose
                ' name equals Var_StyleWindow. For example, with 3 bars and a match at index 2,
                ' bars 3 and 2 are checked and bar 1 is not.
                For i As Integer = ApplicationManager.Application.CommandBars.Count To 1 Step -1

                    If ApplicationManager.Application.CommandBars(i).Name = lsStyleWindow Then
                        ApplicationManager.Application.CommandBars(i).Visible = False
                        Exit For
                    End If

                Next
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim loEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4402_InitComplete_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loEx
        End Try

        ' Trace OFF
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim loWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim lReadyState As AssignedUnit.ReadyState
        Dim loBookmarks As String()

        ' Trace ON
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order, and the first non-Ok state is returned at once, which
        ' skips the later checks and MyBase.PreTest. A run therefore reports only the first
        ' problem found.
        Try
            ' PreTest - Classique
            lReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' Activation de l'application Word
            ApplicationManager.Activate()

            ' PreTest - Recupère le document de travail
            lReadyState = My.Component.PreTest.GetDocument( _
                Me.Resources, _
                loWordDocument, _
                System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' loWordDocument starts as Nothing and is passed to GetDocument along with the path
            ' Init opened. The later checks work on whatever the variable holds after this call.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' PreTest - vérification que bien le bon document est actif
            lReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, loWordDocument)

            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' NUM - Vérifie la numérotation de tous les paragraphes à chiffres.
            lReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, loWordDocument, Me.pioUserParameters)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' GUI - Vérifie la présence des signets dans le corps WORD
            loBookmarks = New String() {"e01", "s01"}
            ' The document is checked for the two bookmarks e01 and s01; a non-Ok result stops the
            ' phase here.
            lReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, loWordDocument, loBookmarks)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim loEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4402_PreTest_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loEx

        Finally
            ' Only the local reference is dropped; the document stays open for TestComplete to
            ' close.
            loWordDocument = Nothing
        End Try

        ' Trace OFF
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Trace ON
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Cleanup runs in this order: document settings restored, working file saved and closed,
        ' other documents closed, application settings restored, and then the working and template
        ' folders closed.
        Try
            ' Fermeture de tous les documents
            Dim loReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks yields None, the files in both folders are still closed. A
                ' failure there is returned instead; otherwise the original None state is
                ' returned. Any other non-Ok state is returned without that attempt.
                If loReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim loReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If loReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            ' Remet le document en Show
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' Sauvegarde et Fermeture du document commenté
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des documents ouverts
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A non-Ok result from CloseOtherFiles stops the phase before RestoreParamApplication
            ' and the folder cleanup can run.
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            ' Restaure l'état de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Ferme tous les fichiers contenu dans les dossiers
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' The last step closes the files in both folders, using the same call as the None path
            ' above.
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim loEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4402_TestComplete_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loEx

        End Try

        ' Trace OFF
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after every cleanup step has reported Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
