' Drives one Word exercise through the phases PreInit, Init, PreTest and TestComplete, each called
' by the base Manager and each ending by returning the base class's result. PreInit checks that
' the application is installed, empties the template folder and saves the application options.
' Init copies the working file and the template material, then opens the copy in Word. PreTest
' checks the environment, the open document and its bookmarks, and TestComplete restores options
' and closes files. The options object saved in PreInit is reused by Init and TestComplete, so
' PreInit must succeed first. Every phase stops at the first non-Ok ReadyState and wraps
' unexpected exceptions with a phase-specific error number.
Imports System
Imports Microsoft.VisualBasic

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4305 : Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication. Init passes it to SaveParamDocument, and
    ''' TestComplete passes it to RestoreParamDocument and RestoreParamApplication. If PreInit
    ''' returned early or threw before saving, it is still Nothing when those calls receive it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Constante indiquant le numéro de chaque erreur
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's generic Catch stores one of these on the wrapping exception, so callers can
        ''' tell which phase failed. A WindowsApplicationException raised inside a phase is rethrown
        ''' as is and keeps its own number.
        ''' </summary>
        AU3x4305_PreInit_Error = 2021363
        AU3x4305_Init_Error = 2021364
        AU3x4305_InitComplete_Error = 2021366
        AU3x4305_PreTest_Error = 2021368
        AU3x4305_Test_Error = 2021370
        AU3x4305_TestComplete_Error = 2021371
    End Enum

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim uGuid As System.Guid
            Return uGuid
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. DirectCast throws if that field holds an
    ''' object of another type. The phases call Paths(Resources), which goes through this getter and
    ''' then indexes the returned Component.Paths with Resources.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes en surchage de la classe Manager"

    ''' <summary>
    ''' Returns the install-check ReadyState unchanged when it is not Ok. In that case the folder is
    ''' not emptied and the options are not saved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Verification de la siponibilté de l'application
            Dim ioReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            ' Runs before Init copies into FullTemplatePath, so that folder holds only what Init
            ' copies there.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Autres taches
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des valeurs des options
            ' ----------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrows without wrapping, so the original ErrorNumber and stack are kept. FinTrace
            ' is called first because the trace would otherwise stay open.
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the original exception as inner exception, logged
            ' through Trace.TraceError and thrown with the PreInit error number.
            Dim WindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4305_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", WindowsApplicationException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsApplicationException
        End Try

        'Fonctionnement nominal 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init performs two copies and opens the first copied file in Word. It then saves the document
    ''' options into pioUserParameters and runs FinalTasks with the resources and paths.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfosCopyFile As Client.Plugin.Base.Component.FolderInfos
        Dim FolderInfosCopyFile As Client.Plugin.Base.Component.FolderInfos

        Try
            ' The first copy moves a single file, File_SourceName_1, from SourceFilePath into
            ' Paths(Resources) under the name File_DestinationName_1.
            ioFolderInfosCopyFile = New Client.Plugin.Base.Component.FolderInfos
            ioFolderInfosCopyFile.SourceFolder = Paths.SourceFilePath
            ioFolderInfosCopyFile.DestinationFolder = Paths(Resources)

            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfosCopyFile.FileInfosList.Add(ioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfosCopyFile)

            ' The second copy targets the template folder emptied by PreInit. It adds no FileInfos
            ' entries, so what gets copied is decided by FileSystem.FileCopy for an empty list.
            FolderInfosCopyFile = New Client.Plugin.Base.Component.FolderInfos
            FolderInfosCopyFile.SourceFolder = Paths.SourceFilePath
            FolderInfosCopyFile.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfosCopyFile)

            'Ouverture du document qui doit être restitué
            With My.Component.ApplicationManager.Application.Documents
                ' The path is built from the first copy's destination folder and destination name,
                ' so Word opens the copy rather than the source file. PreTest later looks up the
                ' document by this same path.
                ioDocument = .Open(IO.Path.GetFullPath(IO.Path.Combine(ioFolderInfosCopyFile.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

                'Force l'activation du document en BL 479093
                ioDocument.Activate()

                If Not ioDocument Is Nothing Then
                    'Force la taille d'affichage du document à "plein écran"
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If
            End With

            ' Sauvegarde des valeurs des options du document
            ' ----------------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Autres activités
            ' ----------------
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim WindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4305_Init_Error
            Trace.TraceError(String.Concat("Error : ", WindowsApplicationException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsApplicationException

        Finally
            ' Clears the local references on every exit path, including the throwing ones. The
            ' opened document stays open in Word for the later phases.
            ioFolderInfosCopyFile = Nothing
            ioFileInfos = Nothing
            FolderInfosCopyFile = Nothing
            ioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init result is returned only after both copies, the open and the option saving
        ' completed without an exception.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The four checks run in a fixed order: environment, document lookup, active document,
    ''' bookmarks. The first ReadyState that is not Ok is returned, and base PreTest is not called
    ''' in that case.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim ioReadyState As ReadyState
            Dim strBookmark As String()

            ' Vérification environnement
            ' --------------------------
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Activer/ouvrir l'application Word
            ' ---------------------------------
            My.Component.ApplicationManager.Activate()

            ' Recuperer le document actif
            ' Le rendre actif si ce n'est pas le cas
            ' --------------------------------------
            ioReadyState = My.Component.PreTest.GetDocument(Resources, ioDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument fills ioDocument by reference from the expected path. The following
            ' checks run against that instance.
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Verifier que le document est actif
            ' ----------------------------------
            ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDocument)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Verifier que les signets du document sont bien positionne
            '----------------------------------------------------------
            strBookmark = New String() {"e01", "s01", "t01"}

            ' All three bookmark names, e01, s01 and t01, are passed in a single call. One non-Ok
            ' result covers the whole set.
            ioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioDocument, strBookmark)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim WindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4305_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", WindowsApplicationException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsApplicationException

        Finally
            ' Only the local reference is cleared; the document is not closed here.
            ioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' TestComplete restores the document options, closes the working file and any other open
    ''' files, and restores the application options. It then closes whatever remains open in the
    ''' working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ioReadyState As ReadyState
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers the folder cleanup. If that cleanup
                ' fails, its state is returned. Otherwise the original CommonTasks state is
                ' returned, so both options restores are skipped.
                If ioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Restauration des options du document
            ' ------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Fermer le fichier selectionne ou actif
            ' --------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer tous les autres fichiers qui auraient pu etre ouvert
            ' -----------------------------------------------------------
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication and the final folder cleanup
            ' run, so the application options stay as the exercise left them.
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Restauration des options de l'application
            ' -----------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Nettoyer - fermer les fichiers qui pourrait être ouvert
            ' ------------------------------------------------------
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This cleanup covers the same two folders as the None branch above: Paths(Resources)
            ' and the template path.
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim WindowsApplicationException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4305_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", WindowsApplicationException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Base TestComplete runs only when every closing and restoring step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
