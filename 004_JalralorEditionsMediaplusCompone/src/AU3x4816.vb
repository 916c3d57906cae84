' Runs a Word assigned unit through its lifecycle stages, each of which hands back a ReadyState.
' PreInit checks that the application is installed, empties the template folder, runs the common
' tasks and captures the user parameters in pioUserParameters. Init copies the working files,
' opens the first one and applies the document parameters. PreTest checks the opened document and
' its bookmarks, and TestComplete restores the saved parameters and closes every file left open.
' PreInit must run before Init and TestComplete because they use the captured parameters, and any
' stage that ends without an Ok state returns early instead of calling its base implementation.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Attributes
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ReadyState

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop

'cette classe décrit l'unite assignée

Friend Class AU3x4816
    'cette classe decrit l'UA
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set by PreInit from SaveParamApplication, handed to SaveParamDocument in Init, and given
    ''' back to the two Restore calls in TestComplete. It stays Nothing if PreInit returns or throws
    ''' before its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Each stage sets one of these values on the exception it wraps, so a caller can tell from
    ''' ErrorNumber which stage failed. The values run consecutively from 2022036 to 2022041.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4816_PreInit_Error = 2022036
        AU3x4816_Init_Error = 2022037
        AU3x4816_InitComplete_Error = 2022038
        AU3x4816_PreTest_Error = 2022039
        AU3x4816_Test_Error = 2022040
        AU3x4816_TestComplete_Error = 2022041
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property so callers get the Word-specific paths type, which has
    ''' SourceFilePath and FullTemplatePath. DirectCast throws if pioPaths holds any other Paths
    ''' type, while the setter stores whatever it is given.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim State As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The steps run in order: check the installation, clear the template folder, run the
        ' common tasks, then save the parameters.
        Try
            '1 : verifier l'etat de l'application !
            State = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state is returned before anything is deleted, so nothing on disk changes
            ' when the application is not ready. The trace is closed before every exit so that the
            ' start and end trace entries stay paired.
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return State
            End If

            '2 : on nettoie le repertoire
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            '3 Common
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '4 ; sauvegarder les donnees
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch WEx As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged,
            ' which keeps the ErrorNumber set by deeper code; any other exception is wrapped below
            ' with the PreInit number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim WEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            WEx.ErrorNumber = enuExceptionNumber.AU3x4816_PreInit_Error
            Trace.TraceError("Error : " & WEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the result comes from the base PreInit rather than from the local State.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim MyDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim MyFileInfos As Base.Component.FileInfos
        Dim MyFolderInfos As FolderInfos
        Dim MyTemplateFolderInfos As FolderInfos

        Try

            Try

                '1 -> Preparation des fichiers docx
                MyFolderInfos = New FolderInfos()
                ' The destination is Paths(Resources), the same folder that PreTest searches and
                ' TestComplete sweeps, so all three stages must agree on it.
                MyFolderInfos.SourceFolder = Paths.SourceFilePath
                MyFolderInfos.DestinationFolder = Paths(Resources)

                ' Three source and destination name pairs are read from the resource keys
                ' File_SourceName_n and File_DestinationName_n, n being 1 to 3. Only pair 1 is
                ' opened afterwards, but all three are copied.
                MyFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                MyFolderInfos.FileInfosList.Add(MyFileInfos)
                MyFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
                MyFolderInfos.FileInfosList.Add(MyFileInfos)
                MyFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3"))
                MyFolderInfos.FileInfosList.Add(MyFileInfos)

                Base.Component.FileSystem.FileCopy(MyFolderInfos)

                '2 -> Copie des elements necessaires
                MyTemplateFolderInfos = New FolderInfos()
                ' Copies from the same source folder into the template path that PreInit emptied,
                ' with no file list added to this FolderInfos.
                MyTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
                MyTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
                Base.Component.FileSystem.FileCopy(MyTemplateFolderInfos)

                '2 -> ouverture des fichiers a tester
                MyDocument = My.Component.ApplicationManager.Application.Documents().Open(Path.GetFullPath(Path.Combine(MyFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                MyDocument.Activate()

                If (MyDocument IsNot Nothing) Then
                    ' Maximizes the window that is active after the document is activated.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' Applies the document-level preferences using the parameters captured in PreInit,
                ' so this call depends on PreInit having completed.
                My.Component.Init.SaveParamDocument(pioUserParameters)

                '3 Common
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch WEx As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw

            Catch ex As Exception
                Dim WEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
                WEx.ErrorNumber = enuExceptionNumber.AU3x4816_Init_Error
                Trace.TraceError("Error : " & WEx.ToString())

                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Throw WEx
            End Try

        Finally
            ' The Finally block clears the local references, including the Word document, on both
            ' the success and the failure path.
            MyFolderInfos = Nothing
            MyFileInfos = Nothing
            MyTemplateFolderInfos = Nothing
            MyDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Saves only when at least one document is open, since Word raises an error when
            ' ActiveDocument is read with no document open.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch WEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim WEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WEx.ErrorNumber = enuExceptionNumber.AU3x4816_InitComplete_Error
            Trace.TraceError("Error : " & WEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw WEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim State As Base.AssignedUnit.ReadyState
        Dim MyDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim BookmarkNames() As String

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Phase commune
            State = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order (common tasks, activation, document lookup, active
            ' check, bookmarks), and the first non-Ok state is returned without running the later
            ' ones.
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            'Activation du client
            My.Component.ApplicationManager.Activate()

            'Recuperation du document actuellement ouvert
            State = My.Component.PreTest.GetDocument(Resources, MyDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            'Verification que le document est actif
            State = My.Component.PreTest.IsDocumentActive(Resources, MyDocument)
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

            'Verification des signets
            BookmarkNames = New String() {"e01", "s01"}
            State = My.Component.PreTest.IsBookmarkOK(Resources, MyDocument, BookmarkNames)
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return State
            End If

        Catch WEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim WEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            WEx.ErrorNumber = enuExceptionNumber.AU3x4816_PreTest_Error
            Trace.TraceError("Error : " & WEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw WEx

        Finally
            ' Clears the document reference whether the checks passed, returned early or threw.
            MyDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim State As Base.AssignedUnit.ReadyState
        Dim CloseState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            State = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks report anything other than Ok, the remaining cleanup is
            ' skipped. For the None state only, files in the working and template folders are
            ' still closed, and a failure there is returned in place of State. Any other non-Ok
            ' state is returned at once, without closing anything.
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (State.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    CloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (CloseState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return CloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

            'on remet les preferences d'office
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'on ferme le fichier en ouverture
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'on ferme les autres fichiers document En Open
            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

            'on remet les preferences d'office
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'on ferme les fichiers encore ouvert dans le repertoire en cours
            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If (State.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return State
            End If

        Catch WEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim WEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            WEx.ErrorNumber = enuExceptionNumber.AU3x4816_TestComplete_Error
            Trace.TraceError("Error : " & WEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok, and then the base TestComplete
        ' supplies the final state.
        Return MyBase.TestComplete()
    End Function

End Class
