' Runs one graded Word exercise as a plugin unit that the host drives phase by phase. PreInit,
' Init and InitComplete prepare the exercise, PreTest and Test check and grade it, and
' TestComplete cleans up. PreInit checks that the application is installed, empties the template
' folder and saves the user's application settings in pioUserParameters. Init copies the exercise
' file into the working folder, opens it in Word and applies document settings from those saved
' parameters, and TestComplete restores both sets of settings and closes the task's files. Each
' phase brackets its work with DebutTrace/FinTrace and turns unexpected exceptions into a
' WindowsApplicationException carrying that phase's error number.
Option Explicit On
Option Strict On
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports WordInterop = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' The phases depend on call order: pioUserParameters is filled only by PreInit, then read by Init
''' and TestComplete. PreTest also expects the file copied and opened by Init to still be open under
''' the same path.
''' </summary>
Friend Class AU3x4908
    Inherits Plugin.Base.V1.AssignedUnit.Manager

#Region "Déclaration des variables"

    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication, handed to SaveParamDocument in Init, and used
    ''' again by both restore calls in TestComplete. It stays Nothing when PreInit returns early or
    ''' throws before that step.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region

#Region "Enumeration affectant des valeurs au code erreur"

    ' Code erreur pour l'unité affectée
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The six numbers are consecutive, one per phase, from 2021957 for PreInit to 2021962 for
        ''' TestComplete. Each one is set on the wrapped exception thrown by the general Catch of
        ''' its phase.
        ''' </summary>
        AU3x4908_PreInit_Error = 2021957
        AU3x4908_Init_Error = 2021958
        AU3x4908_InitComplete_Error = 2021959
        AU3x4908_PreTest_Error = 2021960
        AU3x4908_Test_Error = 2021961
        AU3x4908_TestComplete_Error = 2021962
    End Enum
#End Region

#Region "Liste des propriétés"

#Region "Guid"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get


        End Get
    End Property
#End Region

#Region "Paths"

    'Permet à l'unité affectée de connaître les chemins d'accès aux fichiers
    Protected Property Paths() As Component.Paths
        Get
            ' The value is kept in pioPaths and cast back to Component.Paths on each read.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Phase construction de l'unité affectée"

