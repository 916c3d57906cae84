' Drives a Word exercise through the lifecycle phases of its base manager. PreInit checks the
' installation, clears the template folder and saves the application settings. Init copies the
' source file into the execution and template folders, opens and maximizes the working copy and
' saves the document settings. PreTest checks that document's paragraphs and bookmarks, and
' TestComplete restores the settings and closes the files. The parameters saved in PreInit are
' kept in pioUserParameters and read by every later phase, so PreInit must run first. Each phase
' stops at the first non-Ok ReadyState and returns it; on success it returns the base class
' result.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' <summary>
''' Every phase method pairs DebutTrace with a FinTrace on each exit, whether it returns early,
''' rethrows or ends normally, so the trace for a phase is closed on every path.
''' </summary>
Friend Class AU3x4214
    Inherits Base.V1.AssignedUnit.Manager

#Region "Propriétés"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. It is passed to SaveParamDocument in Init, to
    ''' IsNumberparagraphOK in PreTest and to both Restore calls in TestComplete. It is not
    ''' refreshed when PreInit stops before the save.
    ''' </summary>
    Private pioUserParameters As UserParameters
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property
    Protected Property Paths() As Paths
        Get
            ' The value lives in the inherited pioPaths field. CType returns Nothing when that
            ' field is empty and raises InvalidCastException if it holds anything other than a
            ' Paths.
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Constructeurs"
    'Commentaire:  Méthodes appelées à l'ouverture de l'application             
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Test si l'application est installée
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' On a non-Ok state the folder cleanup and the parameter save are both skipped, so
            ' pioUserParameters is not set for this run.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Suppression du contenu du dossier Template/Jalralor en début d'execution
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Taches préalables communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des parametres propres au traitement
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myError.ErrorNumber = enuExceptionNumber.AU3x4214_PreInit_Error
            Trace.TraceError("Error : " & myError.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw myError
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' Only reached when every step succeeded, so the base class decides the final ready state.
        Return MyBase.PreInit
    End Function
    ' --------------------------------------------------------------------------------------
    ' Procedure    : Init
    ' Type         : Function
    ' Description  : Action d'initialisation avec gestion des variables d'instance créées
    '                automatiquement
    ' Paramètres   : Aucun
    ' Retourne     : AssignedUnit.ReadyState
    ' --------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFolderInfosTemplate As Base.Component.FolderInfos
        Try
            'Copie du fichier source dans le dossier ExecutionPath/Jalralor
            oFolderInfos = New Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is the execution folder from Paths(Resources). PreTest and
            ' TestComplete look in this same folder later.
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The source and destination names come from resources and may differ, so the copy can
            ' rename the file. The same destination name is used to open the file below and to
            ' find it again in PreTest.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            Base.Component.FileSystem.FileCopy(oFolderInfos)
            'Copie du fichier source dans le dossier Template/Jalralor
            oFolderInfosTemplate = New Base.Component.FolderInfos
            oFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            ' The template copy goes into the folder that PreInit emptied. TestComplete later
            ' closes any file open in this folder and in the execution folder.
            oFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            Base.Component.FileSystem.FileCopy(oFolderInfosTemplate)

            'Ouverture du fichier de travail  dans le dossier ExecutionPath/Jalralor
            oDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDoc.Activate()
            'Agrandissement de la fenêtre
            If Not IsNothing(oDoc) Then
                ' ActiveWindow here is the window of the document activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            'Taches propres au traitement
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Unexpected failures in this phase carry error number 2021481.
            myError.ErrorNumber = enuExceptionNumber.AU3x4214_Init_Error
            Trace.TraceError("Error : " & myError.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw myError
        Finally
            ' Only the references are released here. The document stays open in Word, and PreTest
            ' looks it up again by path rather than reusing this variable.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosTemplate = Nothing
            oDoc = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "Pre-Test"
    ' --------------------------------------------------------------------------------------
    ' Procedure    : PreTest
    ' Type         : Function
    ' Description  : Vérifie qu'une application est installée en enregistrant sa version  et 
    '                d'initalise les variables d'instance nécessaires au traitement
    ' Paramètres   : Aucun
    ' Retourne     : AssignedUnit.ReadyState 
    ' -------------------------------------------------------------------------------------- 
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim OBJ_arrBKM() As String

        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Shared readiness checks come first; if they fail, the application is not activated
            ' and the document is not touched.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Ouverture du fichier de travail  dans le dossier ExecutionPath/Jalralor
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifie que le fichier est ouvert
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDoc)
            ' The checks run in a fixed order and the first non-Ok state is returned as is, so a
            ' later check never runs on a document that failed an earlier one.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Controle du numéro de paragraphes
            oReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, oDoc, pioUserParameters)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Liste des signets à verifier
            OBJ_arrBKM = New String() {"e01", "s01", "t01"}

            'Vérifie la presence des signets e01, s01 et t01 et qu'ils sont dans cet ordre
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDoc, OBJ_arrBKM)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ' Unexpected failures in this phase carry error number 2021483.
            myError.ErrorNumber = enuExceptionNumber.AU3x4214_PreTest_Error
            Trace.TraceError("Error : " & myError.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw myError
        Finally
            ' Only the reference is dropped; the document is not closed here.
            oDoc = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "TestComplete"
    ' --------------------------------------------------------------------------------------
    ' Procedure    : TestComplete
    ' Type         : Function
    ' Description  : Action lancée en fin de traitement avec restauration les paramètres et 
    '                fermeture de l'application utilisée
    ' Paramètres   : Aucun
    ' Retourne     : AssignedUnit.ReadyState
    ' --------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state triggers an error cleanup that closes every file in the execution
                ' and template folders. Other non-Ok states return at once without closing
                ' anything.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Dans le cadre d'une erreur on ferme tous les fichiers
                    Dim oReadyStateClose As AssignedUnit.ReadyState
                    oReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If that cleanup fails, its own state replaces the original one, so the
                    ' caller sees the closing failure rather than the None state.
                    If oReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            ' Document settings are restored while the working file is still open, before
            ' CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            'Fermeture de tous les fichiers créés 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' If closing the other files fails, the method returns here and
            ' RestoreParamApplication is not called.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture de tous les fichiers ouverts dans les répertoires  Jalralor  et Template Jalralor
            'Pour nettoyage de sécurité
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' Unexpected failures in this phase carry error number 2021485.
            myError.ErrorNumber = enuExceptionNumber.AU3x4214_TestComplete_Error
            Trace.TraceError("Error : " & myError.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myError
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Enumeration"
    ''' <summary>
    ''' Enumération de la classe AU3x4214
    ''' </summary>
    ''' <remarks>
    ''' 2021480 plage de 2021480 à 2021499 réservée aux numéros des erreurs.
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Members after the first count up by one: Init 2021481, InitComplete 2021482, PreTest
        ''' 2021483, Test 2021484 and TestComplete 2021485. This leaves 2021486 to 2021499 free
        ''' within the reserved range.
        ''' </summary>
        AU3x4214_PreInit_Error = 2021480
        AU3x4214_Init_Error
        AU3x4214_InitComplete_Error
        AU3x4214_PreTest_Error
        AU3x4214_Test_Error
        AU3x4214_TestComplete_Error
    End Enum
#End Region


End Class
