' Grades one Excel exercise through the phase overrides of a plugin assigned unit, each returning
' a ReadyState. PreInit validates the application and keeps the user parameters in
' pioUserParameters, which TestComplete hands back to RestoreParamUser, so those two phases share
' that field. Init copies the exercise workbook into a destination folder, opens it and prepares
' the Excel window. PreTest checks the workbook, its sheets, one cell and one comment, and Test
' then scores the formula in H4 of the first sheet by comparing fixed slices of it with resource
' strings. Every phase wraps unexpected exceptions in a WindowsApplicationException carrying a
' phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Derives from the base V1 manager; each override returns the base implementation's result when
''' its own checks pass, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU4x4709
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " ENUMERATIONS "

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions; members after the first take consecutive
    ''' values, so Init_Error is 2005582 and isCorrect_Error is 2005587.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4709_PreInit_Error = 2005581
        AU4x4709_Init_Error
        AU4x4709_InitComplete_Error
        AU4x4709_PreTest_Error
        AU4x4709_Test_Error
        AU4x4709_TestComplete_Error
        AU4x4709_isCorrect_Error
    End Enum

#End Region

#Region " PROPERTIES "

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and passed to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned or failed before the save.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Excel component's Paths type; it is also indexed with
    ''' Resources elsewhere to get the destination folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " PUBLIC "

    ''' <summary>
    ''' Returns the IsValidApplication state as soon as it is not Ok, skipping CommonTasks and the
    ''' parameter save; otherwise the base PreInit supplies the result.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '-
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Check File ParamUser and Excel
            Dim oRes As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then Return oRes
            'Common Tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            'Specific Tasks
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from the helpers is rethrown with Throw, keeping its
            ' stack and error number; only other exceptions are wrapped below, the same pattern
            ' every phase uses.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' The original exception becomes the inner exception, the wrapper is tagged
            ' AU4x4709_PreInit_Error (2005581) and logged via Trace.TraceError before being
            ' thrown.
            Dim oEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx2.ErrorNumber = enuExceptionNumber.AU4x4709_PreInit_Error
            Trace.TraceError("Error : " & oEx2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx2

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the destination folder under its destination name, opens that
    ''' copy in Excel and runs FinalTasks; PreTest looks up the same path, Paths(Resources) plus
    ''' File_DestinationName_1, so both must stay in step.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        '-
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'COPY FILES IN PERSONAL FOLDER
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            'Create Source file and dest file to rename for each file
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Workbooks.Open below, which opens the destination copy,
            ' not the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'OPEN FILE WITH EXCEL
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activate is called through the _Workbook interface because on Workbook the name
            ' Activate is shared by a method and an event in the Excel interop types.
            CType(oWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' DisplayCommentIndicator is an Application setting, so it applies to the whole Excel
            ' instance, not only this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'FINAL TASKS
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4709_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally
            ' Clearing the locals in Finally drops these references on both success and failure;
            ' the workbook itself stays open in Excel.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active workbook, which after Init is the activated copy unless another has been
    ''' activated since; with zero open workbooks nothing is saved and the base result is still
    ''' returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '-
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx2.ErrorNumber = enuExceptionNumber.AU4x4709_InitComplete_Error
            Trace.TraceError("Error : " & oEx2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx2

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok ReadyState; the base PreTest
    ''' runs only when all pass. GetWorkBook must come before every check that takes oWorkbook.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oRes As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '-
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Common Tasks
            oRes = My.Component.PreTest.CommonTasks(Me.Resources)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Specific to Application
            'Put focus on window
            My.Component.ApplicationManager.Activate()
            ' The edit-mode check runs after the window has been given focus; TestComplete repeats
            ' the same check before it closes any file.
            oRes = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If
            'Get WorkBook
            oRes = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook receives oWorkbook with the full path of Init's copy, and the remaining
            ' checks all use that same variable.
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If
            'Is ok the file hide
            oRes = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If
            'Test if workbook is active
            oRes = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If
            'Is ok the sheet number
            oRes = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Are the name of sheet ok?
            oRes = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook, 0)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Is range name ok
            Dim validPositions(,) As Object = New Object(0, 1) {{1, "H4"}}
            ' validPositions is a 1-by-2 array whose single row pairs sheet index 1 with cell H4,
            ' the cell Test later grades.
            oRes = My.Component.PreTest.IsValidCell(Me.Resources, oWorkbook, validPositions)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If

            'Test if comment in sheet 1 is ok
            oRes = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 1, "L20")
            ' L20 on sheet 1 is checked only here; Test never reads it.
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRes
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4709_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            ' Runs on the early returns above as well as on exceptions, so the workbook reference
            ' is always dropped.
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades H4 through a fixed chain of checks, returning at the first failure with Score 0 and
    ''' that check's Html_Response message, so only the first mismatch is reported. A wrong answer
    ''' still returns an Ok ReadyState; the verdict travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim iIndex As Integer
        Dim strUserFormula As String = ""

        ' result is replaced before any check, so the caller gets a fresh Result even when an
        ' exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' These two lines run before the Try, so an error here reaches the caller without
        ' AU4x4709_Test_Error; PreTest's IsWorkBookActive check comes before this in the usual
        ' flow.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        oWorksheet = oWorkbook.Sheets(1)

        '-
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' H4 is the same cell PreTest validated through validPositions.
            oRange = oWorksheet.Range("H4")
            'Is cell with formula
            If Not (isCorrect(oRange)) Then
                ' isCorrect rejects cells without a usable formula before any slicing, so the Mid
                ' calls below always work on real formula text.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Plus signs are removed before every comparison, so a formula typed with extra +
            ' characters is compared as if they were absent.
            strUserFormula = oRange.Formula.ToString.Replace("+", "")
            ' The Var_AbsCondition prefix sets the offset for every Mid slice below: iIndex is 5
            ' when the prefix is present, 1 otherwise.
            If strUserFormula.StartsWith(Me.Resources.GetStringValue("Var_AbsCondition")) Then
                iIndex = 5
            Else
                ' Mid counts from 1, so with iIndex = 1 the function name is read from characters
                ' 2-4, character 5 is skipped, and characters 6-7, 8-11 and 12-14 go to the three
                ' condition checks; with iIndex = 5 every slice moves four characters right, e.g.
                ' the name at 6-8. A formula shorter than a slice makes Mid return a shorter or
                ' empty string instead of raising an error.
                iIndex = 1
            End If

            'Test if function is correct
            If Mid(strUserFormula, iIndex + 1, 3) <> Me.Resources.GetStringValue("Var_FunctionName") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Test if cells is correct
            If Mid(strUserFormula, iIndex + 5, 2) <> Me.Resources.GetStringValue("Var_FirstCondition1") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Test if cells is correct
            If Mid(strUserFormula, iIndex + 7, 4) <> Me.Resources.GetStringValue("Var_FirstCondition2") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Test if condition is not correct
            If Mid(strUserFormula, iIndex + 11, 3) <> Me.Resources.GetStringValue("Var_SecondCondition") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Test if plage is correct
            If strUserFormula.StartsWith(Me.Resources.GetStringValue("Var_AbsCondition")) Then
                ' Prefixed formulas must end with Var_ThirdCondition1 and unprefixed ones with
                ' Var_ThirdCondition2; both failures report Html_Response_H.
                If Not (strUserFormula.EndsWith(Me.Resources.GetStringValue("Var_ThirdCondition1"))) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                If Not (strUserFormula.EndsWith(Me.Resources.GetStringValue("Var_ThirdCondition2"))) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            End If


            'Test if sum is not correct
            If Not (strUserFormula.StartsWith(Me.Resources.GetStringValue("Var_AbsCondition"))) Then
                ' Reached by an unprefixed formula only after it passed every slice and the ending
                ' check, so such a formula still scores 0 with Html_Response_C; only the prefixed
                ' form can reach 100.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Score 100 with the well-done message is the only passing outcome.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4709_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally
            ' Releases the local COM references on every exit, including the early returns inside
            ' the Try.
            oWorkbook = Nothing
            oWorksheet = Nothing
            oRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise files and restores the user's parameters, returning the first non-Ok
    ''' state; RestoreParamUser relies on pioUserParameters saved by PreInit.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oRes As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '-
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            oRes = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Any non-Ok state from CommonTasks ends the phase here. Only for None are the files
            ' in the destination and template folders closed first; a failed close replaces None
            ' with its own state, otherwise None is returned.
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oRes.ReadyState = ReadyState.EnuReadyState.None Then
                    'Close All files in Jalralor folders in case of TryLater
                    Dim oCloseRes As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseRes
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRes
            End If

            oRes = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRes
            End If

            ' The result of CloseWorkingFile is not checked, so CloseOtherFiles runs whatever it
            ' did.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oRes = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRes
            End If

            ' Runs after the working and other files are closed and before the folder cleanup; no
            ' outcome of this call is checked here.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'Close All files in Jalralor folders
            oRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRes
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4709_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " PRIVATE "
    ''' <summary>
    ''' Returns True only when the cell has a formula, non-empty formula text, a non-Nothing value,
    ''' and isErrorFormula reports no error; Test turns False into Html_Response_B.
    ''' </summary>
    Private Function isCorrect(ByVal oCell As Microsoft.Office.Interop.Excel.Range) As Boolean

        ' A new Common helper is created for each call and released in Finally.
        Dim oCommon As New AssignedUnits.Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrect")
        Try
            ' HasFormula comes back from interop as an Object, so it is converted to Boolean
            ' before being negated.
            If Not (Convert.ToBoolean(oCell.HasFormula)) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If
            If oCell.Formula.ToString = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If

            ' A cell whose Value is Nothing is rejected even though it holds a formula.
            If oCell.Value Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If
            'Test if text is not a formula
            If oCommon.isErrorFormula(oCell, Me.Resources) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isCorrect du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4709_isCorrect_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect")
            Throw oEx

        Finally
            oCommon = Nothing

        End Try
        ' Reached only after all four guards passed without returning.
        TraceHelp.FinTrace(Me.GetType.ToString, "isCorrect", "True")
        Return True
    End Function
#End Region

End Class
