' Runs one Excel exercise through the base manager's lifecycle and grades it. PreInit checks the
' application and saves the user's settings. Init copies the exercise workbook into place and
' opens it. InitComplete saves it with B1 selected. PreTest chains readiness checks, Test scores
' the first sheet's cells against expected texts from Resources, and TestComplete closes files and
' restores the settings. pioUserParameters carries state from PreInit to TestComplete, so PreInit
' has to run first. Every phase passes its own WindowsApplicationException on unchanged and wraps
' any other failure with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports System.Runtime.InteropServices.Marshal
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Each public override returns a ReadyState, and the base class's version of the same phase is
''' only reached when every local step of that phase has passed.
''' </summary>
Friend Class AU4x4306
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region " Enum publiques "
    ''' <summary>
    ''' One error number per phase or check, set on the wrapping exception so a caller can tell
    ''' which step failed. The values run consecutively from 2005139 to 2005146 and should stay
    ''' distinct from other units' numbers.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4306_PreInit_Error = 2005139
        AU4x4306_Init_Error = 2005140
        AU4x4306_InitComplete_Error = 2005141
        AU4x4306_PreTest_Error = 2005142
        AU4x4306_Test_Error = 2005143
        AU4x4306_TestComplete_Error = 2005144
        AU4x4306_ColumnACorrect_Error = 2005145
        AU4x4306_Row18Correct_Error = 2005146
    End Enum

