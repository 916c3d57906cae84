' Prepares a working copy of a Word document and its template, checks that the document is ready,
' then restores user settings and closes files, as a four-stage assigned-unit lifecycle over Word
' interop. PreInit saves the application parameters into pioUserParameters. Init, PreTest and
' TestComplete all read that field, so PreInit has to run first or they get Nothing. Each stage
' logs a start and end trace and returns early with the first non-OK ready state from a helper.
' Unexpected exceptions are wrapped in a WindowsApplicationException that carries a stage-specific
' error number. If every step succeeds, the stage returns the base class result.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Method
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word


''' <summary>
''' pioUserParameters is the only state carried between stages. sSignetA is only initialised here.
''' </summary>
Class AU3x4217

    Inherits AssignedUnit.Manager


#Region "Members Variables"

    ' Objets contenant les informations système de Word
    Private pioUserParameters As Tools.UserParameters

    ' Objets contenant les informations concernant les objets du document
    Private sSignetA As String = ""
#End Region

#Region "Guid"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region


#Region "Properties"

    ''' <summary>
    ''' Shadows the inherited Paths so that callers in this class get the Word component's Paths
    ''' type, with its FullTemplatePath and SourceFilePath members, without casting at each use.
    ''' </summary>
    Protected Shadows Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an incompatible object. Inside a
            ' stage, that exception is caught by the general handler and rethrown as the stage's
            ' wrapped error.
            Return CType(Me.pioPaths, Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            ' Writes to the same field the getter reads, so the base class and this typed view
            ' always see one value.
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Checks that the application is installed, clears the template folder, runs the shared
    ''' pre-init tasks and then captures the user's application parameters for later restoration.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Const MTH_NAME As String = "PreInit"
        Dim enuResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, MTH_NAME)

        Try

            ' Test présence application sur le poste
            enuResult = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than OK, such as a missing application, is returned before the
            ' folder is emptied or the parameters are saved. In that case pioUserParameters stays
            ' Nothing.
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' Vider le dossier AllFilesIn
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Taches communes aux prétests
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarde des paramètres utilisateurs
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch exJalralorApp As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with its
            ' original stack and error number rather than wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw
        Catch excpt As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so callers only ever handle the domain type.
            Dim excpJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, excpt)

            ' Tags the wrapped error with 2021504 so that logs can tell which stage failed.
            excpJalralor.ErrorNumber = CInt(AU3x4217.enuExceptionNumber.AU3x4217_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " & excpJalralor.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw excpJalralor
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
        ' The stage's own steps can only stop it early or throw; on success the outcome is
        ' whatever the base PreInit returns.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the work file and the template into their destination folders, then opens the work
    ''' copy in Word and records the document-level user parameters.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Const MTH_NAME As String = "Init"

        Dim ioWordDocument As Document = Nothing
        Dim ioFileInfos As FileInfos
        Dim ioFolderInfo As FolderInfos
        Dim ioFolderInfoTemplate As FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, MTH_NAME)

        Try

            ' Copie du fichier Work
            ioFolderInfo = New FolderInfos
            ' The work file is copied from SourceFilePath to Paths(Resources) and renamed from
            ' File_SourceName_1 to File_DestinationName_1. The open call below builds its path
            ' from that same destination name.
            ioFolderInfo.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfo.DestinationFolder = Me.Paths(Me.Resources)
            ioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfo.FileInfosList.Add(ioFileInfos)
            FileSystem.FileCopy(ioFolderInfo)

            ' Copie du fichier Template
            ioFolderInfoTemplate = New FolderInfos
            ' Unlike the work copy, no FileInfos entries are added to this FolderInfos. Its
            ' destination is the template folder that PreInit emptied.
            ioFolderInfoTemplate.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfoTemplate.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            FileSystem.FileCopy(ioFolderInfoTemplate)


            ' Ouverture du fichier Word
            ioWordDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Path.GetFullPath(Path.Combine(ioFolderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The cast to _Document calls the Activate method directly, because on Document the
            ' name Activate is ambiguous with the Activate event.
            DirectCast(ioWordDocument, _Document).Activate()
            If Not (ioWordDocument Is Nothing) Then
                ' After Activate, the active window is the one for the document just opened, so
                ' this maximises that document.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            ' Sauvegarde des paramètres utilisateur du document
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            ' Taches communes final Init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch exJalralorApp As WindowsApplicationException
            ' Gestion de l'erreur
            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw

        Catch excpt As Exception
            ' Gestion de l'erreur
            Dim excpJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excpt)

            excpJalralor.ErrorNumber = CInt(AU3x4217.enuExceptionNumber.AU3x4217_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & excpJalralor.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw excpJalralor

        Finally
            ' Clears only the local references, on both the success and the error path. The
            ' document is not closed here, and it stays open in Word for PreTest to locate.
            ioFolderInfo = Nothing
            ioFileInfos = Nothing
            ioFolderInfoTemplate = Nothing
            ioWordDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)

        Return MyBase.Init
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a chain of readiness checks on the opened work document. The first check that does not
    ''' return OK ends the stage with that state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Const MTH_NAME As String = "PreTest"

        Dim enuResult As AssignedUnit.ReadyState
        Dim ioWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim tSBookMark() As String

        TraceHelp.DebutTrace(Me.GetType.ToString, MTH_NAME)

        Try

            ' Taches communes aux Pretest
            enuResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' IMPORTANT pour décolérer les données cibles et sources (entres autres)
            My.Component.ApplicationManager.Activate()

            ' Vérifie l'existence du Document
            enuResult = My.Component.PreTest.GetDocument(Me.Resources, ioWordDocument, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The document is looked up by the same full path that Init used to open it:
            ' Paths(Resources) combined with File_DestinationName_1.
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' Vérifie que le document est bien activé
            enuResult = My.Component.PreTest.IsDocumentActive(Me.Resources, ioWordDocument)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' Vérifie l'existence du Numéro de paragraphe
            enuResult = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, ioWordDocument, Me.pioUserParameters)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' Vérifie l'existence des Bookmarks
            tSBookMark = New String() {"e01", "s01", "t01"}
            ' The document must contain the bookmarks e01, s01 and t01. A missing bookmark yields
            ' a non-OK state instead of an exception.
            enuResult = My.Component.PreTest.IsBookmarkOK(Me.Resources, ioWordDocument, tSBookMark)
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If


        Catch exJalralorApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw

        Catch excpt As Exception
            Dim excpJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, excpt)

            excpJalralor.ErrorNumber = CInt(AU3x4217.enuExceptionNumber.AU3x4217_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & excpJalralor.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw excpJalralor

        Finally
            ' Libére la mémoire de ioWordDocument
            ioWordDocument = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
        Return MyBase.PreTest
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Restores the saved document and application parameters and closes the working file, any
    ''' other opened files, and everything in the unit's folders.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Const MTH_NAME As String = "TestComplete"
        Dim enuResult As AssignedUnit.ReadyState
        Dim enuCloseResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, MTH_NAME)

        Try

            ' Taches commune (généralisable) de TestComplete
            enuResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-OK state is handled in one of two ways. If it is None, the folders are closed
            ' first, and a failed close returns the close result in place of None. Any other
            ' non-OK state, for example one from a failed common task, is returned without closing
            ' anything.
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                If enuResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    enuCloseResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If enuCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                        Return enuCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' Restitue les paramètres utilisateurs du document
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' Ferme le fichier Word de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme les autres fichiers ouverts / créés par le jeu d'essai
            enuResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If CloseOtherFiles fails, the stage returns here, which skips both the
            ' application-parameter restore and the final folder close.
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

            ' Restitue les paramètres utilisateurs de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Ferme tous les documents dans dossier de l'ULT
            enuResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' This is the same folder close used on the None path. It covers both the working
            ' folder and the template folder.
            If enuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
                Return enuResult
            End If

        Catch exJalralorApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw

        Catch excpt As Exception
            Dim excpJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, excpt)

            excpJalralor.ErrorNumber = CInt(AU3x4217.enuExceptionNumber.AU3x4217_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & excpJalralor.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
            Throw excpJalralor
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, MTH_NAME)
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' The error numbers run consecutively from 2021504 to 2021509. InitComplete and Test have no
    ''' matching override in this class, so only the PreInit, Init, PreTest and TestComplete values
    ''' are assigned here.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4217_PreInit_Error = 2021504
        AU3x4217_Init_Error = 2021505
        AU3x4217_InitComplete_Error = 2021506
        AU3x4217_PreTest_Error = 2021507
        AU3x4217_Test_Error = 2021508
        AU3x4217_TestComplete_Error = 2021509
    End Enum
End Class
