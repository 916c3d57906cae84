' Grades one Excel exercise: it copies a starting workbook into a working folder and opens it,
' checks that the learner's workbook is in a usable state, scores whether a named style sits on
' H12:I12 and nowhere else in G11:J13, then closes files and restores the user's settings. PreInit
' fills pioUserParameters, which TestComplete later passes to RestoreParamUser, so PreInit must
' have completed for the restore to get saved values. Test reads the active workbook, so it
' depends on Init having opened and activated the copy and on PreTest having confirmed that copy
' is the active one. Each phase passes a WindowsApplicationException through unchanged and wraps
' any other exception in one that carries that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp
Imports System.IO
Imports System.Reflection
Imports ExcelInterop = Microsoft.Office.Interop.Excel


Friend Class AU4x4210
    Inherits [Base].V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers placed on the wrapping WindowsApplicationException, one per phase plus one for
    ''' the style-scan helper, so a logged failure shows which step raised it. The values run
    ''' consecutively from 2005042 to 2005048.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4210_PreInit_Error = 2005042
        AU4x4210_Init_Error = 2005043
        AU4x4210_InitComplete_Error = 2005044
        AU4x4210_PreTest_Error = 2005045
        AU4x4210_Test_Error = 2005046
        AU4x4210_TestComplete_Error = 2005047
        AU4x4210_oRangeStyleCorrect_Error = 2005048
    End Enum
#End Region

#Region "Constantes"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Set only by PreInit after the eligibility check passes and read only by TestComplete. If
    ''' PreInit returned early or threw, it stays Nothing when RestoreParamUser receives it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Constructors"
#End Region

#Region "Destructors"
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name, so code holding this object as the base type reaches
    ''' the base member and not this one. Both accessors read and write pioPaths directly.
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

