' Runs one assigned unit in Word through the plugin's staged lifecycle of PreInit, Init, PreTest
' and TestComplete, each overriding the base manager and ending with the base implementation's
' result when every step succeeds. PreInit checks the application and saves the user parameters
' into a field. Init, PreTest and TestComplete then read that field, so the phases must run in
' that order. Init copies the source file and template folder, opens the copy in Word and records
' document settings; PreTest checks the opened document; TestComplete restores settings, closes
' files, quits Word and restores the gallery. Each phase returns the first non-Ok ReadyState a
' helper reports and wraps unexpected exceptions in a WindowsApplicationException carrying that
' phase's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component


Friend Class AU3x4213
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des variables"
    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication and Nothing until then; Init, PreTest's
    ''' numbering check and both restore steps in TestComplete pass it on, so running those phases
    ''' without a completed PreInit hands them Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Each phase's general Catch stamps its own value on the wrapping exception, so a logged error
    ''' number tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4213_PreInit_Error = 2021468
        AU3x4213_Init_Error = 2021469
        AU3x4213_InitComplete_Error = 2021470
        AU3x4213_PreTest_Error = 2021471
        AU3x4213_Test_Error = 2021474
        AU3x4213_TestComplete_Error = 2021476
    End Enum
#End Region

#Region "Property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Exposes the stored paths object as the Word component's Paths type; the getter's CType
    ''' throws InvalidCastException if pioPaths holds an incompatible type, and the calling phase's
    ''' general Catch then wraps it.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Pre-Init"
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lc_readyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' If the application isn't reported ready, its state is returned before the template
            ' folder is emptied or parameters are saved, so pioUserParameters stays Nothing.
            lc_readyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lc_readyState
            End If

            ' Clears the template destination that Init later copies into, so files left from an
            ' earlier run don't remain there.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Tache exécutées par toutes les UT
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application type pass through unchanged and keep their own
            ' error number; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new one tagged with the PreInit
            ' number, which is logged before it is thrown.
            Dim lc_exApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lc_exApplication.ErrorNumber = enuExceptionNumber.AU3x4213_PreInit_Error
            Trace.TraceError("Error : " & lc_exApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw lc_exApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded; the final state of the phase comes from the base
        ' class.
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim l_wrdDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim lc_objInfoFolderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim lc_objInfoFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim lc_objTemplateInfoFolderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Try

            ' The inner Try converts errors while the outer Finally releases the local references
            ' whether the phase completes, returns or throws.
            Try
                ' copier le fichier source (e01c02.doc) du répertoire Rddirect dans le répertoire de l'UT (3x42.13) 
                lc_objInfoFolderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
                lc_objInfoFolderInfo.SourceFolder = Paths.SourceFilePath
                lc_objInfoFolderInfo.DestinationFolder = Paths(Resources)

                ' One file pair read from resources is listed, so the document lands in the unit
                ' folder under the destination name that Open below and PreTest both rely on.
                lc_objInfoFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                lc_objInfoFolderInfo.FileInfosList.Add(lc_objInfoFileInfo)
                FileSystem.FileCopy(lc_objInfoFolderInfo)

                ' The second copy targets the template folder emptied in PreInit and adds no file
                ' entries to its list.
                lc_objTemplateInfoFolderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
                lc_objTemplateInfoFolderInfo.SourceFolder = Paths.SourceFilePath
                lc_objTemplateInfoFolderInfo.DestinationFolder = Paths.FullTemplatePath(Resources)
                FileSystem.FileCopy(lc_objTemplateInfoFolderInfo)

                ' The path joins the same destination folder and resource name used by the copy
                ' above, and GetFullPath makes it absolute before Word opens it.
                l_wrdDocument = ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lc_objInfoFolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

                l_wrdDocument.Activate()

                If Not l_wrdDocument Is Nothing Then
                    ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' sauvegarde des paramètres du document
                My.Component.Init.SaveParamDocument(pioUserParameters)

                ' Document settings are saved only after the document is open and active; backup
                ' galleries are then created before the final tasks run.
                My.Component.Init.CreateBackupGalleries(Resources, Paths)

                ' taches finales
                My.Component.Init.FinalTasks(Resources, Paths)
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim lc_exApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                lc_exApplication.ErrorNumber = enuExceptionNumber.AU3x4213_Init_Error
                Trace.TraceError("Error : " & lc_exApplication.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw lc_exApplication
            End Try
        Finally
            ' Only the managed references are cleared; nothing here closes the document, which
            ' stays open in Word for PreTest.
            lc_objInfoFolderInfo = Nothing
            lc_objInfoFileInfo = Nothing
            lc_objTemplateInfoFolderInfo = Nothing
            l_wrdDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "Pre-Test"
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' Passed to GetDocument and then to each following check; the checks run in order and the
        ' first non-Ok state ends the phase.
        Dim l_wrdDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Try
            Dim lc_readyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Try
                ' Tache exécutées par toutes les UT
                lc_readyState = My.Component.PreTest.CommonTasks(Resources)
                If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return lc_readyState
                End If

                ' activation du logiciel
                ApplicationManager.Activate()

                ' recuperer le texte et sauvegarder ce document comme test3x42-13
                lc_readyState = My.Component.PreTest.GetDocument(Resources, l_wrdDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return lc_readyState
                End If

                ' Le document est il actif ?
                lc_readyState = My.Component.PreTest.IsDocumentActive(Resources, l_wrdDocument)
                If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return lc_readyState
                End If

                ' is Numberparagraph en option local
                lc_readyState = My.Component.PreTest.IsNumberparagraphOK(Resources, l_wrdDocument, pioUserParameters)
                If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return lc_readyState
                End If


                ' Il faut absoulement conserver les signets s01 -e01 - t01
                ' conserver les signets mais aussi le contenu textuel des deux premiers éléments. 

                Dim listSignets As String() = {"e01", "s01", "t01"}

                ' All three bookmark names go to one check; a non-Ok state here returns before the
                ' base PreTest is called.
                lc_readyState = My.Component.PreTest.IsBookmarkOK(Resources, l_wrdDocument, listSignets)
                If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return lc_readyState
                End If
            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim lc_exApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                lc_exApplication.ErrorNumber = enuExceptionNumber.AU3x4213_PreTest_Error
                Trace.TraceError("Error : " & lc_exApplication.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw lc_exApplication
            End Try
        Finally
            ' Clears the reference only; the document itself stays open for TestComplete to close.
            l_wrdDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"

#End Region

#Region "Test and TestComplete"
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Tache exécutées par toutes les UT
            Dim lc_readyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks reports State_DOUBT, the files in both Jalralor folders are
            ' closed before returning. If that close also fails, its state wins over the
            ' original one. Other states that are not ready return at once, and no settings
            ' are restored.
            If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers closing files in the unit folder and template
                ' folder; for example, None followed by an Ok close still returns None, while None
                ' followed by a failed close returns the close's state.
                If lc_readyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lcd_readyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If lcd_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lcd_readyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lc_readyState
            End If

            'Restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' fermer le fichier qui a servit pour le test [test3x42-13.doc]
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Document settings are already restored by now, but a non-Ok state here skips
            ' restoring application settings, quitting Word and restoring the gallery.
            lc_readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lc_readyState
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' s'il y a encore un document ouvert dans Winword on l'enferme puisque nous ne sauvegardons pas les ''autres documents'', 
            ' nous ferons une restauration de la galerie des en-têtes
            lc_readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The folder close must succeed before Word is quit; a non-Ok state returns with Word
            ' still running and the gallery not restored.
            If lc_readyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lc_readyState
            End If
            ' Word is quit before RestoreGallery, so the gallery is restored with Word closed.
            ApplicationManager.QuitApplication()

            ' restuaration de la galerie 
            My.Component.TestComplete.RestoreGallery(Resources, Paths)
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lc_exApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lc_exApplication.ErrorNumber = enuExceptionNumber.AU3x4213_TestComplete_Error
            Trace.TraceError("Error : " & lc_exApplication.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lc_exApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the other phases, the base result is returned only after every step has passed.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
