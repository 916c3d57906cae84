' Drives one Excel exercise through the lifecycle of the base Manager class: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application and keeps the
' user's settings in pioUserParameters. Init copies the exercise file into the working folder and
' opens it in Excel, and PreTest checks that this workbook can be graded. Test scores it on
' whether it has a password, and TestComplete closes files and restores the settings PreInit kept.
' Every phase wraps an unexpected error in a WindowsApplicationException with its own number from
' enuExceptionNumber, and passes existing WindowsApplicationException instances on unchanged.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop.Excel

Friend Class AU4x4812
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Membres"

    ''' <summary>
    ''' Set by PreInit and handed to RestoreParamUser in TestComplete, so PreInit must have
    ''' succeeded on the same instance first; otherwise the field is still Nothing when it is
    ''' restored.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region


#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths directly; because of Shadows, callers holding this object as the
    ''' base type reach the base member, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Returns early with the checker's own state when the installation check is not Ok, so the
    ''' common tasks and the saving of settings only run after it passes; on success the base
    ''' class's PreInit result is returned, not the local state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim maRetourReadyState As AssignedUnit.ReadyState

            ' Vérification de l'installation de l'application
            maRetourReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If maRetourReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Every exit path calls FinTrace exactly once: each early return, both catch
                ' blocks and the normal end. This keeps it paired with DebutTrace, the same
                ' pattern used in every method here.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return maRetourReadyState
            End If

            '' Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '' sauvegarde des paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch excep As WindowsApplicationException
            ' Exceptions already of the plugin's own type are rethrown as they are, so their inner
            ' ErrorNumber is kept rather than replaced by this class's code.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch excep As Exception
            ' Any other failure is wrapped with the original as the inner exception, given
            ' AU4x4812_PreInit_Error (2005700), logged through Trace.TraceError and thrown.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, excep)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4812_PreInit_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw myWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim myFolderInfos As FolderInfos
        Dim myFileInfos As FileInfos
        Dim myWorkBook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            '#Copy Source file
            myFolderInfos = New FolderInfos
            ' The file is copied from the source path into the folder given by Paths(Resources).
            ' PreTest and TestComplete later look in that same folder, so these locations must
            ' stay in step.
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths(Resources)

            ' file info test
            myFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination pair is queued, with both names read from resources
            ' under the _1 keys.
            myFolderInfos.FileInfosList.Add(myFileInfos)

            FileSystem.FileCopy(myFolderInfos)

            '#Open the working file
            myWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(myFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The destination copy is opened, not the source, and activated so that the
            ' ActiveWindow used below belongs to this workbook.
            myWorkBook.Activate()

            '#Hide Comment
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            '#Maximize the window
            If Not myWorkBook Is Nothing Then
                ' DisplayCommentIndicator, set just above, is an application-wide Excel setting
                ' that affects every open workbook. The maximize goes through ActiveWindow, which
                ' is why Activate had to run first.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '##Initialization Component
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch excep As Exception
            ' Wrapped with AU4x4812_Init_Error (2005701); the Finally block below still runs after
            ' this throw.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excep)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4812_Init_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myWindowsApplicationException

        Finally
            ' Clearing the locals leaves the workbook open in Excel; this method simply keeps no
            ' reference to it.
            myWorkBook = Nothing
            myFileInfos = Nothing
            myFolderInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            '##Working File
            '###Save the file
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saves whatever workbook is active, expected to be the one Init opened and
                ' activated; the Count check skips the save when Excel has no workbook open.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch excep As Exception
            ' The message text is the same as Init's, so in the log only ErrorNumber 2005702 tells
            ' this phase apart from Init.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excep)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4812_InitComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok, so each later
    ''' check can assume the earlier ones passed. For example, IsWorkBookActive only runs once
    ''' GetWorkBook has returned Ok for the file Init opened.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim myResultReadyState As AssignedUnit.ReadyState
        Dim myWorkBook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Commun
            myResultReadyState = My.Component.PreTest.CommonTasks(Resources)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If
            ' Excel is brought forward only after the common checks pass and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            ' Il ne doit pas y avoir de modification en cours
            myResultReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            ' Returning the workbook
            myResultReadyState = My.Component.PreTest.GetWorkBook(Resources, myWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is rebuilt exactly as in Init, from the destination folder plus
            ' File_DestinationName_1 through GetFullPath, so it names the file Init opened.
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            ' workbook should not be hide
            myResultReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            ' workbook should be the active one
            myResultReadyState = My.Component.PreTest.IsWorkBookActive(Resources, myWorkBook)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            myResultReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, myWorkBook)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            myResultReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, myWorkBook, 0)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            ' IsCommentOK is called twice, first for L13 with 1 and then for J16 with 2; if the
            ' first fails, the method returns before the second is examined.
            myResultReadyState = My.Component.PreTest.IsCommentOK(Resources, myWorkBook, 1, "L13")
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

            myResultReadyState = My.Component.PreTest.IsCommentOK(Resources, myWorkBook, 2, "J16")
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myResultReadyState
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch excep As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, excep)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4812_PreTest_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myWindowsApplicationException

        Finally
            ' Only the local reference is dropped; the workbook stays open for Test, which finds
            ' it again through ActiveWorkbook.
            myWorkBook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Only the password state of the active workbook decides the score. Without a password, Score
    ''' is 0 and Message is the Html_Response_A text; with one, Score is 100 and Message is
    ''' HtmlWellDone. Both paths return Ok, so a score of 0 is a result, not a failure state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        '#Variables
        Dim mWorkBook As Workbook = Nothing
        ' result is replaced before anything else, so the caller never sees values from an earlier
        ' run, even when an exception follows.
        result = New Result

        '##Working File
        mWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' The workbook was taken from ActiveWorkbook rather than by path, which relies on PreTest
        ' having confirmed that the working file is the active one.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'condition finale
            If Not mWorkBook.HasPassword Then
                ' FinTrace receives Html_Response_A here and Ok at the normal end, so the trace
                ' records which outcome was produced.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch excep As Exception
            ' Failures while reading HasPassword or the resources end up here as
            ' AU4x4812_Test_Error (2005704); result may already hold its new, partly filled
            ' values.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, excep)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4812_Test_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myWindowsApplicationException

        Finally
            mWorkBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: common tasks, the edit-mode check, closing the working file,
    ''' closing other files, restoring the settings PreInit saved, then closing any files left in
    ''' the folders given by Paths(Resources) and Paths.TemplateFolder(Resources).
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim myResultReadyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Commun
            myResultReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the folder cleanup still runs. If that cleanup is
                ' not Ok, its state is returned; otherwise the original None state is returned, so
                ' this path never returns Ok.
                If myResultReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim myResultReadyState2 As AssignedUnit.ReadyState
                    myResultReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If myResultReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myResultReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myResultReadyState
            End If

            ' il ne doit pas y avoir de modification en cours dans les documents
            myResultReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Reuses the PreTest edit-mode check so that nothing is closed while an edit is still
            ' in progress.
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myResultReadyState
            End If

            ' Fermeture du document courant
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The settings are restored only after both the working file and the other files are
            ' closed, and only if CloseOtherFiles returns Ok.
            myResultReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myResultReadyState
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Fermeture des fichiers résiduels
            myResultReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The last folder sweep runs after the restore, so a failure here is returned even
            ' though the settings have already been put back.
            If myResultReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myResultReadyState
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch excep As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, excep)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4812_TestComplete_Error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in every phase, the success result comes from the base class rather than from the
        ' local ReadyState.
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Enumérations"

    ''' <summary>
    ''' One error number per lifecycle phase, running consecutively from 2005700 for PreInit to
    ''' 2005705 for TestComplete. Each is set as ErrorNumber on the wrapped exception, so a logged
    ''' error identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4812_PreInit_Error = 2005700
        AU4x4812_Init_Error = 2005701
        AU4x4812_InitComplete_Error = 2005702
        AU4x4812_PreTest_Error = 2005703
        AU4x4812_Test_Error = 2005704
        AU4x4812_TestComplete_Error = 2005705
    End Enum

#End Region

End Class
