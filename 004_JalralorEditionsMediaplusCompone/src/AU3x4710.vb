' Runs a Word-based assigned unit through the base manager's lifecycle phases. PreInit checks the
' install, empties the template folder and captures the user's Word settings. Init copies source
' files, opens the working document and saves its settings. InitComplete attaches a mail-merge
' data source. PreTest checks the document, and TestComplete restores settings and closes files.
' The user parameters captured in PreInit are reused by later phases, so PreInit must run first.
' Each phase rethrows WindowsApplicationException unchanged, wraps any other exception with a
' phase-specific number, and calls the base implementation only when all its steps succeed.
#Region "Option"
Option Strict On
Option Explicit On
#End Region

#Region "Imports"
Imports Jalralor.Editions.Common.Exceptions
Imports Base = Jalralor.Editions.Mediaplus.Client.Plugin.Base
#End Region

''' <summary>
''' Overrides the base manager's phase methods; each one brackets its work with DebutTrace/FinTrace
''' so every exit path, including early returns and throws, closes the trace.
''' </summary>
Friend Class AU3x4710

    Inherits Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' One error number per phase, stamped on the wrapping exception by that phase's catch-all
    ''' handler so a logged error tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4710_PreInit_Error = 2021903
        AU3x4710_Init_Error = 2021904
        AU3x4710_InitComplete_Error = 2021905
        AU3x4710_PreTest_Error = 2021906
        AU3x4710_Test_Error = 2021907
        AU3x4710_TestComplete_Error = 2021908
    End Enum

#End Region

#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to Init, PreTest and TestComplete;
    ''' it stays Nothing if PreInit returned early before reaching that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

    Public Sub New()

    End Sub

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim LioGuid As System.Guid

            Return LioGuid
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base paths typed as Component.Paths; the getter casts the shared pioPaths
    ''' field, so it throws InvalidCastException if that field holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' A non-Ok install state is returned unchanged so the caller sees the reason; the
            ' folder clean-up, common tasks and settings capture are all skipped.
            Dim isApplicationInstalled As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If isApplicationInstalled.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return isApplicationInstalled
            End If

            ' Empties the template folder before Init copies files into it, so files from an
            ' earlier run do not remain alongside the new ones.
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex2 As Exception
            Dim LapError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex2)

            LapError.ErrorNumber = CInt(enuExceptionNumber.AU3x4710_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", LapError.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw LapError
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when the install check passed and every step ran without throwing.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim LioActivDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim LioFilesInfos As Base.Component.FileInfos
        Dim LioFolderSourceInfos As Base.Component.FolderInfos
        Dim LioFileSourceAU4Infos As Base.Component.FolderInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            Try
                'copy des dossiers contenant les fichiers source
                LioFolderSourceInfos = New Base.Component.FolderInfos

                ' The first copy goes from the source folder into the working folder
                ' Paths(Resources), with two explicit pairs that rename File_SourceName_1/2 to
                ' File_DestinationName_1/2.
                LioFolderSourceInfos.SourceFolder = Paths.SourceFilePath
                LioFolderSourceInfos.DestinationFolder = Paths(Resources)

                LioFilesInfos = New Base.Component.FileInfos(CType(Resources, Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
                LioFolderSourceInfos.FileInfosList.Add(LioFilesInfos)

                LioFilesInfos = New Base.Component.FileInfos(CType(Resources, Base.V1.ResourceManager).GetStringValue("File_SourceName_2"), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))
                LioFolderSourceInfos.FileInfosList.Add(LioFilesInfos)
                Base.Component.FileSystem.FileCopy(LioFolderSourceInfos)

                'copy des dossiers contenant les fichiers templates 
                LioFileSourceAU4Infos = New Base.Component.FolderInfos

                LioFileSourceAU4Infos.SourceFolder = Paths.SourceFilePath
                LioFileSourceAU4Infos.DestinationFolder = Paths.FullTemplatePath(Resources)
                Base.Component.FileSystem.FileCopy(LioFileSourceAU4Infos)

                ' Opens the working-folder copy of File_DestinationName_1, the same path PreTest
                ' later looks up and the document InitComplete acts on as the active one.
                LioActivDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(LioFolderSourceInfos.DestinationFolder, CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
                LioActivDocument.Activate()
                If LioActivDocument IsNot Nothing Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' Document settings are saved only after the working document is open, then the
                ' component's final tasks run with the current paths.
                My.Component.Init.SaveParamDocument(pioUserParameters)
                My.Component.Init.FinalTasks(Resources, Paths)
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex2 As Exception
                Dim LapError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex2)

                LapError.ErrorNumber = CInt(enuExceptionNumber.AU3x4710_Init_Error)
                Trace.TraceError(String.Concat("Error : ", LapError.ToString()))
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw LapError
            End Try
        Finally

            ' The Finally block clears the local references on every exit, including the rethrows
            ' in the inner catches.
            LioFolderSourceInfos = Nothing
            LioFilesInfos = Nothing
            LioFileSourceAU4Infos = Nothing
            LioActivDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' With no open document the merge setup is skipped entirely and the base InitComplete
            ' still runs.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                ' The main document type is set to form letters before the data source is
                ' attached.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                ' The data source is the File_DestinationName_2 copy that Init placed in the
                ' working folder.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))))
                ' Saving stores the refreshed fields and the merge setup in the working file.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim LapError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex2)

            LapError.ErrorNumber = CInt(enuExceptionNumber.AU3x4710_InitComplete_Error)
            Trace.TraceError(String.Concat("Error : ", LapError.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw LapError
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim LioActiveDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim preTestState As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim LstrParas As String()

            ' Checks run as a chain: each returns a ReadyState, and the first non-Ok one is
            ' returned at once, so later checks never run. For example, if GetDocument fails,
            ' IsDocumentActive is not called.
            preTestState = My.Component.PreTest.CommonTasks(Resources)
            If preTestState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            ' Brings Word forward before the working document is looked up by its full
            ' working-folder path.
            My.Component.ApplicationManager.Activate()

            'Vérifications 
            preTestState = My.Component.PreTest.GetDocument(Resources, LioActiveDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If preTestState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.IsDocumentActive(Resources, LioActiveDoc)
            If preTestState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            ' The paragraph check compares the document against the parameters captured in
            ' PreInit.
            preTestState = My.Component.PreTest.IsNumberparagraphOK(Resources, LioActiveDoc, pioUserParameters)
            If preTestState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

            ' Only the bookmark named e01 is checked.
            LstrParas = New String() {"e01"}
            preTestState = My.Component.PreTest.IsBookmarkOK(Resources, LioActiveDoc, LstrParas)
            If preTestState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If
            preTestState = My.Component.PreTest.isMergedDocument(Resources, LioActiveDoc)
            If preTestState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return preTestState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex2 As Exception
            Dim LapError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex2)

            LapError.ErrorNumber = CInt(enuExceptionNumber.AU3x4710_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", LapError.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw LapError
        Finally
            ' Releases the document reference whether the checks pass, return early or throw.
            LioActiveDoc = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' The common tasks decide whether the normal restore-and-close sequence below may run
            ' at all.
            Dim cleanupState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If cleanupState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state triggers a close of all files in the working and template folders.
                ' If that close fails, its own state is returned in place of None. Any other
                ' non-Ok state is returned without closing.
                If cleanupState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Fermeture des fichiers.
                    Dim closeState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If closeState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return cleanupState
            End If

            'restore de la configuration d'origine du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres documents
            cleanupState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Only CloseOtherFiles and the final folder sweep are checked for state; the document
            ' restore and working-file close before it are called without inspecting a result.
            If cleanupState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return cleanupState
            End If

            ' restauration des paramètres utilisateurs Word
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The last sweep runs after the Word settings captured in PreInit are restored, and
            ' covers both the working and template folders.
            cleanupState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If cleanupState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return cleanupState
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim LapError As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)

            LapError.ErrorNumber = CInt(enuExceptionNumber.AU3x4710_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", LapError.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw LapError
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when the common tasks, CloseOtherFiles and the final sweep all returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
