' Drives one assigned unit through its lifecycle phases against Word: PreInit checks the
' application is installed, empties the template folder, runs shared tasks and saves the
' application parameters. Init copies the model file into the project and template folders, opens
' the project copy and applies document parameters. PreTest checks the document and its bookmarks,
' and TestComplete restores parameters and closes files. The user parameters saved in PreInit are
' the shared state read by Init and TestComplete, so PreInit must run first. Every phase rethrows
' a WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports System.IO
Imports System.IO.File
Imports Microsoft.Office.Interop.Word
''' <summary>
''' Overrides the base manager's lifecycle phases; each one returns the base implementation's state
''' only when every step succeeds, otherwise the first non-Ok state found.
''' </summary>
Friend Class AU3x4216
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' Filled by PreInit and read by Init and TestComplete; if PreInit has not run it is still
    ''' Nothing when those phases use it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' A new Guid is built from the same literal on each read, so callers must compare by value,
    ''' not by reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Guid d'identification de la classe
            Return New System.Guid("{3299490F-0623-44AF-927D-2894E2F5FF77}")
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths: the getter casts it to Component.Paths and the
    ''' setter stores it back unchanged.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each DebutTrace is matched by a FinTrace on the normal exit and in both catch branches.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérifier si l'application est installée
            '---------------------------------------
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            ' A non-Ok state is returned as is, so the folder is not emptied, parameters are not
            ' saved and MyBase.PreInit is not called.
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return pioReadyState
            End If

            'Vider le dossier de travail
            '---------------------------------------
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(MyBase.Resources))

            'Tâches communes à l'ensemble des AU
            '-----------------------------------
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)

            'On sauvegarde le plugin de la AU
            '---------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch exWAE As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with Throw alone, so its error number and
            ' stack trace reach the caller unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this class name, keeping the original as the
            ' inner exception.
            Dim exWA As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + _
                                                       Me.GetType.ToString, ex)
            ' The error number tells which phase failed; each phase's catch uses its own value
            ' from enuExceptionNumber.
            exWA.ErrorNumber = enuExceptionNumber.AU3x4216_PreInit_Error
            Trace.TraceError("Error : " + exWA.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw exWA

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function


#End Region


#Region "Init"

    'La méthode Init de la classe. (Partie optionnelle)
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Both FolderInfos share the same source folder but get different destinations: the
        ' project folder and the template folder.
        Dim pioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pioFolderInfosTpl As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        ' Only this method's reference; the Finally block drops it but does not close the document
        ' in Word.
        Dim pioDocument As Document = Nothing

        Try
            '1ere commande
            'Copie du fichier modèle dans le fichier projet
            '----------------------------------------------
            pioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' First copy: File_SourceName_1 from the source folder into the project folder under
            ' the name File_DestinationName_1.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(MyBase.Resources)
            pioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), _
                                                                                         MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' The file pair must be in FileInfosList before FileCopy runs, since FileCopy receives
            ' only the FolderInfos.
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

            'Copie du fichier modèle dans le dossier template
            '----------------------------------------------
            pioFolderInfosTpl = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Second copy: no FileInfos are added here, so what is copied is left to FileCopy's
            ' handling of an empty list; the template folder was emptied in PreInit.
            pioFolderInfosTpl.SourceFolder = Paths.SourceFilePath
            pioFolderInfosTpl.DestinationFolder = Paths.FullTemplatePath(MyBase.Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfosTpl)

            'Ouverture du fichier modèle
            '----------------------------------------------
            pioDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path opened is the project folder combined with File_DestinationName_1, the same
            ' path PreTest later looks up.
            pioDocument.Activate()

            If pioDocument IsNot Nothing Then
                ' The window state is set on the application's active window, which is the
                ' document activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'On modifie les paramètres du document
            '---------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tâches communes à l'ensemble des AU
            '-----------------------------------
            My.Component.Init.FinalTasks(MyBase.Resources, Paths)

        Catch exWAE As WindowsApplicationException
            ' The catch branches follow the same pattern as in PreInit, with the Init error
            ' number.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exWA As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + _
                                                       Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU3x4216_Init_Error
            Trace.TraceError("Error : " + exWA.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWA

        Finally
            ' Runs on success and on failure; it only drops local references and does not undo the
            ' copies or close the opened document.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfosTpl = Nothing
            pioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' If any step fails, an exception is thrown before this line, so MyBase.Init is never
        ' reached.
        Return MyBase.Init()

    End Function
#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Holds the result of each check in turn; the first non-Ok value is returned and the later
        ' checks are skipped.
        Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Document actif
        Dim pioDocument As Document = Nothing

        Try

            'Etape Id 1: 
            'Vérifie que l'user_param de Word est OK
            '-----------------------------------------------------
            pioReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources)
            ' If the shared checks fail, the application is not activated and the document is
            ' never looked up.
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Activation de l'application
            '---------------------------
            My.Component.ApplicationManager.Activate()

            'Récupère le document
            '---------------------------------------
            pioReadyState = My.Component.PreTest.GetDocument(MyBase.Resources, pioDocument, Path.GetFullPath(Path.Combine(Paths(MyBase.Resources), _
                                                                         MyBase.Resources.GetStringValue("File_DestinationName_1"))))

            'Un fichier JALRALOR est ouvert ?
            '----------------------------------------------
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The document is looked up by the full path of the project copy, the same path
                ' Init opened.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Vérifie si le template est actif
            '----------------------------------------------
            pioReadyState = My.Component.PreTest.IsDocumentActive(MyBase.Resources, pioDocument)
            ' Checks the document returned by GetDocument, so it depends on GetDocument having
            ' returned Ok.
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' Bookmark names passed as they stand to IsBookmarkOK; adding or removing one changes
            ' what the document must contain to pass.
            Dim pioBookmarkList As String() = {"e01", "s01", "s02", "t01"}
            'Les bookmarks sont OK ?
            '---------------------------------------
            pioReadyState = My.Component.PreTest.IsBookmarkOK(MyBase.Resources, pioDocument, pioBookmarkList)
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exWA As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + _
                                                       Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU3x4216_PreTest_Error
            Trace.TraceError("Error : " + exWA.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw exWA

        Finally
            ' Drops only the local reference; the document stays open for the test phase.
            pioDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all four checks return Ok.
        Return MyBase.PreTest()

    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'On vérifie qu'il n'y a pas eu de pb à la préparation de la AU
            '=============================================
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            ' Only IsNotReady triggers closing the files in both Jalralor folders; any other
            ' non-ready state is returned as is, with the files left open.
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state leads to closing the files in the project and template
                ' folders; any other non-Ok state is returned straight away with no cleanup.
                If pioReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'On ferme les fichiers ouverts (Si besoin, on force leur fermeture)
                    '---------------------------
                    Dim pioCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
                    ' If closing fails, its own state is returned instead of the CommonTasks
                    ' state; if it succeeds, the CommonTasks state is still returned on the next
                    ' lines.
                    If pioCloseReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioCloseReadyState
                    End If
                End If
                ' Even after a successful cleanup the phase ends here, so parameters are not
                ' restored and MyBase.TestComplete is not called.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If


            'On restaure les paramètres contextuels du document
            '====================================================
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'On ferme le fichier de travail
            '---------------------------
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            'On ferme tous les autres fichiers ouverts Sans les enregistrer
            '---------------------------
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' Document parameters are restored before the working file is closed; if
            ' CloseOtherFiles fails, application parameters are not restored and the folders are
            ' not cleaned.
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'On restaure les paramètres contextuels de l'application
            '====================================================
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'On remet les fichiers JALRALOR dans l'état dans lequel ils étaient avant l'exécution de la AU
            '---------------------------
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)
            ' Last step: it runs only after the application parameters are restored, and its
            ' failure state is returned instead of the base result.
            If pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If


        Catch exWAE As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exWA As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + _
                                                       Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU3x4216_TestComplete_Error
            Trace.TraceError("Error : " + exWA.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw exWA
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every close and restore step succeeded.
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' One error number per lifecycle phase, numbered in a row from 2021498 to 2021503, assigned in
    ''' the matching catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4216_PreInit_Error = 2021498
        AU3x4216_Init_Error = 2021499
        AU3x4216_InitComplete_Error = 2021500
        AU3x4216_PreTest_Error = 2021501
        AU3x4216_Test_Error = 2021502
        AU3x4216_TestComplete_Error = 2021503
    End Enum

#End Region

End Class