#End Region
#Region " Variables privés "
    ''' <summary>
    ''' Set by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. If
    ''' PreInit returned early or failed before that call, it is still Nothing when TestComplete
    ''' uses it.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Paths(Resources), used throughout the class, indexes the object this property returns. It
    ''' yields the folder Init copies into and PreTest looks in; SourceFilePath is the folder the
    ''' exercise file is copied from.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-OK result from IsValidApplication is returned at once, so the application is not
    ''' closed and the settings are not saved in that case.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim ReadyState As AssignedUnit.ReadyState
        Dim ApplicationName As String

        ' Every exit path, including early returns and both catch blocks, calls FinTrace, so each
        ' DebutTrace is matched whichever way the method leaves.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Save the application name that will be closed
            ApplicationName = Resources.ApplicationProcessName

            'Close the application if needed
            My.Component.PreInit.CommonTasks(ApplicationName)

            '------------------------------------------------------------------------------
            'Save userparameters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number; a bare Throw also keeps its stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and logged, so the caller
            ' only ever sees the application's exception type.
            Dim MyException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU4x4306_PreInit_Error

            Trace.TraceError("Error : " & MyException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw MyException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Only reached when all the local steps succeeded; the base class decides the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file, opens it, hides comment indicators, maximizes the window and runs
    ''' the final tasks. Any failure on the way is wrapped with the Init error number.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim MyFilesInfos As FileInfos
        Dim FolderInfos As FolderInfos
        Dim oExcel As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Copy exercise file
            FolderInfos = New FolderInfos
            ' FolderInfos describes a single copy: one source/destination name pair, read from
            ' Resources, moved from SourceFilePath into Paths(Resources).
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)
            MyFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(MyFilesInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Open file
            oExcel = ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the new workbook makes ActiveWindow below refer to its window rather than
            ' another open workbook's.
            oExcel.Activate()

            'Hide Comment
            ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator


            If Not oExcel Is Nothing Then
                'Maximize the application window
                ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Finals tasks
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_Init_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw myexception
        Finally
            ' Clears the local references whether Init succeeds or throws.
            oExcel = Nothing
            MyFilesInfos = Nothing
            FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")


        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' With at least one workbook open, selects B1 and saves the active workbook, so the learner
    ''' starts from a saved file with the cursor at B1. With zero workbooks it does nothing and
    ''' falls through to the base result. The error text matches Init's, but the error number is
    ''' InitComplete's.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ApplicationManager.Application.ActiveWorkbook.Application.Range("B1").Select()

                ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_InitComplete_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw myexception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first non-OK ReadyState without
    ''' running the later ones. MyExcel, initially Nothing, is first passed to GetWorkBook; the
    ''' checks after it receive it afterwards, so their position relative to that call matters.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ReadyState As AssignedUnit.ReadyState
        Dim MyExcel As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Activate application
            ApplicationManager.Activate()

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check Edit mode
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check if the good file is open
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, MyExcel, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path given to GetWorkBook is built the same way as the one Init opened:
            ' Paths(Resources) combined with File_DestinationName_1. A copy saved elsewhere or
            ' renamed is therefore not found here.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check if the good file is hidden
            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check if file is active
            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, MyExcel)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check if there are the right number of sheets
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, MyExcel)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check if the names of the sheets are true
            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, MyExcel, 0)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            'Check the comment
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, MyExcel, 1, "N22")
            ' The comment check looks at cell N22 of sheet 1, the same sheet Test grades.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_PreTest_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw myexception
        Finally
            ' Clears the workbook reference on every exit, including the early returns inside the
            ' Try.
            MyExcel = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Only reached after all seven checks returned OK.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always replaces result with a new object, then grades the first sheet of the active
    ''' workbook. A wrong answer is not an error: it sets score 0 with the Html_Response_A message
    ''' and still returns OK. Only when both checks pass is the score 100 with the well-done
    ''' message. For example, if A3 to A18 all match but C18 differs, ColumnACorrect passes,
    ''' Row18Correct fails, and the score is 0.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim MyExcel As Workbook = Nothing
        Dim FeuilleModule As Worksheet = Nothing

        result = New AssignedUnit.Result
        MyExcel = ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try


            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            FeuilleModule = MyExcel.Sheets(1)

            ' Column A is checked first; when it fails, row 18 is not examined, and both failures
            ' produce the same message.
            If Not ColumnACorrect(FeuilleModule) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            If Not Row18Correct(FeuilleModule) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_Test_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw myexception
        Finally
            MyExcel = Nothing
            FeuilleModule = Nothing
        End Try

        ' Returns OK directly instead of calling the base Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)

    End Function


    ''' <summary>
    ''' Runs cleanup after grading: common tasks, an edit-mode check, then closing the working file
    ''' and other files. It restores the user's settings and finally closes everything in the
    ''' exercise folders. Each step returning non-OK stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' A None state from CommonTasks still triggers closing the files in the exercise
                ' and template folders. A failed close is returned in its place; any other non-OK
                ' state is returned without closing anything.
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReadyState As AssignedUnit.ReadyState
                    CloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If CloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' The edit-mode check is repeated here because files cannot be closed cleanly while
            ' Excel is in that mode.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' The result of closing the working file (sheet argument 1) is not checked, so the
            ' sequence continues even if it did not close.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If
            'Restore the user configuration
            My.Component.TestComplete.RestoreParamUser(Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Settings are restored before this last close. If RestoreParamUser throws, the close
            ' never runs and the failure is wrapped with the TestComplete error number.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_TestComplete_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw myexception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#Region " Méthodes privées - méthodes métier "


    ''' <summary>
    ''' Compares the displayed text of A3 through A18, sixteen cells, with the resource strings
    ''' Var_A3 to Var_A18 and returns False at the first mismatch. Range.Text is the value as
    ''' formatted in the cell, so a correct number shown with different formatting fails. The
    ''' comparison is exact and case-sensitive.
    ''' </summary>
    Private Function ColumnACorrect(ByVal oSheet As Worksheet) As Boolean
        Dim oRange As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "ColumnACorrect")

        Try

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            For Cpt As Integer = 3 To 18
                ' For Cpt = 7 this reads A7 and the comparison below uses the key Var_A7.
                oRange = oSheet.Range("A" & Cpt)

                If oRange.Text.ToString <> Resources.GetStringValue("Var_A" & Cpt) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ColumnACorrect", "False")
                    Return False
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ColumnACorrect")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ColumnACorrect du point : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_ColumnACorrect_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "ColumnACorrect")

            Throw myexception
        Finally
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "ColumnACorrect", "True")
        Return True

    End Function

    ''' <summary>
    ''' Walks row 18 from column B to K: Chr(66) is "B" and Chr(75) is "K", giving ten cells. Each
    ''' cell's displayed text is compared with the resource Var_&lt;letter&gt;18, and the method
    ''' returns False at the first mismatch.
    ''' </summary>
    Private Function Row18Correct(ByVal oSheet As Worksheet) As Boolean

        Dim oRange As Range = Nothing

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".Row18Correct")
        Trace.Indent()

        Try

            '------------------------------------------------------------------------------
            '------------------------------------------------------------------------------
            For Cpt As Integer = 66 To 75
                ' For Cpt = 70, Chr gives "F", so the cell is F18 and the key below is Var_F18;
                ' the integer 18 is converted to text by the concatenation.
                oRange = oSheet.Range(Chr(Cpt) & "18")

                If oRange.Text.ToString <> Resources.GetStringValue("Var_" & Chr(Cpt) & 18) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "Row18Correct", "False")
                    Return False
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Row18Correct")
            Throw

        Catch ex As Exception
            Dim myexception As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction Row18Correct du point : " & Me.GetType.ToString, ex)
            myexception.ErrorNumber = enuExceptionNumber.AU4x4306_Row18Correct_Error

            Trace.TraceError("Error : " & myexception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Row18Correct")

            Throw myexception
        Finally
            ' Clears the range reference on every exit, including the early False return.
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Row18Correct", "True")
        Return True
    End Function

#End Region

End Class
