Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

#Region "AU3x4307"
''' <summary>
''' Cette classe est le réfléchissement de la procedure utilisateur (PDU) décrite ci-dessous.
''' AU3X4307- INSERER DES FIGURES ANNEXES (screenshots) stocke les NumberScreenshots, NumberScreenshots2,...
''' NumberScreenshots9 dans les signets SO1, SO2, SO3,...S09.
''' </summary>
Partial Friend Class AU3x4307 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"

    ''' <summary>
    '''Enumeres les exceptions du module
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        ''' <summary>Erreurs de la methode PreInit</summary>
        AU3x4307_PreInit_Error = 2021387
        ''' <summary>Erreurs de la methode Init</summary>
        AU3x4307_Init_Error = 2021389
        ''' <summary>Erreurs de la methode InitComplete</summary>
        AU3x4307_InitComplete_Error = 2021391
        ''' <summary>Erreurs de la methode PreTest</summary>
        AU3x4307_PreTest_Error = 2021393
        ''' <summary>Erreurs de la methode Test</summary>
        AU3x4307_Test_Error = 2021395
        ''' <summary>Erreurs de la methode TestComplete</summary>
        AU3x4307_TestComplete_Error = 2021397
        ''' <summary>Erreurs de la methode IsBookmarS01S02OK</summary>
        AU3x4307_IsBookmarS01S02OK_Error = 2021399
    End Enum

#End Region

