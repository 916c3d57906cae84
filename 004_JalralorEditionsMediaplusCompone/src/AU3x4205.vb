' Runs a Word template unit through its plugin phases. PreInit checks that Word is installed,
' empties the template folder, closes the user's work and saves the application settings. Init
' copies the template and image files, opens the template maximised and saves the document
' settings. PreTest runs a chain of checks on the document, and TestComplete restores the settings
' and closes the files used. The settings captured in PreInit are kept in pioUserParameters and
' read by the later phases, so PreInit has to run first. Each phase returns the first non-Ok
' ReadyState it meets, or the base class result when every step passes.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' -----------------------------------------------------------------------------
''' Project	 : Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
''' Class	 : AssignedUnits.AU3x4205
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Classe permettant de gérer le dossier de template
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Class AU3x4205
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase's generic catch builds;
    ''' PreInit, Init, PreTest and TestComplete each put their own member on it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4205_PreInit_Error = 2021351
        AU3x4205_Init_Error = 2021352
        AU3x4205_InitComplete_Error = 2021353
        AU3x4205_PreTest_Error = 2021354
        AU3x4205_Test_Error = 2021356
        AU3x4205_TestComplete_Error = 2021359
    End Enum
    ''' <summary>
    ''' Set only by PreInit, then passed to SaveParamDocument in Init, to the numbering check in
    ''' PreTest and to both restore calls in TestComplete, so it is still Nothing in those phases if
    ''' PreInit did not reach its last step.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters


    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Dim oGuid As System.Guid

            Return oGuid
        End Get

    End Property

    ''' <summary>
    ''' Exposes the base pioPaths as Component.Paths; the CType on read throws if the base field
    ''' holds an object of another type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' DebutTrace is matched by a FinTrace on every exit: early returns, both catches and the
        ' normal end.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim isApplicationInstalledResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When Word is not ready, this state is returned before anything on disk or in Word is
            ' touched.
            isApplicationInstalledResult = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If isApplicationInstalledResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return isApplicationInstalledResult
            End If
            ' Clears the template folder so that files from an earlier run do not stay next to the
            ' copies Init makes.
            Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Fermeture des documents ouverts par l'utilisateur, Arrêt de l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            'Sauvegarde des paramètres utilisateurs (applicatif et document

            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Already carries an error number, so it is rethrown as is; a bare Throw keeps its
            ' original stack.
            Throw
        Catch ex As Exception
            Const EXCEPTION_ERREUR_NUM As Integer = enuExceptionNumber.AU3x4205_PreInit_Error
            ' Any other error is wrapped with this phase's number and traced before being thrown,
            ' so callers only ever see WindowsApplicationException.
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            jalralor_ex.ErrorNumber = EXCEPTION_ERREUR_NUM

            Trace.TraceError("Error : " & jalralor_ex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw jalralor_ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim FolderInfosTemplatePath As Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim TemplateFileInfos As Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FolderInfosImagePath As Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            'Copie Template
            FolderInfosTemplatePath = New Mediaplus.Client.Plugin.Base.Component.FolderInfos
            FolderInfosTemplatePath.SourceFolder = Me.Paths.SourceFilePath
            ' The template goes to the folder given by Me.Paths(Resources), the same folder
            ' PreTest and TestComplete use to find the working copy.
            FolderInfosTemplatePath.DestinationFolder = Me.Paths(Resources)

            ' The destination name comes from File_DestinationName_1, the same key used to open
            ' the copy below and to look it up in PreTest.
            TemplateFileInfos = New Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosTemplatePath.FileInfosList.Add(TemplateFileInfos)
            Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfosTemplatePath)
            'Copie image
            FolderInfosImagePath = New Mediaplus.Client.Plugin.Base.Component.FolderInfos
            FolderInfosImagePath.SourceFolder = Me.Paths.SourceFilePath
            ' Images go to the template folder emptied in PreInit; unlike the template copy, no
            ' FileInfos entry is added to this list before the copy.
            FolderInfosImagePath.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfosImagePath)

            ' Ouverture du fichier : 
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfosTemplatePath.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The document was opened through the shared Word application from the destination
            ' folder plus File_DestinationName_1; activating it makes its window the ActiveWindow
            ' that gets maximised.
            oDocument.Activate()
            If Not (oDocument Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Sauvegarde du paramétrage utilisateur
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            ' Tâches de fin
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Const EXCEPTION_ERREUR_NUM As Integer = enuExceptionNumber.AU3x4205_Init_Error
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            jalralor_ex.ErrorNumber = EXCEPTION_ERREUR_NUM

            Trace.TraceError("Error : " & jalralor_ex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw jalralor_ex
        Finally
            ' Drops only the local references, including the Word document; the document itself
            ' stays open for the user.
            FolderInfosTemplatePath = Nothing
            TemplateFileInfos = Nothing
            FolderInfosImagePath = Nothing
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Reached only after the copies, the opening and the final tasks all succeeded.
        Return MyBase.Init()
    End Function
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Pré-Validations
            Dim commonTasksResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' From here each check returns its ReadyState at the first failure, so a later check
            ' only runs on a document that passed every earlier one.
            commonTasksResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If commonTasksResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return commonTasksResult
            End If

            ' Sortie de boite de dialogue si elle est présente :
            My.Component.ApplicationManager.Activate()


            Dim testGetDocument As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Builds the same path that Init opened; oDocument, still Nothing when passed in, is
            ' read by every later check.
            testGetDocument = My.Component.PreTest.GetDocument(Me.Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If testGetDocument.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return testGetDocument
            End If


            ' Est-ce que le document est actif ?
            Dim testIsDocumentActive As Client.Plugin.Base.AssignedUnit.ReadyState
            testIsDocumentActive = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If testIsDocumentActive.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return testIsDocumentActive
            End If

            'Test si la numérotation du bookmark "e01"=="s01"=="t01" est à "1" 
            Dim testIsNumberparagraphOK As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Checks numbering against the settings saved in PreInit, so it depends on
            ' pioUserParameters having been set.
            testIsNumberparagraphOK = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oDocument, Me.pioUserParameters)
            If testIsNumberparagraphOK.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return testIsNumberparagraphOK
            End If

            ' An upper bound of 2 gives three slots, indices 0 to 2, one for each bookmark named
            ' in the numbering comment above.
            Dim tabaBookmarks(2) As String
            tabaBookmarks(0) = "e01"
            tabaBookmarks(1) = "s01"
            tabaBookmarks(2) = "t01"

            Dim testIsBookmarkOK As Client.Plugin.Base.AssignedUnit.ReadyState
            testIsBookmarkOK = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, tabaBookmarks)
            If testIsBookmarkOK.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return testIsBookmarkOK
            End If

            Dim isOfficeThemeResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Reads the theme straight from oDocument, which the checks above have already
            ' accepted.
            isOfficeThemeResult = My.Component.PreTest.isOfficeTheme(Me.Resources, oDocument.DocumentTheme)
            If isOfficeThemeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return isOfficeThemeResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Const EXCEPTION_ERREUR_NUM As Integer = enuExceptionNumber.AU3x4205_PreTest_Error
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            jalralor_ex.ErrorNumber = EXCEPTION_ERREUR_NUM

            Trace.TraceError("Error : " & jalralor_ex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw jalralor_ex

        Finally
            ' Releases the local reference only; the document stays open in Word.
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
    
    
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        'Restauration et fermeture du document
        Try
            ' Pré vérification
            Dim commonTasksResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Example: a None result means the user ticked the option to apply the choice to all
            ' problems of this type. The files in both plugin folders are then closed, and None is
            ' returned unless that closing itself fails.
            commonTasksResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If commonTasksResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If commonTasksResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermeture sur retour de erreur en cliquant sur la case à cocher "Appliquer à tous les soucis de ce type"
                    Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    ' When the forced close fails, its result replaces the None so the caller sees
                    ' why the files stayed open.
                    If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return result
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Any non-Ok result, None included, stops the phase here, so no setting is
                ' restored on this path.
                Return commonTasksResult
            End If

            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' Fermeture du document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des autres fichiers (security.dll )
            commonTasksResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Document settings are restored before the working file closes. A failure in closing
            ' the other files returns before the application settings are restored.
            If commonTasksResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return commonTasksResult
            End If

            ' Restauration des paramètres utilisateurs de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Fermeture des autres fichiers restants (template Bookmarks )
            commonTasksResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' The application settings were restored just above, before this final sweep of any
            ' files still open in the plugin folders.
            If commonTasksResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return commonTasksResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Const EXCEPTION_ERREUR_NUM As Integer = enuExceptionNumber.AU3x4205_TestComplete_Error
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            jalralor_ex.ErrorNumber = EXCEPTION_ERREUR_NUM

            Trace.TraceError("Error : " & jalralor_ex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw jalralor_ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after both settings restores and all closings succeeded.
        Return MyBase.TestComplete()
    End Function
End Class
