' Runs one Excel exercise through six lifecycle overrides: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the application and saves user settings into
' pioUserParameters, and TestComplete later hands those settings back. Init copies the exercise
' workbook into the destination folder and opens it, and InitComplete saves it. PreTest runs a
' chain of workbook checks. Test grades cells B3:B5 of the fourth sheet against resource strings,
' and TestComplete closes files and restores settings. Each phase wraps an unexpected exception in
' a WindowsApplicationException that carries the phase's own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x4707
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers set on the wrapping exception, one per lifecycle phase, so a logged failure
    ''' tells which phase of this class went wrong; the values run consecutively from PreInit to
    ''' TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4707_PreInit_Error = 2005569
        AU4x4707_Init_Error = 2005570
        AU4x4707_InitComplete_Error = 2005571
        AU4x4707_PreTest_Error = 2005572
        AU4x4707_Test_Error = 2005573
        AU4x4707_TestComplete_Error = 2005574
    End Enum

    Public Overrides ReadOnly Property Guid As Guid

    ''' <summary>
    ''' User settings captured by PreInit and passed back by TestComplete to RestoreParamUser; it
    ''' stays Nothing if PreInit returned early or threw before reaching SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Typed view of pioPaths: the getter uses CType, so a value of another type raises
    ''' InvalidCastException and Nothing stays Nothing. Paths(Resources) is used as the destination
    ''' folder and SourceFilePath as the source folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim objReadyState As ReadyState

            'si l'application n'est pas valide
            objReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned as is, before the common tasks run, so user parameters
            ' are only captured for a valid application.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch m_objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch m_objException As Exception
            Dim m_objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                    Me.GetType().ToString(), m_objException)
            m_objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4707_PreInit_Error
            Trace.TraceError("Error : " & m_objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw m_objWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos
        Dim objWorkbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            objFolderInfos = New FolderInfos
            ' The copy goes from SourceFilePath to the folder Paths returns for these resources,
            ' the same folder PreTest and TestComplete later use to find and close the working
            ' file.
            objFolderInfos.SourceFolder = Paths.SourceFilePath

            objFolderInfos.DestinationFolder = Paths(Resources)

            ' Only one source and destination name pair is registered, so FileCopy handles just
            ' this workbook.
            objFileInfos = New FileInfos( _
                    Resources.GetStringValue("File_SourceName_1"), _
                    Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            FileSystem.FileCopy(objFolderInfos)

            ' Opens the copy, not the source: the destination folder and destination file name are
            ' combined and made absolute.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkbook.Activate()

            ' This is an application-wide Excel setting, not one stored in this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            If Not (objWorkbook Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Receives the source folder and the absolute path of the exercise folder under the
            ' personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch m_objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch m_objException As Exception

            Dim m_objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType().ToString(), m_objException)
            m_objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4707_Init_Error
            Trace.TraceError("Error : " & m_objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw m_objWindowsApplicationException
        Finally

            ' Only the local references are cleared; the workbook itself stays open in Excel for
            ' the user to work on.
            objWorkbook = Nothing

            objFileInfos = Nothing

            objFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' Saving is skipped when no workbook is open, because ActiveWorkbook would then be
            ' Nothing; otherwise the active workbook is saved, which after Init is the opened copy
            ' unless the user switched.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch m_objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch m_objException As Exception
            Dim m_objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType().ToString(), m_objException)
            m_objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4707_InitComplete_Error
            Trace.TraceError("Error : " & m_objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw m_objWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Each check returns a ReadyState, and the first one that is not Ok is returned at
            ' once. The order below therefore decides which message the user sees: an edit-mode
            ' failure, for example, is reported before anything about the workbook is examined.
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' The application is brought forward only once the common checks have passed.
            My.Component.ApplicationManager.Activate()

            objReadyState = My.Component.PreTest.IsInEditMode((Resources))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' objWorkbook starts as Nothing; the checks that follow receive whatever this call
            ' leaves in it for the file at the destination path.
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, 0)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' A one-row, two-column array holding a number and a range address; 4 and B3:B5 are
            ' the same values Test uses with Worksheets(4) and Range("B3:B5").
            Dim TablParams(0, 1) As Object

            TablParams(0, 0) = 4
            TablParams(0, 1) = "B3:B5"

            objReadyState = My.Component.PreTest.IsValidCell(Resources, objWorkbook, TablParams)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' Four IsCommentOK calls, each with a number and a cell address, run in order from 1
            ' to 4, and the first failing one ends PreTest.
            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 1, "D8")
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 2, "K84")
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 3, "G21")
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 4, "D7")
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

        Catch m_objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch m_objException As Exception
            Dim m_objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                    Me.GetType().ToString(), m_objException)
            m_objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4707_PreTest_Error
            Trace.TraceError("Error : " & m_objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw m_objWindowsApplicationException
        Finally
            ' Dropping the reference does not close the workbook; Test reaches it again through
            ' ActiveWorkbook.
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The ReadyState returned is Ok whenever the check ran, even for a wrong answer; the grade
    ''' travels back through result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim objSheet As ExcelInterop.Worksheet = Nothing

        Dim objRange As ExcelInterop.Range = Nothing
        Dim objAllCells As ExcelInterop.Range = Nothing

        ' Strings that count as unchanged for B3, B4 and B5 in that order: a cell equal to its
        ' entry here yields Html_Response_C.
        Dim stabPluginRange() As String = New String() { _
                Resources.GetStringValue("Var_B3OldValue"), _
                Resources.GetStringValue("Var_B4OldValue"), _
                Resources.GetStringValue("Var_B5OldValue")}

        ' Expected final strings for B3, B4 and B5; both arrays need at least three entries, since
        ' both loops run to the length of stabPluginRange.
        Dim stabUserRange() As String = New String() { _
                Resources.GetStringValue("Var_B3NewValue"), _
                Resources.GetStringValue("Var_B4NewValue"), _
                Resources.GetStringValue("Var_B5NewValue")}

        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' These lines run before the Try, so a failure here, such as no active workbook or fewer
        ' than four sheets, escapes without the Test error number. Worksheets(4) is 1-based and
        ' means the fourth sheet.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        objSheet = objWorkbook.Worksheets(4)
        objSheet.Activate()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            objAllCells = objSheet.Range("B3:B5")

            'Teste que les cellules ne sont pas vides
            For intI As Integer = 1 To stabPluginRange.Length

                objRange = objAllCells.Cells(intI)

                If (objRange.Value Is Nothing) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                If objRange.Value.ToString = stabPluginRange(intI - 1) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next


            ' Every cell is non-empty at this point because the first loop returned otherwise, so
            ' Value.ToString cannot fail on Nothing. The comparison is on the text of the value: a
            ' cell holding the number 12 is compared as the string 12.
            For intI As Integer = 1 To stabPluginRange.Length

                objRange = objAllCells.Cells(intI)

                If objRange.Value.ToString <> stabUserRange(intI - 1) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next


            ' Reached only if none of the three cells equals its unchanged string and each matches
            ' its expected one.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch m_objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch m_objException As Exception
            Dim m_objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), m_objException)
            m_objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4707_Test_Error
            Trace.TraceError("Error : " & m_objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw m_objWindowsApplicationException
        Finally

            ' Only references are released; the workbook and sheet stay open.
            objWorkbook = Nothing
            objSheet = Nothing

            objRange = Nothing
            objAllCells = Nothing

        End Try

        ' MyBase.Test is not called; Ok is returned directly once the result is filled.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Cleanup runs in a fixed order: state checks, closing the working and other files,
            ' restoring the user parameters from PreInit, then closing everything in the working
            ' and template folders.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok result ends cleanup early. Only the None case still closes files in the
            ' working and template folders, and if that close is not Ok, its state is returned
            ' instead of None.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim objCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If objCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' No result from this call is inspected; the sequence goes straight on to closing the
            ' other files.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Restoring happens after the files are closed and before the folder sweep; it
            ' receives the object PreInit stored, which is Nothing if PreInit never reached
            ' SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Closes files in both the destination folder and the template folder; a non-Ok state
            ' here skips the base TestComplete.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If
        Catch m_objException As WindowsApplicationException
            Throw
        Catch m_objException As Exception
            Dim m_objWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                    Me.GetType().ToString(), m_objException)
            m_objWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4707_TestComplete_Error
            Trace.TraceError("Error : " & m_objWindowsApplicationException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw m_objWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

End Class