#Region "Private Fields"

    ''' <summary>Element IUserParameters (Interface)</summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>Permet de savoir s'il y a ouverture du dialogue find/replace</summary>
    Private bFindDialog As Boolean

#End Region

#Region "Properties"

    'Nom du guid du composant attribué.
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Chemin du dossier contenant les fichiers des dossiers</summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>Méthode effectuant la préinitialisation de la classe, elle est appelée par le client juste avant le lancement dans l'application</summary>
    ''' <returns>Valeur indiquant le resultat de la methode</returns>
    Public Overrides Function PreInit() As ReadyState
        Dim oDialogBox As AssignedUnits.Tools.DialogBox = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Verifie si l'application est installée
            PreInit = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok ends PreInit here and returns that state, so the template
            ' folder is not emptied and no settings are saved.
            If PreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInit
            End If


            ' On vide le dossier Modeles de toutes les données antérieures
            ' --------------------------------------------------------------------------------------------------------------------
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            'Si la variable de dévellopement est vrai alors on ferme word
            'Sauvegarde une première fois des parametres de l'application et du document
            '----------------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The saved application settings are held in this field for the later phases. PreTest
            ' uses them to check paragraph numbering, and TestComplete restores them, so PreInit
            ' must have run first.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4307_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        Finally
            oDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>Méthode effectuant l'initialisation de la classe, elle est appelée par le client juste après le lancement dans l'application</summary>
    ''' <returns>Valeur indiquant le resultat de la methode</returns>
    Public Overrides Function Init() As ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderSourceInfos As FolderInfos
        Dim oFolderTemplateInfos As FolderInfos

        Try
            'Informations pour la copie de fichiers
            oFolderSourceInfos = New FolderInfos
            oFolderSourceInfos.SourceFolder = Paths.SourceFilePath
            ' This working folder and the File_DestinationName_1 key are also used by PreTest to
            ' find the document again, so both must stay in step.
            oFolderSourceInfos.DestinationFolder = Paths(Resources)

            ' Only File_SourceName_1 is copied into the working folder, and it is renamed to the
            ' File_DestinationName_1 name.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderSourceInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderSourceInfos)

            oFolderTemplateInfos = New FolderInfos
            'Informations pour la copie de fichiers
            oFolderTemplateInfos.SourceFolder = Paths.SourceFilePath
            oFolderTemplateInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
            'Copie les fichiers dans le template du projet
            FileSystem.FileCopy(oFolderTemplateInfos)
            'Open the text of the file
            '--------------------------------------------------------------------------------------------------------------------
            With CType(Nothing, My.Component.ApplicationManager)
                ' The copy in the working folder is opened, not the file in the source folder.
                oDoc = .Application.Documents.Open(Path.GetFullPath(Path.Combine(oFolderSourceInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                oDoc.Activate()
                If oDoc IsNot Nothing Then .Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End With

            ' Configure Work Enviroment
            '--------------------------------------------------------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' FinalTasks runs after the document settings have been saved from the opened
            ' document.
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4307_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            oFolderSourceInfos = Nothing
            oFileInfos = Nothing
            oFolderTemplateInfos = Nothing
            oDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>Méthode effectuant la finalisation de l'initialisation de la classe, elle est appelée par le client immédiatement après la initialisation.</summary>
    ''' <returns>Valeur indiquant le resultat de la methode</returns>
    Public Overrides Function InitComplete() As ReadyState
        Dim oFind As Object = Nothing
        Dim oReplaceFind As Object = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no document open, the save and the search reset are skipped entirely.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                ' Find and its Replacement are reached through late-bound reflection calls on the
                ' Selection. Clearing the formatting on both means no format criteria from an
                ' earlier search stay in place for the exercise.
                oFind = My.Component.ApplicationManager.Application.Selection.GetType().InvokeMember("Find", Reflection.BindingFlags.GetProperty, Nothing, My.Component.ApplicationManager.Application.Selection, New Object() {})
                oFind.GetType.InvokeMember("ClearFormatting", Reflection.BindingFlags.InvokeMethod, Nothing, oFind, New Object() {})
                oReplaceFind = oFind.GetType.InvokeMember("Replacement", Reflection.BindingFlags.GetProperty, Nothing, oFind, New Object() {})
                oReplaceFind.GetType.InvokeMember("ClearFormatting", Reflection.BindingFlags.InvokeMethod, Nothing, oReplaceFind, New Object() {})
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4307_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        Finally
            oFind = Nothing
            oReplaceFind = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>Méthode effectuant le pré-test de la classe, elle est appelée par le client juste avant le lancement du test.</summary>
    ''' <returns>Valeur indiquant le resultat de la methode</returns>
    Public Overrides Function PreTest() As ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim rpeTestResult As ReadyState
        Dim oDialogBox As AssignedUnits.Tools.DialogBox = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            oDialogBox = New AssignedUnits.Tools.DialogBox
            ' Whether the Find/Replace dialog was open is kept in a field so it can be closed
            ' while the common checks run and then reopened once the application is active again.
            bFindDialog = oDialogBox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            If bFindDialog Then
                oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            rpeTestResult = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok result from any check is returned at once and the later checks are skipped.
            ' The order is common tasks, document found, document active, paragraph numbering,
            ' bookmarks, then theme.
            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' The Replace dialog is reopened only if it was open when PreTest started, so the user
            ' gets back the dialog they had.
            If bFindDialog Then
                'REOPEN
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")
            End If


            ' On recupere le document dans lequel on vas travailler
            ' --------------------------------------------------------------------------------------------------------------------
            rpeTestResult = My.Component.PreTest.GetDocument(Resources, oDoc, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If
            rpeTestResult = My.Component.PreTest.IsDocumentActive(Resources, oDoc)
            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If

            rpeTestResult = My.Component.PreTest.IsNumberparagraphOK(Resources, oDoc, pioUserParameters)
            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If

            ' Nine bookmarks are required: e01 and s01 through s08.
            Dim arrStrRequiredBookmark() As String = {"e01", "s01", "s02", "s03", "s04", "s05", "s06", "s07", "s08"}

            rpeTestResult = My.Component.PreTest.IsBookmarkOK(Resources, oDoc, arrStrRequiredBookmark)
            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If

            ' This runs only after the presence check above has passed, so it only ever sees a
            ' document that holds all the listed bookmarks.
            rpeTestResult = IsBookmarS01S02OK(Resources, oDoc)
            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If

            ' The theme is checked last, on the document returned by GetDocument.
            rpeTestResult = My.Component.PreTest.isOfficeTheme(Resources, oDoc.DocumentTheme)
            If rpeTestResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rpeTestResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4307_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oDoc = Nothing
            oDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>Méthode effectuant le test-complete de la classe, elle est appelée par le client juste après le test.
    ''' doit etre réimplémenté si des tests sont nécessaires</summary>
    ''' <returns>Valeur indiquant le resultat de la methode</returns>
    Public Overrides Function TestComplete() As ReadyState
        Dim rpeTestResultt As ReadyState
        Dim oDialogBox As AssignedUnits.Tools.DialogBox = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Si présence de replace dialog box, ferme la.
            '---------------------------------------------------------------------------------------------------------------------
            oDialogBox = New AssignedUnits.Tools.DialogBox
            ' A Find/Replace dialog left open is closed before the common tasks; unlike in
            ' PreTest, it is not reopened.
            If oDialogBox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                oDialogBox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If
            ' On OkWithWarning, the files in the working and template folders are still closed
            ' before returning. If that closing fails, its result replaces the warning. Any other
            ' non-Ok state returns at once, without restoring settings or closing files.
            rpeTestResultt = My.Component.TestComplete.CommonTasks(Resources)
            If rpeTestResultt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If rpeTestResultt.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rpeCloseResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rpeCloseResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rpeCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rpeTestResultt
            End If

            ' The order matters here. Document settings are restored and working file 1 is closed
            ' first, then other files are closed. Application settings are restored only after
            ' that, just before the remaining files in both folders are closed.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '---------------------------------------------------------------------------------------------------------------------
            'Fermeture des fichiers autres que ceux ouverts par l'Assigned Unit
            rpeTestResultt = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rpeTestResultt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rpeTestResultt
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            rpeTestResultt = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rpeTestResultt.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rpeTestResultt
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4307_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
            oDialogBox = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region


End Class
#End Region
