' Runs one spreadsheet exercise in phases. PreInit validates the application and stores the user's
' parameters in pioUserParameters. Init copies a source workbook into the working folder and opens
' it in Excel, and InitComplete saves it. PreTest runs guard checks, Test grades number formats,
' and TestComplete closes files and restores the stored parameters. Each phase returns the first
' non-Ok ReadyState it meets and otherwise ends with the base-class call.
' WindowsApplicationException passes through unchanged, while any other exception is wrapped with
' a number from enuExceptionNumber.
Imports System.Globalization
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports AUInterfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports XL = Microsoft.Office.Interop.Excel

Partial Friend Class AU4x4114

    Inherits Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' Written in PreInit and read only in TestComplete, where it goes to RestoreParamUser. It
    ''' stays Nothing if PreInit returned early on a non-Ok state or threw before the save step.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member rather than overriding it, so code holding a base-class
    ''' reference does not reach this accessor. Here it reads and writes pioPaths, and expressions
    ''' such as Paths(Resources) apply the argument to the object it returns.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Initialization & activation Tasks "

    ''' <summary>
    ''' Only a run that gets through every step reaches MyBase.PreInit. An invalid application
    ''' returns its own ReadyState before the common tasks run or any user parameters are saved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim objReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' The trace is closed by hand before each early return, because no Finally block does
            ' it. The same pattern repeats in every method below.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If

            ' Common tasks run before the user parameters are captured. The captured object is the
            ' one TestComplete later hands back to RestoreParamUser.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '-- SAVE USER PARAMETER FOR RESTORE IN TEST_COMPLETE--
            '--save socific parameters for office 2007 for normaly the user Switching of Presentation--
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original exception and its ErrorNumber, so an error raised
            ' deeper in the component is not renumbered by this phase.
            Throw
        Catch objEx As Exception
            ' Any other failure is wrapped with the original as the inner exception, is numbered
            ' AU4x4114_PreInit_Error, and is logged through Trace before being thrown.
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_PreInit_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw objWinExcept
        End Try
        ' This point is reached only when no early return or exception occurred. The base result
        ' becomes the phase result.
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file and opens the copy, never the source, so the learner's edits land
    ''' in the working folder.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim objFileInfos As BaseComponent.FileInfos
        Dim objFolderInfos As BaseComponent.FolderInfos
        Dim objWorkBook As XL.Workbook = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            objFolderInfos = New BaseComponent.FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder comes from Paths(Resources). PreTest and TestComplete use the
            ' same expression, so all three phases agree on where the working copy lives.
            objFolderInfos.DestinationFolder = Paths(Resources)
            ' A single source/destination pair is queued, named by the File_SourceName_1 and
            ' File_DestinationName_1 resource keys. FileCopy then processes the whole
            ' FileInfosList.
            objFileInfos = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'add it to the list
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' run the copy task
            BaseComponent.FileSystem.FileCopy(objFolderInfos)

            ' The path is built from the destination folder and destination name. PreTest rebuilds
            ' the same full path to find this workbook, so a change to either part must be made in
            ' both places.
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            objWorkBook.Activate()
            ' Turns off comment indicators for the whole Excel application, not just this
            ' workbook. PreTest later checks the comments at D11.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XL.XlCommentDisplayMode.xlNoIndicator
            If Not objWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If
            ' Final tasks receive both the source path and the exercise folder, which is built
            ' under the user's personal folder from Resources.JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_Init_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw objWinExcept
        Finally
            ' Runs on success and on failure alike, dropping the local references to the workbook
            ' and the copy descriptors.
            objWorkBook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Saves whichever workbook is active, which after Init is the opened copy. When Excel has zero
    ''' workbooks open, the save is skipped without error.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' Code de la phase d'initialisation
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objEx)
            ' The message text matches Init's, so AU4x4114_InitComplete_Error is what tells the
            ' two phases apart.
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_InitComplete_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw objWinExcept
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " Preset and Test Tasks "

    ''' <summary>
    ''' The checks run in a fixed order, and each returns the first non-Ok ReadyState. The later
    ''' checks and MyBase.PreTest are then skipped, so for example a closed workbook is reported
    ''' before any sheet or comment problem.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim objWorkBook As XL.Workbook = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim objRState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If
            ' Excel is activated only after the common tasks pass and before the state checks,
            ' which inspect the running application.
            My.Component.ApplicationManager.Activate()

            'Verifies that we are not in the task global mode
            objRState = My.Component.PreTest.IsInEditMode(Resources)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If


            'Verifies that the WorkBook still exists (nobody has quitted the application or closed the working file)
            objRState = My.Component.PreTest.GetWorkBook(Resources, objWorkBook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The expected path mirrors the one Init opened. objWorkBook is passed in here, and
            ' the active, sheet-count, sheet-name and comment checks that follow all receive it.
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If

            'Verifies that the WorkBook is visible
            objRState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Visibility is checked by file name only, whereas the following checks work on the
            ' workbook object.
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If


            'Verifies that the WorkBook is active
            objRState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkBook)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If

            'Verifies that the number of sheets is OK
            objRState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkBook)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If


            'Verifies that names of sheets are OK
            objRState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkBook, 0)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If

            'Verifies that the saved commment is the root file
            objRState = My.Component.PreTest.IsCommentOK(Resources, objWorkBook, 1, "D11")
            ' Sheets 1 and 2 are both checked at the same cell, D11. The sheet-2 check runs only
            ' when sheet 1 returned Ok.
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If

            'Verifies that the saved commment is correct
            objRState = My.Component.PreTest.IsCommentOK(Resources, objWorkBook, 2, "D11")
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objRState
            End If

        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_PreTest_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw objWinExcept
        Finally
            ' Clears the local workbook reference on every exit path, including the early returns
            ' inside the Try.
            objWorkBook = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' result is replaced with a new Result before any work, so the caller never sees a previous
    ''' grade, even when an exception follows. The grade travels in result.Score and result.Message,
    ''' while the returned ReadyState is Ok whenever no exception occurs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AUInterfaces.Result) As ReadyState

        result = New AUInterfaces.Result
        ' Works on the active workbook rather than reopening the path, relying on PreTest having
        ' confirmed that the working file is the active one.
        Dim objWorkBook As XL.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim objSheet As XL.Worksheet = Nothing
        Dim objRangeArea1 As XL.Range = Nothing
        Dim objRangeArea2 As XL.Range = Nothing
        Dim objRangeArea3 As XL.Range = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Sheet 1 is graded on three areas: B5:B11 (seven cells), C5:C10 and D5:D10 (six cells
        ' each). All three must pass isNumberFormatCorrect, then isNumberFormatLocalCorrect, then
        ' the whole sheet must pass CheckNumberFormat.
        Try


            ' ' Test du format des nombres pour la feuille classique
            objSheet = CType(objWorkBook.Sheets(1), XL.Worksheet)

            'Zone de formule 1
            objRangeArea1 = CType(objSheet.Range("B5:B11"), XL.Range)
            'Zone de formule 2
            objRangeArea2 = CType(objSheet.Range("C5:C10"), XL.Range)
            'Zone de formule 3
            objRangeArea3 = CType(objSheet.Range("D5:D10"), XL.Range)

            'Verifie qu'aucune des zones n'est mal renseignée
            If Not isNumberFormatCorrect(objRangeArea1) Or Not isNumberFormatCorrect(objRangeArea2) Or Not isNumberFormatCorrect(objRangeArea3) Then
                'Le format monétaire est présent
                result.Score = 0
                ' The condition uses Or rather than OrElse, so all three ranges are evaluated and
                ' traced even after the first one fails. Both area checks report the same
                ' Html_Response_A message.
                result.Message = Resources.GetStringValue("Html_Response_A")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A failing grade is still a normal outcome, so Ok is returned with a score of 0
                ' rather than an error state.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verifie que rien ne traine dans les zones de formule
            If Not isNumberFormatLocalCorrect(objRangeArea1) Or Not isNumberFormatLocalCorrect(objRangeArea2) Or Not isNumberFormatLocalCorrect(objRangeArea3) Then
                'Le format monétaire est présent
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verifie que les bonnes cases ont les bons formats
            If Not CheckNumberFormat(objSheet) Then
                'Les cases n'ont pas les bons formats
                result.Score = 0
                ' Reached only when all three areas passed both checks but a surrounding cell has
                ' the wrong format.
                result.Message = Resources.GetStringValue("Html_Response_B")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' '' ' Les deux feuilles sont ok
            result.Score = 100
            ' A score of 100 is given only after all three stages pass. There is no partial score.
            result.Message = Resources.HtmlWellDone

        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_Test_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw objWinExcept
        Finally
            objWorkBook = Nothing
            objSheet = Nothing
            objRangeArea1 = Nothing
            objRangeArea2 = Nothing
            objRangeArea3 = Nothing

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' A None state from the common tasks still triggers a sweep that closes all files in the
    ''' working and template folders. If that sweep fails, its state replaces the original one. Any
    ''' other non-Ok state is returned without closing anything.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim objRState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If objRState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim objCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objCloseState
                    End If
                End If
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return objRState
            End If


            'Verifies that we are not in the task global mode
            objRState = My.Component.PreTest.IsInEditMode(Resources)
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objRState
            End If
            'close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close the other file using the rootHelp loaded 
            objRState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file (index 1) is closed before CloseOtherFiles runs. A non-Ok state
            ' here returns before the user parameters are restored.
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objRState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ''ajout du 23/10/2006 close excel files in Jalralor Folder
            objRState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The parameters stored by PreInit are restored before the final folder sweep. A sweep
            ' that fails returns its state and skips MyBase.TestComplete.
            If objRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objRState
            End If
        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_TestComplete_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw objWinExcept
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns False when the cells of the range do not share one format, or when their shared
    ''' format equals Var_NumberFormat. For example, B5:B11 with one cell formatted differently
    ''' fails, and so does B5:B11 fully set to Var_NumberFormat. A uniform range with any other
    ''' format passes.
    ''' </summary>
    Private Function isNumberFormatCorrect(ByVal oRange As XL.Range) As Boolean
        'le cas d'un rang vide c'est une erreur. 
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "isNumberFormatCorrect")

        Try
            ' Excel reports Null for NumberFormat when the cells of a multi-cell range have
            ' different formats. Null arrives here as DBNull, so a mixed range fails before the
            ' string comparison.
            If oRange.NumberFormat.Equals(DBNull.Value) Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "False")
                Return False
            End If

            ' Var_NumberFormat is rejected inside the areas even though CheckNumberFormat accepts
            ' it for the surrounding cells.
            If oRange.NumberFormat.ToString = Resources.GetStringValue("Var_NumberFormat") Then
                'le format est le mauvais
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "False")
                Return False
            End If

        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isNumberFormatCorrect de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_isNumberFormatCorrect_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect")
            Throw objWinExcept
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatCorrect", "True")
        Return True
    End Function

    ''' <summary>
    ''' Reads the format in the user's locale notation. It passes only a format that contains the
    ''' culture's group separator and no decimal separator. With decimal ',' and a space as the
    ''' group separator, '# ##0' passes, '# ##0,00' fails on the comma, and '0' fails because it has
    ''' no space.
    ''' </summary>
    Private Function isNumberFormatLocalCorrect(ByVal oRange As XL.Range) As Boolean
        'le cas d'un rang vide c'est une erreur. 
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "isNumberFormatLocalCorrect")

        Try
            ' Each Chr(160) in the culture's group separator is replaced by an ordinary space
            ' before the search, so a format string written with a plain space still matches. Both
            ' InStr calls always run because Or does not short-circuit.
            If InStr(1, oRange.NumberFormatLocal.ToString, CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> 0 Or _
              InStr(1, oRange.NumberFormatLocal.ToString, Replace(CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, Chr(160), " ")) = 0 Then
                'le format est le mauvais
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatLocalCorrect", "False")
                Return False
            End If


        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatLocalCorrect")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isNumberFormatLocalCorrect de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_isNumberFormatLocalCorrect_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatLocalCorrect")
            Throw objWinExcept
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "isNumberFormatLocalCorrect", "True")
        Return True
    End Function

    ''' <summary>
    ''' Thirteen cells around the areas are checked. Twelve of them (A4, A5, A10, A11, B4, B12, C4,
    ''' C11, D4, D11, E4, E11) must each equal one of two resource formats, and E5 must equal the
    ''' percent format. A single mismatch returns False.
    ''' </summary>
    Private Function CheckNumberFormat(ByVal oSheet As XL.Worksheet) As Boolean

        ' Both accepted formats are read from resources once and reused for every cell in the
        ' condition.
        Dim szNumberFormatCurrency As String = Resources.GetStringValue("Var_NumberFormat")
        Dim szNumberFormatNumber As String = Resources.GetStringValue("Var1_NumberFormat")
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckNumberFormat")

        Try
            ' In Visual Basic, And binds tighter than Or, so each line reads 'matches neither
            ' format' and the lines are joined by Or. For example, A4 set to Var1_NumberFormat
            ' passes its pair, while E5 set to Var_NumberFormat fails the last test.
            If oSheet.Range("A4").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("A4").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("A5").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("A5").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("A10").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("A10").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("A11").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("A11").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("B4").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("B4").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("B12").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("B12").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("C4").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("C4").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("C11").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("C11").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("D4").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("D4").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("D11").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("D11").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("E4").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("E4").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("E11").NumberFormat.ToString <> szNumberFormatCurrency And oSheet.Range("E11").NumberFormat.ToString <> szNumberFormatNumber Or _
               oSheet.Range("E5").NumberFormat.ToString <> Resources.GetStringValue("Var_NumberFormatPercent") Then

                'le format de la feuille n'est le bon
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckNumberFormat", "False")
                Return False
            End If

        Catch objWinExcept As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckNumberFormat")
            Throw
        Catch objEx As Exception
            Dim objWinExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CheckNumberFormat de la classe : " & Me.GetType().ToString(), objEx)
            objWinExcept.ErrorNumber = enuExceptionNumber.AU4x4114_CheckNumberFormat_Error
            Trace.TraceError("Error : " + objWinExcept.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckNumberFormat")
            Throw objWinExcept
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckNumberFormat", "True")
        ' Reached only when every cell matched, in which case the sheet's surrounding formats are
        ' accepted.
        Return True
    End Function
#End Region

End Class
