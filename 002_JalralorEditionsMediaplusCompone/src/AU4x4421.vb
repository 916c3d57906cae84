' Grades one Excel exercise by overriding the assigned-unit lifecycle of its base manager:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the application and
' saves the user's settings into pioUserParameters. TestComplete later hands that field to
' RestoreParamUser, so both calls must run on the same instance, in that order. Init copies the
' exercise file into the working folder and opens it in Excel. PreTest finds that same copy again
' and checks its structure, and Test then scores whether a named picture on the first sheet is
' grayscale. Each phase returns a non-Ok ready state early, rethrows a WindowsApplicationException
' unchanged, or wraps any other exception with its own error number.
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

''' <summary>
''' Every file name, message and picture name comes from Resources through GetStringValue keys, so
''' pointing the unit at a different exercise file is mostly a matter of those keys and the literal
''' sheet and cell arguments in PreTest.
''' </summary>
Friend Class AU4x4421
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' List of ExceptionNumer
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The numbers run on from this value: Init_Error is 2005343, InitComplete_Error 2005344,
        ''' PreTest_Error 2005345, Test_Error 2005346 and TestComplete_Error 2005347. Putting a new
        ''' member in the middle would shift every number after it.
        ''' </summary>
        AU4x4421_PreInit_Error = 2005342
        AU4x4421_Init_Error
        AU4x4421_InitComplete_Error
        AU4x4421_PreTest_Error
        AU4x4421_Test_Error
        AU4x4421_TestComplete_Error
    End Enum

    ''' <summary>
    ''' User parameters collection
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps the pioPaths field. The code below also calls it with Resources, as Paths(Resources),
    ''' to get the folder that Init copies the exercise into, while SourceFilePath is the folder it
    ''' copies from.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#Region " Assigned Units Methods "

    ''' <summary>
    ''' Manage the initialization of the unit (not the resource !).
    ''' </summary>
    ''' <returns>State of the unit</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' DebutTrace opens a trace entry for this method. Every exit below, including early
        ' returns and both catch blocks, calls FinTrace with the same method name so each start
        ' has a matching end.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Parameters checking
            Dim roReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A failed application check stops the phase before any setup, and its state goes back
            ' to the caller as is. In that case SaveParamUser never runs, so pioUserParameters
            ' keeps whatever value it had before.
            roReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return roReadyState
            End If

            'Component preinit common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Unit preinit tasks
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch oExcept As Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own ErrorNumber, so it is rethrown
            ' as it stands rather than wrapped a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch oExcept As Exception
            ' Any other failure is wrapped with a French message naming the class and error number
            ' 2005342, logged through Trace, and then thrown; the original exception stays as the
            ' inner exception.
            Dim WinAppEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x4421_PreInit_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw WinAppEx
        End Try
        ' Reached only when every step succeeded; the caller receives the base implementation's
        ' state, not a state computed here.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'to override
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Manage initialization of the unit.
    ''' </summary>
    ''' <returns>State of the unit</returns>
    ''' <remarks>
    ''' Automatically generated
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim foFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim foFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim WB As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'File copy
            foFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the original folder to the working folder. The source and
            ' destination names are separate resource keys and may differ, so the later code has
            ' to use File_DestinationName_1 to find the copy.
            foFolderInfos.SourceFolder = Paths.SourceFilePath
            foFolderInfos.DestinationFolder = Paths(Resources)

            foFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foFolderInfos.FileInfosList.Add(foFileInfos)

            Base.Component.FileSystem.FileCopy(foFolderInfos)

            ' Opens the copy, not the original, by joining the destination folder and
            ' File_DestinationName_1 into a full path. PreTest builds the same path to find this
            ' workbook again.
            WB = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(foFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            WB.Activate()

            ' DisplayCommentIndicator is an Application-level setting, so it hides comment markers
            ' in every open workbook, not only the exercise.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not WB Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Component init common task
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch oExcept As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept As Exception
            Dim WinAppEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x4421_Init_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinAppEx
        Finally
            ' Setting these locals to Nothing only drops this method's references. The workbook
            ' stays open in Excel for the user to work on.
            WB = Nothing
            foFileInfos = Nothing
            foFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'to override
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Manage final initialization of the unit.
    ''' </summary>
    ''' <returns>State of the unit</returns>
    ''' <remarks>
    ''' Automatically generated
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Saves the active workbook
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count guard keeps ActiveWorkbook from being read when no workbook is open.
                ' Save writes whichever workbook is active at that moment.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch oExcept As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcept As Exception
            Dim WinAppEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x4421_InitComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'to override
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Manage the pre-test phase
    ''' </summary>
    ''' <returns>State of the unit after the PreTest phase.</returns>
    ''' <remarks>
    ''' Automatically generated
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim foReadyState As AssignedUnit.ReadyState
        Dim iowbActiveWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check below returns its own non-Ok state at once, so the first failing check
            ' decides the result and the checks after it never run. Reordering them changes which
            ' problem gets reported.
            foReadyState = My.Component.PreTest.CommonTasks(Resources)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If


            'Component active application
            My.Component.ApplicationManager.Activate()

            'Checks if we are in edit mode
            foReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            ' Builds the same full path that Init opened and looks up that workbook. The result is
            ' placed in iowbActiveWorkBook, which every later check reads.
            foReadyState = My.Component.PreTest.GetWorkBook(Resources, iowbActiveWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            'Checks if the BDD file is hidden
            foReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            foReadyState = My.Component.PreTest.IsWorkBookActive(Resources, iowbActiveWorkBook)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            'If iowbActiveWorkBook is not null, tests on the Workbook structure can be done
            foReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, iowbActiveWorkBook)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            foReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, iowbActiveWorkBook, 0)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            ' The cell address I9 is a literal here; if the expected cell in the exercise file
            ' moves, this argument has to change with it.
            foReadyState = My.Component.PreTest.IsCommentOK(Resources, iowbActiveWorkBook, 1, "I9")
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            foReadyState = My.Component.PreTest.IsTextBoxOK(Resources, iowbActiveWorkBook, 1)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

            ' This is the last structural check. When it passes, the method leaves the Try and
            ' falls through to the base PreTest.
            foReadyState = My.Component.PreTest.IsPictureOK(Resources, iowbActiveWorkBook, 1)
            If foReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return foReadyState
            End If

        Catch oExcept As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcept As Exception
            Dim WinAppEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcept)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x4421_PreTest_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinAppEx
        Finally
            ' Finally runs even when a Return leaves the Try early, so the workbook reference is
            ' cleared on every exit path.
            iowbActiveWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'to override
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Manage the Test phase.
    ''' </summary>
    ''' <param name="result">Result of the unit.</param>
    ''' <returns>State of the unit after the Test phase.</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim foWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim fioWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim fioMyImage As Microsoft.Office.Interop.Excel.Shape = Nothing
        ' result is replaced before anything else. Because it is ByRef, the caller already holds
        ' the new Result object even if an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This is read outside the Try. If no workbook is active, foWorkbook is Nothing, and the
        ' Sheets call below then fails inside the Try, where it is wrapped with error number
        ' 2005346.
        foWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Excel's Sheets collection is 1-based, so index 1 is the first sheet in tab order.
            fioWorksheet = foWorkbook.Sheets(1)
            ' The shape is looked up by the name stored in Var_PictureName. If no shape has that
            ' name, the exception is wrapped with the Test error number rather than producing a
            ' score.
            fioMyImage = fioWorksheet.Shapes.Item(Resources.GetStringValue("Var_PictureName"))

            ' Grading is all or nothing. Any colour type other than grayscale sets score 0 with
            ' Html_Response_A, and only a grayscale picture reaches the 100-point lines after the
            ' Try. For example, a picture left in automatic colour mode scores 0.
            If fioMyImage.PictureFormat.ColorType <> MsoPictureColorType.msoPictureGrayscale Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Ok here means the test ran, not that the answer was right; the verdict is
                ' carried by result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch oExcept As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oExcept As Exception
            Dim WinAppEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExcept)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x4421_Test_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinAppEx
        Finally
            foWorkbook = Nothing
            fioWorksheet = Nothing
            fioMyImage = Nothing
        End Try

        ' Reached only for a grayscale picture. Unlike the other phases, Test returns its own Ok
        ' state and does not call the base implementation.
        result.Score = 100
        result.Message = Me.Resources.HtmlWellDone
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Manage the final initialization of the unit.
    ''' </summary>
    ''' <returns>State of the unit.</returns>
    ''' <remarks>
    ''' Automatically generated
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim roReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim roReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A state of None from the common tasks first triggers closing all files in the
            ' working and template folders. If that close fails, its state is returned instead of
            ' None. Any other non-Ok state is returned without closing anything.
            roReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    roReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If roReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return roReadyStateClose
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If

            ' The edit-mode check from PreTest is repeated here, so no file is closed while that
            ' check reports a problem.
            roReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If

            ' The state returned by CloseWorkingFile is not examined; the steps after it run
            ' whatever it reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'CloseOtherFiles
            roReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If

            'RESTORE USER'S PARAMETERS
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Close all documents in the exercise folders
            roReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' RestoreParamUser gets pioUserParameters as PreInit left it, which is Nothing if
            ' PreInit returned early or never ran on this instance. It runs before the files in
            ' the exercise folders are closed.
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return roReadyState
            End If

        Catch oExcept As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcept As Exception
            Dim WinAppEx As New Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcept)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x4421_TestComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinAppEx
        End Try
        ' Reached only after every closing step returned Ok; the base TestComplete then supplies
        ' the final state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'to override
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
