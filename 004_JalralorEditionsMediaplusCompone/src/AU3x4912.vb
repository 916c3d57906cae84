' Drives a Word-based assessed unit through its lifecycle phases, which are called in order:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks that the application
' is installed, empties the template folder and saves the user's application settings into
' pioUserParameters. Init and TestComplete later reuse that field, so PreInit must have run first.
' Init copies the working file and template, then opens the copied document maximized. Test scores
' 100 or 0 depending on whether a second expected file exists and opens, and TestComplete restores
' settings and closes files. Each phase rethrows WindowsApplicationException as is and wraps any
' other exception with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Partial Friend Class AU3x4912
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the settings captured by SaveParamApplication in PreInit. Init passes it to
    ''' SaveParamDocument, and TestComplete passes it to both restore calls. It stays Nothing if
    ''' PreInit returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Protected Member Functions"
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Casts the base class's pioPaths field to the Word component's Paths type, so
            ' SourceFilePath and FullTemplatePath are reachable without a cast at each call site.
            Return CType(MyBase.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Friend Enumerations"
    ''' <summary>
    ''' Codes stored in WindowsApplicationException.ErrorNumber, so a logged error shows which phase
    ''' failed. The phase codes run consecutively from 2022012 for PreInit to 2022018 for
    ''' OpenDocument, while CloseAllBungalowFiles uses 2022114.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer


        AU3x4912_PreInit_Error = 2022012

        AU3x4912_Init_Error = 2022013

        AU3x4912_InitComplete_Error = 2022014

        AU3x4912_PreTest_Error = 2022015

        AU3x4912_Test_Error = 2022016

        AU3x4912_TestComplete_Error = 2022017

        AU3x4912_OpenDocument_Error = 2022018

        AU3x4912_CloseAllBungalowFiles_Error = 2022114


    End Enum

#End Region

#Region "Public Member Functions"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim lsiApplicationInstallStatus As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreInit")

        Try

            lsiApplicationInstallStatus = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            ' Any status other than Ok is returned to the caller straight away. The folder is then
            ' not emptied and no settings are saved.
            If lsiApplicationInstallStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
                Return lsiApplicationInstallStatus
            End If


            ' Clears the template folder before Init copies fresh template files into it.
            Call FileSystem.EmptyTheFolder(Paths.FullTemplatePath(MyBase.Resources))


            ' Tache commune
            Call My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources)

            ''''''''''''''''''''''''''''''''''
            ' Save params
            pioUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)

        Catch exw As WindowsApplicationException
            ' WindowsApplicationException is already typed and numbered, so it is only traced and
            ' rethrown with its stack intact.
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, tagged with the PreInit code 2022012 and logged
            ' before being thrown.
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU3x4912_PreInit_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreInit")
            Throw newex
        End Try

        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreInit")

        ' The phase result comes from the base class once all local steps succeed.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim newFileinfos As FileInfos
        Dim newFolderinfos As FolderInfos
        Dim myTemplatefolder As FolderInfos
        Dim monDoc As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "Init")

        Try
            'copy du background
            newFolderinfos = New FolderInfos
            ' Copies a single file from the source folder into the unit folder, renaming it from
            ' File_SourceName_1 to File_DestinationName_1.
            newFolderinfos.SourceFolder = Paths.SourceFilePath
            newFolderinfos.DestinationFolder = Paths(MyBase.Resources)
            newFileinfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            newFolderinfos.FileInfosList.Add(newFileinfos)
            Call FileSystem.FileCopy(newFolderinfos)

            ' Uses the same source folder as the first copy, but targets the template path that
            ' PreInit emptied. No file entries are added to this FolderInfos.
            myTemplatefolder = New FolderInfos
            myTemplatefolder.SourceFolder = Paths.SourceFilePath
            myTemplatefolder.DestinationFolder = Paths.FullTemplatePath(MyBase.Resources)

            'copy du template dans le repertoire de l'unité
            Call FileSystem.FileCopy(myTemplatefolder)

            ' Rebuilds the path of the file copied above from the same destination folder and
            ' name. GetFullPath turns it into an absolute path before Word opens it.
            monDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(newFolderinfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            monDoc.Activate()

            If Not monDoc Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize 'Maximize 
            End If

            ' Captures document-level settings into the same parameters object that PreInit
            ' filled. TestComplete restores them later.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(MyBase.Resources, Paths)

        Catch exw As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU3x4912_Init_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Init")
            Throw newex

        Finally
            ' Only drops the local references. No document is closed here.
            newFolderinfos = Nothing
            newFileinfos = Nothing
            myTemplatefolder = Nothing
            monDoc = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyClass.GetType.ToString(), "InitComplete")

        Try


            'vérifie si au moins un document est ouvert
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' Saving only when Documents.Count is above zero avoids asking for ActiveDocument
                ' when Word has no document to return.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch exw As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU3x4912_InitComplete_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "InitComplete")
            Throw newex
        End Try

        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "InitComplete")

        ' After a successful save, or when no document is open, the result is whatever the base
        ' InitComplete returns.
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim lsiApplicationInstallStatus As AssignedUnit.ReadyState
        Dim monDoc As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(MyClass.GetType.ToString(), "PreTest")

        Try

            ' A status other than Ok is returned to the caller as is, and the application is then
            ' not brought forward.
            lsiApplicationInstallStatus = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If lsiApplicationInstallStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreTest")
                Return lsiApplicationInstallStatus
            End If
            ' bring application to front
            My.Component.ApplicationManager.Activate()

        Catch exw As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU3x4912_PreTest_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreTest")
            Throw newex
        Finally
            monDoc = Nothing
        End Try


        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "PreTest")

        ' After the common checks pass and the application is brought to the front, the result
        ' comes from the base PreTest.
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim sFilePath As String = ""

        Tools.TraceHelp.DebutTrace(MyClass.GetType.ToString(), "Test")

        ' A new Result is assigned before the Try. The caller's reference is therefore replaced
        ' even if an exception follows.
        result = New AssignedUnit.Result

        Try
            'test présence adresse
            sFilePath = Paths(MyBase.Resources) & "\" & MyBase.Resources.GetStringValue("File_DestinationName_2")

            ' For example, with unit folder D and File_DestinationName_2 N, the checked path is
            ' D\N. A missing file gives score 0 with message Html_Response_A.
            If Not File.Exists(sFilePath) Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")

                ' Trace
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Test", "Html_Response_A")


                ' The phase still reports Ok: the test ran, and the failure is carried only in
                ' result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A file that exists but for which OpenDocument returns False gets the same score 0
            ' and the same message as a missing file.
            If Not OpenDocument(sFilePath) Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")

                ' Trace
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the file exists and OpenDocument returned True.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch exw As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyClass.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU3x4912_Test_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Test")
            Throw newex
        End Try

        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim lsiApplicationInstallStatus As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyClass.GetType.ToString(), "TestComplete")

        Try

            ' Apply similar Common Tasks
            lsiApplicationInstallStatus = My.Component.TestComplete.CommonTasks(MyBase.Resources)

            ' When the common tasks report a status other than Ok, no settings are restored and
            ' the status is returned. Only the None case first tries to close every file in the
            ' unit and template folders.
            If lsiApplicationInstallStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lsiApplicationInstallStatus.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Force the fail close
                    ' Permet de forcer la fermeture lors d'un test sans que l'application ait été utilisée
                    Dim myResult As AssignedUnit.ReadyState

                    ' Close all the jalralor files
                    myResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)

                    ' A failed forced close takes precedence, so its status is returned instead of
                    ' None.
                    If myResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Trace
                        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")

                        Return myResult
                    End If
                End If
                ' Trace
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")

                ' Returns the original common-tasks status, either None after a successful forced
                ' close or any other non-Ok value.
                Return lsiApplicationInstallStatus
            End If


            ' Restore template user parameters
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Document settings are restored first, then the working file is closed. The value 2
            ' is passed through to CloseWorkingFile unchanged.
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 2)

            ' Close all the other files
            lsiApplicationInstallStatus = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Stops before the application settings are restored if other files could not be
            ' closed.
            If lsiApplicationInstallStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")

                Return lsiApplicationInstallStatus
            End If


            ' Restore application user parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Close all the files on mediaPlus folder
            lsiApplicationInstallStatus = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.FullTemplatePath(MyBase.Resources), MyBase.Resources)

            ' Closing files in the unit and template folders comes last, after the application
            ' settings have been restored. Its non-Ok status is returned to the caller.
            If lsiApplicationInstallStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace
                Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")
                Return lsiApplicationInstallStatus
            End If

        Catch exw As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU3x4912_TestComplete_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")
            Throw newex
        End Try

        Tools.TraceHelp.FinTrace(MyClass.GetType.ToString(), "TestComplete")

        ' Reached only when every close step reported Ok, and the result then comes from the base
        ' TestComplete.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
