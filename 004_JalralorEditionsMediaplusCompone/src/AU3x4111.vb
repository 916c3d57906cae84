' Drives one Word-based exercise through its lifecycle: PreInit checks that the application is
' installed, empties the template folder, runs shared setup and captures the application settings.
' Init copies the source file into the working and template folders, opens the working copy in
' Word and records the document settings. InitComplete saves the active document, and TestComplete
' restores both groups of settings and closes the files. pioUserParameters links these steps, so
' PreInit must run before Init and TestComplete. Any unexpected exception becomes a
' WindowsApplicationException numbered from enuExceptionNumber, while WindowsApplicationException
' instances pass through unchanged.
Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.My
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Imports office = Microsoft.Office.Core

Imports System.Windows.Forms
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' Overrides the lifecycle steps of the Manager base class; each step ends by returning the base
''' implementation's result only when all of its own work succeeded.
''' </summary>
Friend Class AU3x4111
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Listes des erreurs "
    ''' <summary>
    ''' Error numbers are consecutive from the PreInit value, so Init_Error is 2021235,
    ''' TestComplete_Error is 2021239 and IsTextBookmarkOK_Error is 2021240.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4111_PreInit_Error = 2021234
        AU3x4111_Init_Error = AU3x4111_PreInit_Error + 1
        AU3x4111_InitComplete_Error = AU3x4111_PreInit_Error + 2
        AU3x4111_PreTest_Error = AU3x4111_PreInit_Error + 3
        AU3x4111_Test_Error = AU3x4111_PreInit_Error + 4
        AU3x4111_TestComplete_Error = AU3x4111_PreInit_Error + 5
        AU3x4111_IsTextBookmarkOK_Error = AU3x4111_PreInit_Error + 6
    End Enum

#End Region


#Region " Variables "
    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication; Init and TestComplete pass this same object
    ''' on, so it stays Nothing if PreInit returned early or threw before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim rtnValue As System.Guid
            Return rtnValue
        End Get
    End Property

    ''' <summary>
    ''' Casts the base field pioPaths to Component.Paths; CType throws InvalidCastException if the
    ''' stored object is of another, unrelated type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Returns the installation check's state unchanged when it is not Ok, so the template cleanup,
    ''' common tasks and parameter capture are skipped in that case.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const SZ_PRG_NAME As String = "PreInit"
        TraceHelp.DebutTrace(Me.GetType.ToString, SZ_PRG_NAME)

        Try

            ' ---- Vérifie que l'application est installée 
            Dim apiReadystate As Base.AssignedUnit.ReadyState
            apiReadystate = My.Component.PreInit.isApplicationInstalled(Resources)
            If apiReadystate.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
                Return apiReadystate
            End If

            ' ---- Nettoie le répertoire Template ----
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' ---- Tâches communes ----
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' ---- Créé les propriétés dans le registre et sauvegarde les valeurs des paramètres de l'applicaiton ----
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' A bare Throw keeps the original stack trace and avoids wrapping an already numbered
            ' exception a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the inner exception kept, numbered 2021234 and
            ' logged before it is rethrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU3x4111_PreInit_Error)
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' The working copy is written to Paths(Resources) under File_DestinationName_1 and then opened
    ''' from that same combined path.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const SZ_PRG_NAME As String = "Init"
        TraceHelp.DebutTrace(Me.GetType.ToString, SZ_PRG_NAME)
        Dim pioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            Dim piofolderInfos As Base.Component.FolderInfos = New Base.Component.FolderInfos
            Dim piofileinfos As Base.Component.FileInfos
            Dim pioFolderInfosTemplate As Base.Component.FolderInfos

            'Copie du fichier Source dans le répertoire Working
            piofolderInfos.SourceFolder = Paths.SourceFilePath
            piofolderInfos.DestinationFolder = Paths(Resources)

            ' Only one source-to-destination file pair is queued for the working-folder copy.
            piofileinfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            piofolderInfos.FileInfosList.Add(piofileinfos)
            Base.Component.FileSystem.FileCopy(piofolderInfos)

            'Copie du fichier source dans répertoire Template
            pioFolderInfosTemplate = New Base.Component.FolderInfos
            ' Unlike the working copy, no FileInfos entry is added to this list before FileCopy is
            ' called.
            pioFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            pioFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            Base.Component.FileSystem.FileCopy(pioFolderInfosTemplate)

            'Ouverture du document de travail
            pioDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(piofolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            pioDocument.Activate()

            If pioDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' ---- Sauvegarde les valeurs actuelles des paramètres du document ----
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' ---- Tâches finales ----
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU3x4111_Init_Error)
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw myException
        Finally
            ' Only the local reference is cleared; the document itself stays open in Word for the
            ' later steps.
            pioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' When no document is open, Count is 0 and the save is skipped without error. Otherwise,
    ''' whichever document is active at that moment is saved.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const SZ_PRG_NAME As String = "InitComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, SZ_PRG_NAME)

        Try
            'Sauvegarde des traitements effectués sur le document de travail
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU3x4111_InitComplete_Error)
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Order matters: document settings are restored while the working file is still open, then the
    ''' working file and other files are closed, and application settings are restored before the
    ''' final folder-wide close.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const SZ_PRG_NAME As String = "TestComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, SZ_PRG_NAME)

        Try

            Dim piApiReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' ---- Tâches communes ----
            piApiReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than Ok ends the step before any settings are restored. On
            ' Warning, files in the Jalralor folders are closed first; the Warning is returned
            ' unless that close fails.
            If piApiReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The folder-wide close runs only when the common tasks report None; every other
                ' non-Ok state is returned directly without closing anything.
                If piApiReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If this close itself is not Ok, its state replaces the one from the common
                    ' tasks.
                    Dim piApiCloseState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If piApiCloseState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
                        Return piApiCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
                Return piApiReadyState
            End If

            ' ---- Restaure les valeurs actuelles des paramètres du document ----
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' ---- Ferme le fichier de travail ----
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' ---- Ferme les autres fichiers ouverts dans Word ----
            piApiReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok result here returns before the application settings are restored.
            If piApiReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
                Return piApiReadyState
            End If

            ' ---- Restaure les valeurs actuelles des paramètres de l'applicaiton ----
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' ---- Ferme tous les fichiers WORD ouverts dans les répertoires Jalralor
            piApiReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If piApiReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
                Return piApiReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU3x4111_TestComplete_Error)
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw myException
        End Try

        ' ---- Fin de la fonction ----
        TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
        Return MyBase.TestComplete()

    End Function