#Region "Methods"
    ''' <summary>
    ''' Runs the eligibility check before anything else. A non-OK state is returned as is, so common
    ''' tasks and the saving of user parameters are skipped for an ineligible application. Otherwise
    ''' the base class supplies the final state.
    ''' </summary>
    Public Overrides Function PreInit() As [Base].AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérification éligibilité d'application
            Dim oResult As [Base].AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (oResult.ReadyState = [Base].AssignedUnit.ReadyState.enuReadyState.OK) Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The user's parameters are captured here, before Init opens the exercise and changes
            ' display settings, so that TestComplete can put them back.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_PreInit_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder and opens the copy,
    ''' so the learner edits the copy and the source file stays untouched.
    ''' </summary>
    Public Overrides Function Init() As [Base].AssignedUnit.ReadyState
        Dim oFileInfos As [Base].Component.FileInfos
        Dim oFolderInfos As [Base].Component.FolderInfos
        Dim oWorkbook As ExcelInterop.Workbook = Nothing

        DebutTrace(Me.GetType.ToString, "Init")

        Try

            oFolderInfos = New [Base].Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder. PreTest and TestComplete use the same
            ' expression to find the copied file again, so all three must keep resolving to the
            ' same folder.
            oFolderInfos.DestinationFolder = Paths(Resources)
            'designate files to copy to destination partaking in source and destination
            oFileInfos = New [Base].Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' One source/destination name pair is registered. The destination name
            ' File_DestinationName_1 is also the name PreTest looks for.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            '-----------------------------------------------
            ' Copy windows folder structure from source too destination
            [Base].Component.FileSystem.FileCopy(oFolderInfos)

            ' GetFullPath turns the combined folder and file name into an absolute path for
            ' Workbooks.Open, and Missing.Value leaves the next optional argument at its default.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Missing.Value)
            oWorkbook.Activate()

            ' Comment indicators are turned off application-wide. Because this changes a user
            ' setting, PreInit saves the parameters before it.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Final tasks
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_Init_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Saves the active workbook only when at least one workbook is open, because with none open
    ''' ActiveWorkbook has nothing to save and the call would fail.
    ''' </summary>
    Public Overrides Function InitComplete() As [Base].AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as Init's, so only the InitComplete error number tells
            ' the two phases apart in a log.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_InitComplete_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of checks, and the first non-OK state is returned at once without running later
    ''' checks. Order matters: oWorkBook starts as Nothing and is handed to GetWorkBook, and every
    ''' later check receives whatever it holds after that call.
    ''' </summary>
    Public Overrides Function PreTest() As [Base].AssignedUnit.ReadyState
        Dim oResult As [Base].AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            oResult = My.Component.PreTest.CommonTasks(Resources)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            ' The application is brought forward before the edit-mode check and before any
            ' workbook is inspected.
            My.Component.ApplicationManager.Activate()
            oResult = My.Component.PreTest.IsInEditMode(Resources)
            If Not oResult.ReadyState = [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            ' Looks for the copy under the same working folder and file name that Init used to
            ' open it.
            oResult = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            'Sheets count test
            oResult = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            'Sheets name test
            oResult = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            ' The same comment check runs on sheet 1 at E12 and L11, then on sheets 2, 3 and 4 at
            ' D11. The first sheet or cell that fails stops the chain.
            oResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "E12")
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "L11")
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 3, "D11")
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            oResult = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 4, "D11")
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_PreTest_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            oWorkBook = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' result is replaced by a new object before anything else, so the caller never sees values
    ''' from an earlier run. A wrong answer still returns the OK state with Score 0; only an
    ''' exception marks a failure of the grading itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As [Interfaces].AssignedUnit.Result) As [Base].AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook
        Dim oWorksheet As ExcelInterop.Worksheet
        Dim oRange As ExcelInterop.Range
        Dim oStyle As ExcelInterop.Style

        oWorkBook = Nothing
        oWorksheet = Nothing
        oRange = Nothing
        oStyle = Nothing

        result = New [Interfaces].AssignedUnit.Result
        ' This is read before the Try block, but a missing active workbook only fails at the
        ' Sheets(1) access, which is inside the Try block and so is wrapped with the Test number.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(Me.GetType.ToString, "Test")
        Try
            oWorksheet = CType(oWorkBook.Sheets(1), ExcelInterop.Worksheet)
            oRange = oWorksheet.Range("H12:I12")
            ' When H12 and I12 do not share one style, Excel gives no single Style object, so
            ' oStyle is Nothing. For example, H12 with the expected style and I12 left as Normal
            ' leads to Html_Response_A.
            oStyle = CType(oRange.Style, ExcelInterop.Style)

            If oStyle Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New [Base].AssignedUnit.ReadyState([Base].AssignedUnit.ReadyState.enuReadyState.OK)
            Else
                ' Both names are lowercased, so the comparison ignores case; "Titre" and "TITRE"
                ' count as a match.
                If oStyle.Name.ToLower <> Resources.GetStringValue("Var_StyleName").ToLower Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New [Base].AssignedUnit.ReadyState([Base].AssignedUnit.ReadyState.enuReadyState.OK)
                End If
            End If

            ' G11:J13 has 4 columns and 3 rows, 12 cells in all. The helper ignores H12 and I12
            ' and fails if any of the other 10 carries the expected style.
            oRange = oWorksheet.Range("G11:J13")

            If Not oRangeStyleCorrect(oRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New [Base].AssignedUnit.ReadyState([Base].AssignedUnit.ReadyState.enuReadyState.OK)
            End If

            ' Full marks come only after both checks pass: the style is on exactly the target pair
            ' and not spread over the cells around it.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_Test_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oWorkBook = Nothing
            oWorksheet = Nothing
            oRange = Nothing
            oStyle = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New [Base].AssignedUnit.ReadyState([Base].AssignedUnit.ReadyState.enuReadyState.OK)
    End Function

    ''' <summary>
    ''' Tidies up after grading. A non-OK state from the common tasks is returned at once, but when
    ''' that state is None all files in the working and template folders are closed first, and a
    ''' failed close is returned instead. On the normal path the order is: edit-mode check, close
    ''' the working file, close other files, restore the user's parameters, then close everything
    ''' left in the two folders.
    ''' </summary>
    Public Overrides Function TestComplete() As [Base].AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim oResult As [Base].AssignedUnit.ReadyState

        Try
            oResult = My.Component.TestComplete.CommonTasks(Resources)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                If oResult.ReadyState = [Base].AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim oResultClose As [Base].AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oResultClose.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResultClose
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' An open cell edit would block closing workbooks, so the closing steps only run once
            ' this check is OK.
            oResult = My.Component.PreTest.IsInEditMode(Resources)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Close working workbook
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Restore user's parameters
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oResult.ReadyState <> [Base].AssignedUnit.ReadyState.enuReadyState.OK Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_TestComplete_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


    ''' <summary>
    ''' Returns False at the first cell outside H12 and I12 whose style name matches Var_StyleName,
    ''' ignoring case. It returns True when no such cell exists, including when the range is empty.
    ''' Cells whose Style is Nothing are skipped.
    ''' </summary>
    Private Function oRangeStyleCorrect(ByVal oRange As ExcelInterop.Range) As Boolean
        DebutTrace(Me.GetType.ToString, "oRangeStyleCorrect")

        Dim oCell As ExcelInterop.Range = Nothing
        Dim oStyle As ExcelInterop.Style = Nothing

        Try
            For Each oCell In oRange
                oStyle = CType(oCell.Style, ExcelInterop.Style)
                ' Range.Address is absolute A1 text by default, such as "$H$12", so the two target
                ' cells are recognised by that exact text. A range on another layout would still
                ' exclude only these two addresses.
                If Not (oCell.Address = "$H$12") And Not (oCell.Address = "$I$12") Then
                    If Not oStyle Is Nothing Then
                        ' For example, if G11 carries the expected style, the scan stops there and
                        ' Test reports Html_Response_B.
                        If oStyle.Name.ToLower = Resources.GetStringValue("Var_StyleName").ToLower Then
                            FinTrace(Me.GetType.ToString, "oRangeStyleCorrect", "False")
                            Return False
                        End If
                    End If
                End If
            Next
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "oRangeStyleCorrect")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction oRangeStyleCorrect de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4210_oRangeStyleCorrect_Error
            Trace.TraceError("Error : " + oEx.ToString())
            FinTrace(Me.GetType.ToString, "oRangeStyleCorrect")
            Throw oEx
        Finally
            oCell = Nothing
            oStyle = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "oRangeStyleCorrect", "True")
        Return True

    End Function

#End Region

End Class