#Region "PreInit"

    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same method name, so each DebutTrace entry
        ' is closed exactly once.
        DebutTrace(Me.GetType.ToString, "PreInit")

        'Effectuer les opérations avant de l'unité affectée dans cette zone
        Try

            'Vérifier que l'application Word est installée
            Dim enuIsOfficeApplicationInstalled As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            'Si l'application n'est pas installée, retourner l'état obtenu
            If enuIsOfficeApplicationInstalled.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                ' Returns the failed state without calling MyBase.PreInit, clearing folders or
                ' saving settings, so pioUserParameters stays unset for the later phases.
                Return enuIsOfficeApplicationInstalled
            End If

            'Vider les répertoires de travail utilisés par l'UA
            Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged with Throw, which keeps its stack trace.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception becomes the inner exception of a new one tagged 2021957, which
            ' is logged through Trace before it is thrown.
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4908_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)

            FinTrace(Me.GetType.ToString, "PreInit")
            Throw e

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' This line runs only when every step above succeeded, and the base class supplies the
        ' final state.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Init")

        'Effectuer les opérations de l'unité affectée dans cette zone
        Dim oDocument As WordInterop.Document = Nothing
        Dim oFiles As FolderInfos
        Dim oFileInfo As FileInfos
        Dim oFolderInfos As FolderInfos

        Try

            ' First copy: only the file named by File_SourceName_1 goes into the working folder
            ' from Paths(Resources), under the name File_DestinationName_1. PreTest later looks
            ' for this same path.
            oFiles = New FolderInfos
            oFiles.SourceFolder = Paths.SourceFilePath
            oFiles.DestinationFolder = Paths(Resources)
            oFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFiles.FileInfosList.Add(oFileInfo)

            Plugin.Base.Component.FileSystem.FileCopy(oFiles)

            ' The second copy takes the same source folder but lists no files, and its destination
            ' is the template folder that PreInit emptied.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)

            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            With My.Component.ApplicationManager.Application.Documents
                ' Opens the copy by its full path, built from the same destination folder and
                ' destination name used in the first copy.
                oDocument = .Open(FileName:=Path.GetFullPath(Path.Combine(oFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            End With

            'Activer le document à la fin de l'importation
            oDocument.Activate()

            'Afficher le document en pleine fenêtre s'il ne l'est pas déjà
            If Not oDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WordInterop.WdWindowState.wdWindowStateMaximize
            End If

            'Modifier les paramètres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tâches finales relatives à l'Unité affectée
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            ' Wrapped and tagged 2021958; the Finally block below still runs before the exception
            ' leaves the method.
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            excep.ErrorNumber = enuExceptionNumber.AU3x4908_Init_Error
            Trace.TraceError("Error : " & excep.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw excep

        Finally

            ' Setting the locals to Nothing only drops this method's references; the document
            ' opened in Word stays open for the user.
            oFiles = Nothing
            oFileInfo = Nothing
            oFolderInfos = Nothing
            oDocument = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no document open, Word's ActiveDocument raises an error, so the save is skipped
            ' and the phase still succeeds.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Saves whichever document is active, which is the exercise file Init opened and
                ' activated unless the user has switched documents.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4908_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e

        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#End Region

#Region "Phase solution de l'exercice"

#Region "PreTest"

    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "PreTest")

        'Effectuer les opérations du pretest de l'unité affectée dans cette zone
        Dim oDocument As WordInterop.Document = Nothing

        Try
            Dim enuReadyState As Plugin.Base.AssignedUnit.ReadyState

            'Effectuer les pre-test communs relatifs à une UA
            enuReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check hands its non-Ok state straight back to the caller. Later checks and
            ' MyBase.PreTest run only when every earlier check returned Ok.
            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Activer l'application qui sera attachée à l'instance passée en paramètre
            My.Component.ApplicationManager.Activate()

            'Vérifier que le document est ouvert et attacher au document l'instance correspondant
            enuReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérifier que l'objet document passé en paramètres répond à certains critères prédéfinis
            enuReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            ' Lists the bookmark names the opened document must contain; e01 is the only one
            ' required here.
            Dim oBookMarkCollection As String() = New String() {"e01"}

            enuReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, oBookMarkCollection)

            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4908_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw e

        Finally

            oDocument = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Test")

        'Effectuer les tests spécifiques à l'exercice
        Dim oDocument As WordInterop.Document = Nothing

        ' A new Result is assigned first, so the caller's ByRef variable is replaced even if
        ' reading the document then throws.
        result = New Plugin.Interfaces.AssignedUnit.Result()

        ' This line is outside the Try, so an error here reaches the caller without being wrapped
        ' or tagged with the Test error number. The grade applies to whichever document is active.
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument


        Try

            'Vérifier que le document est protégé par un mot de passe
            If oDocument.HasPassword = False Then
                ' Example: a document with no password gets score 0 and the Html_Response_A
                ' message, and Ok is returned at once. The grade travels in result, not in the
                ' returned state.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' A document with a password gets the full 100 and the standard well-done message.
                ' Both branches return Ok.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4908_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw e

        Finally

            oDocument = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#End Region

#Region "Phase fin de l'exercice"

#Region "TestComplete"

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim enuReadyState As Plugin.Base.AssignedUnit.ReadyState

            'Effectuer les test complete communs à toutes les UA
            enuReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Any non-Ok state from the common tasks ends the phase here, before any settings are
            ' restored or working files are closed.
            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state gets one extra step, closing all files in the working and template
                ' folders. If that step fails its own state is returned; otherwise the original
                ' None state is.
                If enuReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim enuReadyStateCloseAll As Plugin.Base.AssignedUnit.ReadyState
                    enuReadyStateCloseAll = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If enuReadyStateCloseAll.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuReadyStateCloseAll
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restaurer les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermer le fichier de travail ouvert
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les fichiers nouveaux ouverts lors du test de l'exercice
            My.Component.TestComplete.CloseNewFiles()

            'Fermer tous les fichiers ouverts hors macros fichiers nouveaux de la tâche
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            'Gérer la réussite ou non de l'action "CloseOtherFiles"
            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A failure here stops the phase before application settings are restored and
                ' before the task's remaining files are closed.
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Rétablir les paramètres de l'application 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermer les fichiers de la tâche encore ouverts dans les répertoires de travail
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            'Gérer la réussite ou non de l'action "CloseAllFilesInJalralorFolders"
            If enuReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' This is the last step, so a failure here is returned after both document and
                ' application settings have already been restored.
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x4908_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' This line is reached only when every cleanup step returned Ok or ran without throwing;
        ' the base class then gives the final state.
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
