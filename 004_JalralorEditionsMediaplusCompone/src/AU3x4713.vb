' Drives one assigned unit's Word session through the plugin lifecycle: PreInit checks that Word
' is installed, empties the template folder and captures the user's application settings, Init
' copies the resource-named files and opens the first one maximized, and InitComplete turns that
' document into a form-letter mail merge fed by the second file. PreTest checks that the same
' working document can be reached, and TestComplete restores the captured settings and closes
' every file the run left open. The settings held in pioUserParameters are written in PreInit and
' read in Init and TestComplete, so the phases must run in that order. Each phase brackets its
' work with start and end traces, rethrows WindowsApplicationException unchanged, and wraps any
' other exception with a phase-specific error number.
Option Explicit On
Option Strict On
Option Infer Off

''' <summary>Cette classe assure le catalogue en boldFFab+ de la capture "Ecran Word : liste des lettres d'invitation créées."</summary>
Friend Class AU3x4713
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Membres"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions so that a logged WindowsApplicationException shows
    ''' which phase failed; the values run consecutively from 2021927.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU3x4713_PreInit_Error = 2021927
        AU3x4713_Init_Error = 2021928
        AU3x4713_InitComplete_Error = 2021929
        AU3x4713_PreTest_Error = 2021930
        AU3x4713_Test_Error = 2021931
        AU3x4713_TestComplete_Error = 2021932
    End Enum

    ''' <summary>
    ''' Settings captured in PreInit, passed to the document-settings save in Init and used by
    ''' TestComplete to restore document and application state; it stays Nothing if PreInit returns
    ''' early at the readiness check.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Implémentation des interfaces et virtual de la classe de base"

    ''' <summary>
    ''' Identifiant de l'unité assignée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' A new Guid is built from the same literal on every call, so the identifier is the
            ' same for every instance and every run.
            Return New Guid("{6BD9791C-DE0A-411d-BB83-803FB4C628D9}")
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Typed view over the base class's pioPaths; CType yields Nothing while pioPaths is
            ' unset and throws if it holds a Paths object of another type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Cette fonction s'assure que : 
    '''             Word est installé.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ''verification de la présence de l'application
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Ok is handed back as is, skipping the folder cleanup, the
            ' settings capture and the base PreInit.
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' The template folder is emptied before Init copies into it, so files from an earlier
            ' run cannot remain there.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            ' Kept in a field because Init and TestComplete need these same settings later in the
            ' lifecycle.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-wrapped exceptions pass through untouched, so an error number set by inner
            ' code is not replaced.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, tagged with the
            ' PreInit number and traced before it is thrown.
            Dim oex As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            oex.ErrorNumber = CInt(enuExceptionNumber.AU3x4713_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", oex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded, and its state becomes
        ' the result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Cette fonction collecte les fichiers en fonction des spécifications.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfosSource As Client.Plugin.Base.Component.FolderInfos
        Dim oWordDocument As Microsoft.Office.Interop.Word.Document = Nothing


        Try
            ''copy des fichiers dans le répertoire w / boite a outil
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Me.Resources) is the working folder; later phases rebuild the same path to
            ' find the copied files again.
            oFolderInfos.DestinationFolder = Paths(Me.Resources)

            ' Two source/destination name pairs read from resources: pair 1 is the Word document
            ' opened below, and pair 2 is the mail merge data source that InitComplete attaches.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'copy des fichier dans le dossier template
            'le fichier utilisé dans la capture doit etre ajouter
            oFolderInfosSource = New Client.Plugin.Base.Component.FolderInfos
            ' This second copy goes from the same source folder into the template folder, with no
            ' individual file entries added to its list.
            oFolderInfosSource.SourceFolder = Paths.SourceFilePath
            oFolderInfosSource.DestinationFolder = Paths.FullTemplatePath(Me.Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosSource)

            With My.Component.ApplicationManager.Application.Documents
                ' The path joins the working folder with destination name 1 and is made absolute,
                ' so a folder "work" and a name "a.docx" resolve to work\a.docx under the current
                ' directory.
                oWordDocument = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                oWordDocument.Activate()
            End With
            If Not oWordDocument Is Nothing Then
                ' The maximize goes through ActiveWindow, so it relies on the document activated
                ' just above being the active window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'sauvegarde des options du document.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            ' Runs after the document settings have been saved from pioUserParameters.
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oex As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            oex.ErrorNumber = CInt(enuExceptionNumber.AU3x4713_Init_Error)
            Trace.TraceError(String.Concat("Error : ", oex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oex
        Finally
            ' The references are cleared on success and failure alike; the Word document itself
            ' stays open for InitComplete and PreTest.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosSource = Nothing
            oWordDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on whatever document is active, which is expected to be the one Init opened; with no
    ''' document open it skips every Word step but still returns the base InitComplete state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Fields are refreshed before the mail merge is configured.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                ' The data source is destination name 2 in the working folder, the second file
                ' Init copied there.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_2"))))
                ' Saving writes the mail merge setup into the working file, so PreTest finds the
                ' configured document.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oex As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ' The message matches Init's, so only this error number tells the two phases apart.
            oex.ErrorNumber = CInt(enuExceptionNumber.AU3x4713_InitComplete_Error)
            Trace.TraceError(String.Concat("Error : ", oex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oTmpDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Try
            ' A non-Ok result from the common checks is returned before Word is brought forward.
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            My.Component.ApplicationManager.Activate()
            ' Looks up the working document at the same absolute path Init opened; any state other
            ' than Ok stops the phase with that state.
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, oTmpDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oex As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            oex.ErrorNumber = CInt(enuExceptionNumber.AU3x4713_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", oex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oex
        Finally
            ' Only the local reference is cleared; no document is closed here.
            oTmpDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' The common tasks decide whether the normal cleanup sequence below runs at all.
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' On None, files in the working and template folders are still closed, and a
                ' failure of that close is returned instead of None; any other non-Ok state is
                ' returned with no cleanup.
                If (oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim oReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If (oReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'remise des parmetre documents dans l'etat initial
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'fermetures des fichiers nouveaux.               
            My.Component.TestComplete.CloseNewFiles()

            'fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'fermeture des autres fichiers 
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings were restored and new files and the working file closed before
            ' this check; a non-Ok here returns without restoring application settings or sweeping
            ' the folders.
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'remise des parmetre application dans l'etat initial
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'fermeture tout les fichiers dans les repertoires du boite au reuse.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Final sweep of both folders, run only after the application settings have been
            ' restored.
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oex As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            oex.ErrorNumber = CInt(enuExceptionNumber.AU3x4713_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", oex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every close and restore reported Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
