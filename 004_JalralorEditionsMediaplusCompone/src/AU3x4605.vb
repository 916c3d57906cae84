' Runs one assigned unit through its lifecycle around a Word document. PreInit checks the
' application, empties the template folder and captures application settings. Init copies and
' opens the working file, then applies the settings to the document. InitComplete switches to
' print view and saves. PreTest checks the document, a bookmark and its shapes, and TestComplete
' restores settings and closes files. The pioUserParameters field links PreInit to Init and
' TestComplete, and every phase wraps unexpected exceptions with its own error number.
Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.DisplayingInformations
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports Office = Microsoft.Office.Interop.Office
Imports Word = Microsoft.Office.Interop.Word


''' <summary>
''' Class AU3x4605
''' </summary>
Partial Friend Class AU3x4605
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enum"
    ''' <summary>
    ''' Error numbers written into ErrorNumber when a phase wraps an exception that is not already a
    ''' WindowsApplicationException. Each member is tied to one phase or check, so a logged number
    ''' shows where the failure arose.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4605_PreInit_Error = 2021645
        AU3x4605_Init_Error = 2021646
        AU3x4605_InitComplete_Error = 2021647
        AU3x4605_PreTest_Error = 2021648
        AU3x4605_Test_Error = 2021649
        AU3x4605_TestComplete_Error = 2021650
        AU3x4605_isPreTest605Ok_Error = 2021651
    End Enum
#End Region

#Region "Variables membres"
    ''' <summary>
    ''' Settings captured by PreInit through SaveParamApplication, applied by Init through
    ''' SaveParamDocument and restored by TestComplete through RestoreParamDocument. PreInit must
    ''' therefore run on this instance first; it leaves the field unassigned when it returns early
    ''' or throws.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Constructeurs"
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit l'objet Paths
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' CType converts the pioPaths field to Component.Paths and throws InvalidCastException
            ' if it holds another type. Callers use its SourceFilePath, FullTemplatePath and
            ' indexed Paths(Resources) members to locate source, template and working folders.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methodes Publiques"
#End Region

#Region "Methodes Protegees"
#End Region

