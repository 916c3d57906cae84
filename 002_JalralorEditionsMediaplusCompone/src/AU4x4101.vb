' Runs one Excel exercise through the base manager's phase sequence: a source workbook is copied
' to the destination folder and opened, checked for readiness, scored from four checkboxes on its
' first sheet, and then closed. The user parameters saved during PreInit live in a field until
' TestComplete passes them back, so PreInit must have reached its saving step for a restore to
' have anything to restore. Each phase returns the first non-Ok ready state it meets and otherwise
' defers to the base class result. Failures already raised as WindowsApplicationException pass
' through unchanged, while any other exception is wrapped with the error number of the phase it
' came from.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions.WindowsApplicationException
Imports Jalralor.Editions.Common.Exceptions.BaseException
Imports Jalralor.Editions.Common.Log
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Friend Class AU4x4101
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit and read only by TestComplete. It stays Nothing if PreInit returned early
    ''' or failed before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' One error number per phase, in consecutive order from PreInit to TestComplete, assigned to
    ''' ErrorNumber when a phase wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4101_PreInit_Error = 2004803
        AU4x4101_Init_Error = 2004804
        AU4x4101_InitComplete_Error = 2004805
        AU4x4101_PreTest_Error = 2004806
        AU4x4101_Test_Error = 2004807
        AU4x4101_TestComplete_Error = 2004808
    End Enum

    ''' <summary>
    ''' Re-exposes the inherited pioPaths as the component-specific Paths type, so SourceFilePath,
    ''' PersonalFolder, TemplateFolder and the Resources-indexed destination folder are available
    ''' here. The cast fails if pioPaths holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the application check returns anything but Ok, that state goes back to the
            ' caller as is. In that case the common tasks, the parameter save and MyBase.PreInit
            ' are all skipped.
            objReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Must run after CommonTasks. The result is kept for RestoreParamUser in TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim MyNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            MyNewException.ErrorNumber = CInt(enuExceptionNumber.AU4x4101_PreInit_Error)
            Trace.TraceError("Error : " & MyNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw MyNewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'INPUT variables
            objFolderInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' One source/destination pair is added, so the copy below moves a single file.
            ' File_DestinationName_1 is also the name opened next and checked later in PreTest.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' The copy has to finish before the open, because the workbook opened is the
            ' destination copy and never the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            'Ouverture du Fichier contenant l'exemple
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkBook.Activate()

            'Masquer les indicateurs pour commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not objWorkBook Is Nothing Then
                ' Acts on ActiveWindow, which is the window of the workbook activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Receives the source path and the full path of the exercise folder under the personal
            ' folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim MyNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            MyNewException.ErrorNumber = CInt(enuExceptionNumber.AU4x4101_Init_Error)
            Trace.TraceError("Error : " & MyNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw MyNewException
        Finally
            ' Runs on success and on failure alike. It clears only the local references; the
            ' workbook stays open for the later phases, which find it again through the
            ' application.
            objWorkBook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no workbook open, the save is skipped and the phase still succeeds. Otherwise
            ' only the active workbook is saved, whichever one it is.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's; the InitComplete error number is what tells the two
            ' failures apart.
            Dim MyNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            MyNewException.ErrorNumber = CInt(enuExceptionNumber.AU4x4101_InitComplete_Error)
            Trace.TraceError("Error : " & MyNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw MyNewException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The checks below run in a fixed order and stop at the first non-Ok state. As a
            ' result, the caller only ever sees one reason, for example an edit-mode problem is
            ' reported before any workbook check runs.
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Activation comes before the edit-mode check, so that check sees the application in
            ' front.
            My.Component.ApplicationManager.Activate()

            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' objWorkBook enters as Nothing. The following checks receive whatever it holds after
            ' this call, so this step must stay ahead of them.
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Looks up the workbook by its destination file name rather than by the object
            ' obtained above.
            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkBook)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkBook)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkBook, 0)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsCheckBoxOK(Resources, objWorkBook, 1, 4)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MyNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            MyNewException.ErrorNumber = CInt(enuExceptionNumber.AU4x4101_PreTest_Error)
            Trace.TraceError("Error : " & MyNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw MyNewException
        Finally
            ' Clears only the local reference. Passing all checks falls through to MyBase.PreTest.
            objWorkBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Dim objControlFormatCB1 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim objControlFormatCB2 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim objControlFormatCB3 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim objControlFormatCB4 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        ' CInt of each ControlFormat.Value is compared against the Excel xlOn and xlOff constants
        ' held in the two variables below, rather than against True or False.
        Dim intValueCB1, intValueCB2, intValueCB3, intValueCB4 As Integer
        Dim intXlChecked As Integer = Microsoft.Office.Interop.Excel.Constants.xlOn
        Dim intXlUnChecked As Integer = Microsoft.Office.Interop.Excel.Constants.xlOff

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Taken before the Try. If no workbook is active, the access on the next protected line
        ' fails and is wrapped with the Test error number.
        objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Only the first worksheet is read. Each checkbox shape is found by the QCMCheckBox
            ' resource name with the digit 1 to 4 appended.
            objSheet = CType(objWorkBook.Worksheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Lecture de l'état de la 1ère Case à cocher
            objControlFormatCB1 = objSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "1").ControlFormat
            intValueCB1 = CInt(objControlFormatCB1.Value)

            'Lecture de l'état de la 2ème Case à cocher
            objControlFormatCB2 = objSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "2").ControlFormat
            intValueCB2 = CInt(objControlFormatCB2.Value)

            'Lecture de l'état de la 3ème Case à cocher
            objControlFormatCB3 = objSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "3").ControlFormat
            intValueCB3 = CInt(objControlFormatCB3.Value)

            'Lecture de l'état de la 4ème Case à cocher
            objControlFormatCB4 = objSheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "4").ControlFormat
            intValueCB4 = CInt(objControlFormatCB4.Value)

            ' Four boxes all off means nothing was answered: the score is 0 with Html_Response_A.
            ' A Return inside Try still runs the Finally block.
            If intValueCB1 = intXlUnChecked And intValueCB2 = intXlUnChecked And intValueCB3 = intXlUnChecked And intValueCB4 = intXlUnChecked Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The only accepted answer is boxes 1 and 4 on with 2 and 3 off. For example, 1 on
                ' and 2, 3, 4 off is not all off and does not match, so it gets Html_Response_B.
                ' So does any value other than on or off.
                If Not (intValueCB1 = intXlChecked And intValueCB2 = intXlUnChecked And intValueCB3 = intXlUnChecked And intValueCB4 = intXlChecked) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' The success branch does not return here. It falls through the Finally block
                    ' to the Ok return at the end of the method.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone
                End If
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim MyNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            MyNewException.ErrorNumber = CInt(enuExceptionNumber.AU4x4101_Test_Error)
            Trace.TraceError("Error : " & MyNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw MyNewException
        Finally
            objWorkBook = Nothing
            objSheet = Nothing

            objControlFormatCB1 = Nothing
            objControlFormatCB2 = Nothing
            objControlFormatCB3 = Nothing
            objControlFormatCB4 = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns its own Ok state and never calls MyBase.Test. The outcome travels only
        ' through the ByRef result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A non-Ok state from the common tasks ends the phase here. When that state is None,
            ' files in the destination and template folders are closed first, and a failure there
            ' is returned in place of the original state.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState
                    objReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Impossible de fermer le fichier car il est en mode édition
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Its return value is not checked, so closing the working file cannot stop the phase.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restores the parameters captured in PreInit. It comes after the working file and
            ' other files are closed and before the final folder sweep.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' The same close routine as in the None branch above. Here it is the last step before
            ' MyBase.TestComplete.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim MyNewException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            MyNewException.ErrorNumber = CInt(enuExceptionNumber.AU4x4101_TestComplete_Error)
            Trace.TraceError("Error : " & MyNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw MyNewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
