' Runs one graded Excel exercise as a sequence of phases that the base manager calls: PreInit
' checks the host application and saves user settings, Init copies the exercise workbook to the
' working folder and opens the copy, and InitComplete saves it. PreTest checks the state of that
' workbook, Test scores cells C5:C11 of its first sheet, and TestComplete closes files and
' restores the saved settings. The only state shared between phases is pioUserParameters, which
' PreInit fills and TestComplete hands back, so PreInit has to run first. Inside its Try block,
' each phase passes a WindowsApplicationException on unchanged and wraps any other exception in
' one carrying its own error number.
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools



''' <summary>
''' When a phase finishes without an early return, it ends by returning the base class's result for
''' that phase. An early return passes back the first ReadyState that is not Ok.
''' </summary>
Friend Class AU4x4212
    Inherits Base.V1.AssignedUnit.Manager

#Region "Declarations"
    ''' <summary>
    ''' Each value is attached to the WindowsApplicationException that one method builds when it
    ''' wraps an unexpected error. The nine numbers run consecutively from 2005055 to 2005063, one
    ''' per method, so a logged number identifies which phase or helper failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4212_PreInit_Error = 2005055
        AU4x4212_Init_Error = 2005056
        AU4x4212_InitComplete_Error = 2005057
        AU4x4212_PreTest_Error = 2005058
        AU4x4212_Test_Error = 2005059
        AU4x4212_TestComplete_Error = 2005060
        AU4x4212_hasRefValue_Error = 2005061
        AU4x4212_hasFormula_Error = 2005062
        AU4x4212_noCorrectValues_Error = 2005063
    End Enum

    ''' <summary>
    ''' Set by SaveParamUser in PreInit and consumed by RestoreParamUser in TestComplete. It stays
    ''' Nothing if PreInit returned early or threw before reaching SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Properties"
    ''' <summary>
    ''' A new Guid is constructed on every read; nothing is stored in a field, so every read returns
    ''' an equal value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim Return_Guid As New System.Guid
            Return Return_Guid
        End Get
    End Property

    ''' <summary>
    ''' Plain wrapper over the inherited pioPaths field. Paths(Resources), used by Init, PreTest and
    ''' TestComplete, is the destination folder that holds the working copy of the workbook.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"
    ''' <summary>
    ''' Validation comes first, and a non-Ok state is returned before any setup is done. CommonTasks
    ''' and SaveParamUser therefore run only for a valid application.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' On this early path pioUserParameters is left unset, so a later RestoreParamUser
            ' would receive Nothing.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The settings are captured now, before the exercise changes anything, so that
            ' TestComplete can put them back.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, and the error is logged
            ' before being rethrown.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Builds a one-file copy job from the source folder to the destination folder, opens the
    ''' copied file at its destination path, then calls FinalTasks. PreTest later looks for the
    ''' workbook at this same destination path.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFileInfos1 As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            oFolderInfos = New Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder is set from Paths(Resources). PreTest rebuilds the workbook
            ' path from the same expression, so the two must stay in step.
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' The source and destination names are separate resource keys, so the copy may be
            ' renamed on the way.
            oFileInfos1 = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos1)

            ' The copy must finish before Workbooks.Open below, because Open reads the file at the
            ' destination path.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The path is DestinationFolder joined with File_DestinationName_1 and normalised by
            ' GetFullPath, so the opened file is the copy, not the source file.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()

            ' This sets an application-wide option, not a workbook option, so it also affects
            ' other workbooks open in the same Excel instance.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source folder and the full path of the exercise folder under
            ' the user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_Init_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newException
        Finally
            ' Only the local references are dropped; the workbook itself stays open for the later
            ' phases.
            oWorkBook = Nothing
            oFileInfos1 = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Saves whatever workbook is active, which after Init is normally the opened copy.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' With no workbook open, Excel's ActiveWorkbook is Nothing, so this check stops Save
            ' from being called on nothing.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook().Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, so later checks
    ''' assume that earlier ones passed. A phase with every check Ok falls through to the base
    ''' PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The application is activated only once CommonTasks reports Ok, and before any
            ' workbook-level checks.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The expected path is Paths(Resources) joined with File_DestinationName_1, the same
            ' file Init opened. The later checks are all given oWorkBook.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The 0 is passed through to IsSheetsNameOK unchanged.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Comments are checked at E12 and L11 on sheet 1, then at D11 on sheets 2, 3 and 4,
            ' stopping at the first one that is not Ok.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "E12")

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "L11")

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'D11 comment is checked
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'D11 comment is checked
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 3, "D11")

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'D11 comment is checked
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 4, "D11")

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newException
        Finally
            ' Only the local reference is cleared; the workbook remains open for Test.
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Scores the exercise. result is replaced by a new Result before anything else, so a caller
    ''' never sees a score left over from an earlier call. A failed grade is not an error: every
    ''' branch returns an Ok ReadyState, and only Score and Message differ.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        Dim oWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim oRange As ExcelInterop.Range = Nothing
        result = New Interfaces.AssignedUnit.Result()

        ' This is read before the Try and before DebutTrace, so a failure here is neither wrapped
        ' nor traced.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Excel sheet indexes are 1-based, so this is the first sheet.
            oWorkSheet = oWorkBook.Sheets(1)
            oRange = oWorkSheet.Range("C5:C11")

            ' The order of checks matters. If C5 holds a formula and C8 shows the Var_CellRefError
            ' text, the result is Html_Response_B and 0, because the error-text check runs before
            ' the formula check.
            If hasRefValue(oRange) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                '2) Plage de cellules C5:C11 ne contient aucune formule
            ElseIf hasFormula(oRange) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf noCorrectValues(oWorkSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Full marks only when all three checks are False. Exit Try then leads to the
                ' final "Ok" trace and return below.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
                Exit Try
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_Test_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newException
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Runs the closing steps in order and returns the first state that is not Ok. RestoreParamUser
    ''' runs only after the working file and other files are closed and the edit-mode check has
    ''' passed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state gets clean-up before returning: files in the folders are
                ' closed first, and a failure there replaces the returned state. Any other non-Ok
                ' state is returned with no clean-up.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The same edit-mode check PreTest uses is repeated here before any file is closed.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Hands back the settings captured in PreInit, so PreInit must have run in this same
            ' instance.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' The folder-wide close runs last, after the settings are restored.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Methodes private"

    ''' <summary>
    ''' Walks the cells in order and returns True at the first cell whose displayed Text equals
    ''' Var_CellRefError, and False if none does. Text is the formatted display, not the underlying
    ''' Value.
    ''' </summary>
    Private Function hasRefValue(ByVal oRange As ExcelInterop.Range) As Boolean
        Dim oCell As ExcelInterop.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "hasRefValue")

        Try
            For Each oCell In oRange
                ' The resource string is fetched again for every cell. For the seven-cell range
                ' C5:C11 that is at most seven lookups.
                If oCell.Text.ToString() = Resources.GetStringValue("Var_CellRefError") Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "hasRefValue", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasRefValue")
            Throw
        Catch ex As Exception
            ' The message text names hasNoValue, but the number attached is
            ' AU4x4212_hasRefValue_Error, and that number identifies this function.
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasNoValue de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_hasRefValue_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasRefValue")
            Throw newException
        Finally
            oCell = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "hasRefValue", "False")
        Return False

    End Function

    ''' <summary>
    ''' Returns True at the first cell that holds a formula, and False when every cell in the range
    ''' holds a constant or is empty.
    ''' </summary>
    Private Function hasFormula(ByVal oRange As ExcelInterop.Range) As Boolean
        Dim oCell As ExcelInterop.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "hasFormula")

        Try
            For Each oCell In oRange
                ' For a single cell, HasFormula is a Boolean, so Equals(True) is a plain test.
                If oCell.HasFormula.Equals(True) Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "hasFormula", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasFormula")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasFormula de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_hasFormula_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasFormula")
            Throw newException
        Finally
            oCell = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "hasFormula", "False")
        Return False

    End Function


    ''' <summary>
    ''' Returns True as soon as one of C5 to C11, checked top to bottom, is empty or differs from
    ''' its expected resource value, and False only when all seven match.
    ''' </summary>
    Private Function noCorrectValues(ByVal osheet As ExcelInterop.Worksheet) As Boolean
        Dim oCellC11 As ExcelInterop.Range = Nothing
        Dim oCellC10 As ExcelInterop.Range = Nothing
        Dim oCellC9 As ExcelInterop.Range = Nothing
        Dim oCellC8 As ExcelInterop.Range = Nothing
        Dim oCellC7 As ExcelInterop.Range = Nothing
        Dim oCellC6 As ExcelInterop.Range = Nothing
        Dim oCellC5 As ExcelInterop.Range = Nothing
        Dim oCommon As New Tools.Common()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "noCorrectValues")

        Try
            oCellC5 = osheet.Range("C5")
            oCellC6 = osheet.Range("C6")
            oCellC7 = osheet.Range("C7")
            oCellC8 = osheet.Range("C8")
            oCellC9 = osheet.Range("C9")
            oCellC10 = osheet.Range("C10")
            oCellC11 = osheet.Range("C11")

            ' Both sides are compared as strings in the current culture, not as numbers. For
            ' example, an expected "3" parses to 3.0 and prints as "3", so a cell holding 3
            ' matches. A cell holding 3.0000001 prints differently and makes the function return
            ' True.
            If Not oCellC5.Value Is Nothing Then
                If Not oCellC5.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC5Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

            ' The same rule applies to C6 against Var_CellC6Value, and to each cell down to C11.
            If Not oCellC6.Value Is Nothing Then
                If Not oCellC6.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC6Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

            If Not oCellC7.Value Is Nothing Then
                If Not oCellC7.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC7Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

            If Not oCellC8.Value Is Nothing Then
                If Not oCellC8.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC8Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

            If Not oCellC9.Value Is Nothing Then
                If Not oCellC9.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC9Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

            If Not oCellC10.Value Is Nothing Then
                If Not oCellC10.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC10Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

            ' C11 is the last cell checked; passing it means all seven cells matched.
            If Not oCellC11.Value Is Nothing Then
                If Not oCellC11.Value.ToString() = Convert.ToDouble(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellC11Value"))).ToString() Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                    Return True
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "True")
                Return True
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues")
            Throw
        Catch ex As Exception
            Dim newException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction noCorrectValues de la classe : " & Me.GetType().ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU4x4212_noCorrectValues_Error
            Trace.TraceError("Error : " & newException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues")
            Throw newException
        Finally
            ' The local references to the seven cells and the helper are cleared whether the
            ' function returned or threw.
            oCellC5 = Nothing
            oCellC6 = Nothing
            oCellC7 = Nothing
            oCellC8 = Nothing
            oCellC9 = Nothing
            oCellC10 = Nothing
            oCellC11 = Nothing
            oCommon = Nothing
        End Try

        ' Reached only when every cell from C5 to C11 held its expected value.
        TraceHelp.FinTrace(Me.GetType().ToString(), "noCorrectValues", "False")
        Return False

    End Function

#End Region


End Class
