' Drives one Word exercise through the plugin's lifecycle phases, each an override that calls the
' base Manager only when its own steps succeed. PreInit checks that Word is installed, empties the
' user's template folder and captures the user's settings into pioUserParameters. Init copies the
' working file and templates, opens the copy and applies the exercise settings. PreTest confirms
' the document and its bookmarks, Test grades three bookmarks, and TestComplete restores the saved
' settings and closes files. Every phase traces its entry and exit, returns early with any non-Ok
' ReadyState, and wraps unexpected exceptions with its own error number.
Imports System.IO
Imports PluginBase = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports MsOffice = Microsoft.Office.Interop
Imports TEST = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Partial Friend Class AU3x4913
    Inherits PluginBase.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Settings captured by PreInit and used by Init and by both restore calls in TestComplete.
    ''' Those phases expect PreInit to have run first on the same instance; otherwise they receive
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Exception Number"
    ''' <summary>
    ''' Error codes written into ErrorNumber of a wrapped exception, one per phase or analysis step,
    ''' so a logged failure shows where it arose. The values run consecutively from 2022042 to
    ''' 2022050.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4913_PreInit_Error = 2022042
        AU3x4913_Init_Error = 2022043
        AU3x4913_InitComplete_Error = 2022044
        AU3x4913_PreTest_Error = 2022045
        AU3x4913_Test_Error = 2022046
        AU3x4913_TestComplete_Error = 2022047
        AU3x4913_AnalyseSignetS1_Error = 2022048
        AU3x4913_AnalyseSignetS2_Error = 2022049
        AU3x4913_AnalyseSignetS3_Error = 2022050

    End Enum
#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the empty Guid, so this unit exposes no identifier of its own through this property.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the field pioPaths. The getter uses CType, so it throws InvalidCastException
    ''' if pioPaths holds an object of another type, and it returns Nothing if pioPaths is Nothing.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit Override"

    ''' <summary>
    ''' Prepares the workstation before anything is copied. When Word is not installed, the
    ''' installation state is returned as is: the folder cleanup and settings capture are skipped,
    ''' and the base PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' Every phase catches errors the same way. A WindowsApplicationException is rethrown
        ' untouched with Throw, which keeps its error number and stack trace. Any other exception
        ' is wrapped with the phase's own number, logged through Trace.TraceError and thrown.
        ' FinTrace is called on every exit path so that trace entries stay paired.
        Try
            'Vérifie que l'application est installée sur le poste
            Dim prsReadyState As PluginBase.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return prsReadyState
            End If

            ' On vide le répertoire de travail Template personnalisées ("Mes modèles")
            PluginBase.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Initialisation des tâches communes du système
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde les parametres du document
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is passed as the inner exception, so its details survive the
            ' wrapping.
            Dim exception2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            exception2.ErrorNumber = enuExceptionNumber.AU3x4913_PreInit_Error
            Trace.TraceError("Error : " + exception2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exception2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init Override"

    ''' <summary>
    ''' Builds the working environment. It relies on pioUserParameters from PreInit and on the
    ''' destination name File_DestinationName_1, which PreTest reuses to find the same document.
    ''' </summary>
    Public Overrides Function Init() As PluginBase.AssignedUnit.ReadyState
        Dim pioWordDocument As MsOffice.Word.Document = Nothing
        Dim pioFileInfos As PluginBase.Component.FileInfos
        Dim pioFolderInfos As PluginBase.Component.FolderInfos
        Dim pioFolderInfosTempl As PluginBase.Component.FolderInfos

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            '--------------------------------------------------------------
            'Préparation du dossier de travail de l'utilisateur
            '--------------------------------------------------------------
            pioFolderInfos = New PluginBase.Component.FolderInfos
            ' The working file is copied from the source folder into the folder given by
            ' Paths(Resources), renamed from the File_SourceName_1 resource value to the
            ' File_DestinationName_1 value. PreTest and TestComplete look in that same folder.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)

            'Copy du Fichier de travail de l'utilisateur
            pioFileInfos = New PluginBase.Component.FileInfos(CType(Resources, PluginBase.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, PluginBase.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            PluginBase.Component.FileSystem.FileCopy(pioFolderInfos)

            '--------------------------------------------------------------
            'Préparation du dossier template de l'utilisateur
            ' = Menvironement de travail>Mes modèles>Assignments> JalralorAssignedUnit
            '--------------------------------------------------------------
            pioFolderInfosTempl = New PluginBase.Component.FolderInfos
            ' Uses the same source folder, with the template folder emptied by PreInit as the
            ' destination. Unlike the first copy, no FileInfos entry is added to this list.
            pioFolderInfosTempl.SourceFolder = Paths.SourceFilePath
            pioFolderInfosTempl.DestinationFolder = Paths.FullTemplatePath(Resources)

            ' Copie les modèles spéciques au signaux dans le dossier
            ' Mes modèles
            PluginBase.Component.FileSystem.FileCopy(pioFolderInfosTempl)

            '--------------------------------------------------------------
            'Application Init
            '--------------------------------------------------------------
            'Ouverture du ou des documents nécéssaires aux Tests

            pioWordDocument = My.Component.ApplicationManager.Application().Documents.Open(Path.GetFullPath(Path.Combine(pioFolderInfos.DestinationFolder, CType(Resources, PluginBase.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            ' Assure que cette fenêtre est la fenêtre active
            pioWordDocument.Activate()

            ' Maximise la fenêtre Word active
            If Not (pioWordDocument Is Nothing) Then
                ' Maximizes through the application's ActiveWindow, which is the opened document's
                ' window after the Activate call above.
                My.Component.ApplicationManager.Application().ActiveWindow.WindowState = MsOffice.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Modification des paramètres Application de Word 2007 
            ' de telle manière que toutes les verifications le permettent
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tasks communes du système
            '-------------------------
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exception2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exception2.ErrorNumber = enuExceptionNumber.AU3x4913_Init_Error
            Trace.TraceError("Error : " + exception2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exception2
        Finally
            ' Clearing the local references lets the COM document wrapper and the copy descriptors
            ' be released once they are unreachable. The opened document itself stays open in
            ' Word.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfosTempl = Nothing
            pioWordDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only when every step above has completed without throwing.
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete Override"

    ''' <summary>
    ''' Saves the active document so the copied file on disk matches what Word shows before the test
    ''' phases start. The Count check ensures ActiveDocument is read only when at least one document
    ''' is open.
    ''' </summary>
    Public Overrides Function InitComplete() As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            'sauvegarde des documents dans l'application
            If My.Component.ApplicationManager.Application().Documents.Count > 0 Then

                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exception2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exception2.ErrorNumber = enuExceptionNumber.AU3x4913_InitComplete_Error
            Trace.TraceError("Error : " + exception2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exception2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest Override"

    ''' <summary>
    ''' Runs its checks in order and stops at the first non-Ok state: common tasks, locating the
    ''' working document by its full path under Paths(Resources), confirming that document is
    ''' active, then confirming its bookmarks exist. Only when all of them pass does the base
    ''' PreTest run.
    ''' </summary>
    Public Overrides Function PreTest() As PluginBase.AssignedUnit.ReadyState
        Dim prsReadyState As PluginBase.AssignedUnit.ReadyState
        Dim pioWordDocument As MsOffice.Word.Document = Nothing
        Dim psSignetsTab() As String

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'Préparation standard de Pretest
            prsReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return prsReadyState
            End If

            'activation de l'application
            My.Component.ApplicationManager.Activate()

            'test si l'application est active
            prsReadyState = My.Component.PreTest.GetDocument(Resources, pioWordDocument, Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, PluginBase.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return prsReadyState
            End If

            ' The document variable handed to GetDocument is the one then passed to
            ' IsDocumentActive and IsBookmarkOK.
            prsReadyState = My.Component.PreTest.IsDocumentActive(Resources, pioWordDocument)
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return prsReadyState
            End If

            'Préparation des variables specifiques de Pretest pour AU3x4913
            psSignetsTab = New String() {"e01", "s01", "s02", "s03"}

            'Test si le signet existe dans le document
            prsReadyState = My.Component.PreTest.IsBookmarkOK(Resources, pioWordDocument, psSignetsTab)
            ' All four names (e01, s01, s02 and s03) must exist as bookmarks. If any is missing,
            ' PreTest stops here and returns the state from IsBookmarkOK.
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return prsReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exception2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            exception2.ErrorNumber = enuExceptionNumber.AU3x4913_PreTest_Error
            Trace.TraceError("Error : " + exception2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exception2
        Finally
            pioWordDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test Override "

    ''' <summary>
    ''' Grades the active document through three analyses in a fixed order. An analysis returns
    ''' False to stop grading; the unit then still reports Ok, and result holds whatever that
    ''' analysis wrote. Score is set to 100 with the well-done message only when all three return
    ''' True. The base Test is never called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TEST.AssignedUnit.Result) As PluginBase.AssignedUnit.ReadyState
        Dim pioWordDocument As MsOffice.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New TEST.AssignedUnit.Result
        ' Read before the Try, so a failure to get ActiveDocument propagates without being wrapped
        ' as AU3x4913_Test_Error and without closing the trace.
        pioWordDocument = My.Component.ApplicationManager.Application().ActiveDocument

        Try
            ' Si document protégé, le déprotéger
            If pioWordDocument.ProtectionType <> MsOffice.Word.WdProtectionType.wdNoProtection Then
                ' Unprotect is called without a password, so it succeeds only for documents
                ' protected without one. A failure here is wrapped as a Test error.
                pioWordDocument.Unprotect()
            End If

            ' Réaliser les Tests....

            'Analyse du signet s1 
            '---------------------
            If Not AnalyseSignetS1(pioWordDocument, result) Then
                ' A failed check is a graded outcome, not an error. The Ok state is returned with
                ' result left as AnalyseSignetS1 set it, and S2 and S3 are not evaluated.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Analyse du signet s2
            '---------------------
            If Not AnalyseSignetS2(pioWordDocument, result) Then
                ' Reached only after S1 passed. A False from S2 ends grading the same way, and S3
                ' is not evaluated.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Analyse du signet s3
            '---------------------
            If Not AnalyseSignetS3(pioWordDocument, result) Then
                ' Reached only after S1 and S2 passed. A False from S3 ends grading with result as
                ' S3 left it.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' score = 100 et c'est gagné
            result.Score = 100

            ' Resources.HtmlWellDone becomes the message only on full success, together with the
            ' score of 100.
            result.Message = Resources.HtmlWellDone


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exception2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            exception2.ErrorNumber = enuExceptionNumber.AU3x4913_Test_Error
            Trace.TraceError("Error : " + exception2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exception2
        Finally
            'Libération des ressources
            pioWordDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Returns its own Ok state instead of calling MyBase.Test, so the result of the whole
        ' phase is carried only by result.
        Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete Override"

    ''' <summary>
    ''' Undoes what PreInit and Init set up. Document settings are restored, the working file is
    ''' closed, other files are checked, application settings are restored, and then every file
    ''' under the working and template folders is closed. A non-Ok state midway skips the remaining
    ''' steps; for example, a failing CloseOtherFiles leaves the application settings unrestored in
    ''' this call.
    ''' </summary>
    Public Overrides Function TestComplete() As PluginBase.AssignedUnit.ReadyState
        Dim prsReadyState As PluginBase.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            'Test les cas generiques de test complete
            prsReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' S'il y a eu une erreur sur un CommonTasks, 
                ' test de nouveau le close complet de l'application
                If prsReadyState.ReadyState = PluginBase.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim prsReadyState2 As PluginBase.AssignedUnit.ReadyState
                    prsReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (prsReadyState2.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return prsReadyState2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return prsReadyState
            End If

            'Restaure les parametres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'La fermeture des documents de l'application 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Test de la fermeture des documents deja ouvert avant le div
            prsReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document settings were already restored and the working file closed before this
            ' check, so an early return here leaves only the application settings and the folder
            ' sweep undone.
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return prsReadyState
            End If

            'Restaure les parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture de tous les documents de l'application. 
            'Note. Dans le cas des documents ouverts lors de l'Init ou de la Pretest.
            '---------------------
            prsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The final sweep closes files still open in the working folder and the template
            ' folder, including those opened during Init or PreTest.
            If (prsReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return prsReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exception2 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            exception2.ErrorNumber = enuExceptionNumber.AU3x4913_TestComplete_Error
            Trace.TraceError("Error : " + exception2.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exception2
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete runs only after all cleanup steps above have returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