#End Region

#Region " Fonctions privées "

    ' ---- Vérifie le texte du signet ----
    Private Function IsTextBookmarkOK(ByVal resources As Base.V1.ResourceManager, ByVal oBookmark As Microsoft.Office.Interop.Word.Bookmark) As Base.AssignedUnit.ReadyState

        ' ---- Initialisation des variables ----
        Const SZ_PRG_NAME As String = "IsTextBookmarkOK"
        ' Built up front but filled only on the mismatch path; the Ok result carries no dialog.
        Dim oDialBox As New MessageBoxContent
        Dim aszTextErrorList As New List(Of String)

        TraceHelp.DebutTrace(Me.GetType.ToString, SZ_PRG_NAME)

        Try

            ' ---- Vérifie que le signet S01 contient bien le titre ----
            If oBookmark.Range.Text <> resources.GetStringValue("Var_TitleInDocument") Then
                ' ---- Titre erroné dans le signet ----
                With oDialBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME, "ShowDialogAndStartAgain")
                ' The dialog content travels inside the returned state, so the caller decides when
                ' to show it.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialBox)
            End If

            ' ---- Pas d'erreur ----
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME, "Ok")
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw
        Catch ex As Exception
            ' Concatenating a one-element array yields exactly that single message string.
            Dim myException As New WindowsApplicationException(String.Concat(New String(0) {"Une erreur est survenue durant la vérification du texte du signet s01"}), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU3x4111_IsTextBookmarkOK_Error)
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, SZ_PRG_NAME)
            Throw myException
        Finally
            aszTextErrorList = Nothing
        End Try

    End Function
#End Region

End Class