#Region "Methodes Privées"
#End Region

    ''' <summary>
    ''' Each step gates the next: the installation check, template-folder emptying, common tasks for
    ''' the process name, then capturing settings. The base PreInit runs only after all of them
    ''' succeed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Vérification de la disponibilité de l'application
            Dim localReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state is returned as is after closing the trace, so folder cleanup,
            ' settings capture and the base PreInit are all skipped.
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return localReadyState
            End If

            'Vide le dossier de configuration
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Traitements communs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramétres applicatifs
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch localException As WindowsApplicationException
            'Gestion des exceptions de type WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception already of this type keeps its own error number; the bare Throw also
            ' keeps its original stack, and only the trace is closed here.
            Throw

        Catch pException As System.Exception
            'Gestion des autres exceptions
            Dim localWindowsApplicationException As WindowsApplicationException = _
                New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                    Me.GetType.ToString, _
                        pException)
            ' Any other exception is wrapped with this phase's number and the original as inner
            ' exception, so callers handle a single exception type.
            localWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4605_PreInit_Error
            Trace.TraceError("Error : " & localWindowsApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw localWindowsApplicationException
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the base class's ReadyState becomes this
        ' method's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the configured working file, copies files into the template folder, opens the working
    ''' copy in Word and maximizes it. It then applies the settings captured by PreInit and runs the
    ''' final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim localDocument As Microsoft.Office.Interop.Word.Document = Nothing
        DebutTrace(Me.GetType.ToString, "Init")

        Dim localFileInfos As FileInfos
        Dim localFolderInfos As FolderInfos
        Dim localFolderInfosT As FolderInfos

        Try
            'Copie du fichier de configuration
            localFolderInfos = New FolderInfos
            localFolderInfos.SourceFolder = Paths.SourceFilePath
            localFolderInfos.DestinationFolder = Paths(Resources)
            ' Source and destination names come from resources, so the copy can be renamed. The
            ' same File_DestinationName_1 key later rebuilds the path that is opened below and
            ' looked up in PreTest.
            localFileInfos = New FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))
            localFolderInfos.FileInfosList.Add(localFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(localFolderInfos)

            'Copie des fichiers CGV dans FolderTemplate (Application-Versions-xxxx.mft\TEMPLATE)
            localFolderInfosT = New FolderInfos
            ' Unlike the first set, this FolderInfos gets no FileInfos entries, so which files
            ' reach the template folder is left to FileCopy.
            localFolderInfosT.SourceFolder = Paths.SourceFilePath
            localFolderInfosT.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(localFolderInfosT)

            'Ouverture du document
            localDocument = _
                My.Component.ApplicationManager.Application.Documents.Open( _
                    System.IO.Path.GetFullPath( _
                        System.IO.Path.Combine( _
                            localFolderInfos.DestinationFolder, _
                            Resources.GetStringValue("File_DestinationName_1"))))
            localDocument.Activate()
            If localDocument IsNot Nothing Then
                ' The opened document was just activated, so the active window maximized here is
                ' the one showing it.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramétres au niveau du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Traitements finaux
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch localException As WindowsApplicationException
            'Gestion des exceptions de type WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch pException As System.Exception
            'Gestion des autres exceptions
            Dim localWindowsApplicationException As WindowsApplicationException = _
                New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, _
                        pException)
            localWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4605_Init_Error
            Trace.TraceError("Error : " & localWindowsApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw localWindowsApplicationException

        Finally
            ' Only the local references are cleared; nothing here closes the document, which stays
            ' open in Word for the later phases.
            localFolderInfos = Nothing
            localFileInfos = Nothing
            localFolderInfosT = Nothing
            localDocument = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")

        ' Like PreInit, the base Init runs only on the success path.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Acts only when Word has at least one open document. With a count of zero, nothing is changed
    ''' or saved and only the base InitComplete runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Affichage en page entiere si document ouvert
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                'Passer le doc en page entière
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

                'Sauvegarder l'ouverture du document
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch localException As WindowsApplicationException
            'Gestion des exceptions de type WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch pException As System.Exception
            'Gestion des autres exceptions
            Dim localWindowsApplicationException As WindowsApplicationException = _
                New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, _
                        pException)
            ' The wrapping message is shared with Init, so this error number is what tells the two
            ' phases apart in logs.
            localWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4605_InitComplete_Error
            Trace.TraceError("Error : " & localWindowsApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw localWindowsApplicationException
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: application and open files, activation, locating the working
    ''' copy, its active state, its bookmark, its shapes, then isPreTest605Ok. The first non-Ok
    ''' ReadyState is returned unchanged, later checks are skipped, and the base PreTest runs only
    ''' if all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim localDocument As Microsoft.Office.Interop.Word.Document = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim localReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérification de la présence du traitement de texte et de l'ouverture des fichiers
            localReadyState = My.Component.PreTest.CommonTasks(Resources)
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return localReadyState
            End If

            'Activation du traitement de texte
            My.Component.ApplicationManager.Activate()

            'Recherche du fichier CGV et de son ouverture
            localReadyState = _
                My.Component.PreTest.GetDocument( _
                    Resources, _
                    localDocument, _
                    System.IO.Path.GetFullPath( _
                        System.IO.Path.Combine( _
                            Paths(Resources), _
                            Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built the same way as the file Init opened, Paths(Resources) plus
            ' File_DestinationName_1. The lookup therefore targets that working copy, and the
            ' following checks receive the document held in localDocument.
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return localReadyState
            End If

            'Vérification de l'état Active du document
            localReadyState = My.Component.PreTest.IsDocumentActive(Resources, localDocument)
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return localReadyState
            End If

            'Vérification de la présence des signets
            Dim localBookmarks As String()
            ' Only the bookmark named e01 is required; any other name added to this array would be
            ' checked too.
            localBookmarks = New String() {"e01"}

            localReadyState = My.Component.PreTest.IsBookmarkOK(Resources, localDocument, localBookmarks)
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return localReadyState
            End If

            'Vérification de la présence et de la sauvegarde
            'de chaque shape dans la liste
            localReadyState = My.Component.PreTest.isShapesOk(Resources, localDocument)
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return localReadyState
            End If

            'Vérification de la mise à jour des champs de la page de garde
            localReadyState = isPreTest605Ok(localDocument)
            ' The final, unit-specific check comes last, so it only sees a document that already
            ' passed the bookmark and shape checks.
            If localReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return localReadyState
            End If

        Catch localException As WindowsApplicationException
            'Gestion des exceptions de type WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch pException As System.Exception
            'Gestion des autres exceptions
            Dim localWindowsApplicationException As WindowsApplicationException = _
                New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                    Me.GetType.ToString, pException)
            localWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4605_PreTest_Error
            Trace.TraceError("Error : " & localWindowsApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw localWindowsApplicationException

        Finally
            ' Clearing the local reference leaves the document open for the test phase.
            localDocument = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Unlike the other phases, this never calls the base class; its result comes from CommonTasks
    ''' or from the closing helpers.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Traitements commun au fichier de config
            Dim localReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            localReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Ok falls through to the cleanup below. None closes every file in both the working
            ' and template folders. For example, if that close yields Ok, the None state is still
            ' returned and settings are not restored. Any other state is returned at once.
            Select Case localReadyState.ReadyState
                Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok
                    'Rien à faire
                Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None
                    'Fermeture  
                    Dim localCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                        Paths(Resources), _
                        Paths.FullTemplatePath(Resources), _
                        Resources)
                    ' A failed close takes precedence, so its state is reported instead of the
                    ' None state.
                    If localCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return localCloseReadyState
                    End If
                    FinTrace(Me.GetType.ToString, "TestComplete")
                    Return localReadyState
                Case Else
                    FinTrace(Me.GetType.ToString, "TestComplete")
                    Return localReadyState
            End Select

            'Restauration des paramétres au niveau de l'application
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichiers
            localReadyState = _
                My.Component.TestComplete.CloseOtherFiles( _
                Resources)
            ' Settings restore, closing the working file and closing the others run only on the Ok
            ' branch; the state reported is CloseOtherFiles' result.
            FinTrace(Me.GetType.ToString, "TestComplete")

            Return localReadyState

        Catch localException As WindowsApplicationException
            'Gestion des exceptions de type WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch pException As System.Exception
            'Gestion des autres exceptions
            Dim localWindowsApplicationException As WindowsApplicationException = _
                New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                    Me.GetType.ToString, pException)
            ' Wrapped like the other phases, with this phase's number and the original exception
            ' kept as inner exception.
            localWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4605_TestComplete_Error
            Trace.TraceError("Error : " & localWindowsApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw localWindowsApplicationException
        End Try
    End Function

End Class
