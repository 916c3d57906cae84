' Sets up and grades an Excel exercise on cell A1 of the first sheet. PreInit checks the
' application and stores the user's settings in pioUserParameters. Init copies a source workbook
' into the destination folder and opens the copy, and InitComplete saves it. PreTest runs a chain
' of state checks, and Test scores whether A1 is non-empty, bold, italic and uses the expected
' character colour. TestComplete closes the files and hands pioUserParameters back to be restored.
' Each phase rethrows WindowsApplicationException unchanged and wraps any other exception with its
' own error number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Friend Class AU4x4116
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enum"
    ''' <summary>
    ''' One error number per phase, plus one for the colour helper, written to ErrorNumber of the
    ''' wrapping exception so a caught error shows which step failed; the values run consecutively
    ''' from 2004912 to 2004918.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4116_PreInit_Error = 2004912
        AU4x4116_Init_Error = 2004913
        AU4x4116_InitComplete_Error = 2004914
        AU4x4116_PreTest_Error = 2004915
        AU4x4116_Test_Error = 2004916
        AU4x4116_TestComplete_Error = 2004917
        AU4x4116_CellA1ColorCorrect_Error = 2004918
    End Enum
#End Region

#Region "Private variables"
    ''' <summary>
    ''' Filled only by PreInit through SaveParamUser and read only by TestComplete through
    ''' RestoreParamUser, so it stays Nothing if PreInit returned early or was never run.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Public properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and casts the base field pioPaths to the Excel-specific Paths type,
    ''' which exposes SourceFilePath, PersonalFolder and TemplateFolder; the setter writes the same
    ''' field, so the base class and this view share one value, and a pioPaths of another type makes
    ''' the getter throw, which each phase then wraps.
    ''' </summary>
    Protected Shadows Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Returns the first non-Ok state unchanged, which skips CommonTasks, the saving of user
    ''' settings and MyBase.PreInit; only a fully successful pass reaches the base call.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim loRet As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The application check comes first so that no common task runs and no user setting is
            ' captured when the application is not valid.
            loRet = My.Component.PreInit.IsValidApplication(Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loRet
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)


            ' The saved settings are kept for TestComplete, which restores them once the exercise
            ' is closed.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch oWEx As WindowsApplicationException
            ' A WindowsApplicationException already carries an error number, so it is only traced
            ' and rethrown with Throw, which keeps its stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            ' Any other exception is wrapped with the PreInit error number and logged through
            ' Trace.TraceError before being thrown, so callers only ever see
            ' WindowsApplicationException.
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_PreInit_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loWEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds a FolderInfos holding one FileInfos pair (source name to destination name), copies
    ''' it, opens the copy in Excel, hides comment indicators, maximizes the window and runs
    ''' FinalTasks; the Finally block only drops local references and leaves the workbook open for
    ''' the user.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loFileInfos As FileInfos
        Dim loFolderInfos As FolderInfos
        Dim loWorkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            loFolderInfos = New FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest and TestComplete derive the same folder from Paths.Item(Resources), so the
            ' copied workbook is found again at this location.
            loFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' Both names come from resources; the destination name is reused below and in PreTest
            ' to rebuild the full path of the copy.
            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            FileSystem.FileCopy(loFolderInfos)

            ' Opens the copied file rather than the source, by combining the destination folder
            ' with the destination name and resolving it with GetFullPath.
            loWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(loFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            loWorkBook.Activate()

            ' DisplayCommentIndicator is an application-wide setting, so comment markers are
            ' hidden in every open workbook, not just this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            If Not loWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' The exercise folder handed to FinalTasks is JalralorExerciseFolder under the
            ' personal folder, resolved to a full path.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oException As Exception
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_Init_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loWEx
        Finally
            loWorkBook = Nothing
            loFileInfos = Nothing
            loFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active workbook, which after Init's Activate is the opened copy; when no workbook
    ''' is open the save is skipped instead of failing on a missing ActiveWorkbook.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As Exception
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_InitComplete_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loWEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, so a later
    ''' check only runs once every earlier one passed; MyBase.PreTest is reached only when all pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRet As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWorkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            loRet = My.Component.PreTest.CommonTasks(Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' Excel is brought to the front after the common tasks and before the edit-mode check.
            My.Component.ApplicationManager.Activate()


            loRet = My.Component.PreTest.IsInEditMode(Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' loWorkBook starts as Nothing and is passed here with the expected full path of the
            ' copy; every later check that reads loWorkBook comes after this call.
            loRet = My.Component.PreTest.GetWorkBook(Resources, loWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' Looks the workbook up by its destination file name rather than by the loWorkBook
            ' reference.
            loRet = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            loRet = My.Component.PreTest.IsWorkBookActive(Resources, loWorkBook)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            loRet = My.Component.PreTest.IsSheetNumberOK(Resources, loWorkBook)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' Sheet names are checked with index argument 0, while the comment checks below use
            ' sheet indexes 1 and 2.
            loRet = My.Component.PreTest.IsSheetsNameOK(Resources, loWorkBook, 0)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' The same cell D11 is checked on the first two sheets, one call per sheet.
            loRet = My.Component.PreTest.IsCommentOK(Resources, loWorkBook, 1, "D11")
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            loRet = My.Component.PreTest.IsCommentOK(Resources, loWorkBook, 2, "D11")
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If

            ' Works on loWorkBook.Theme, so it relies on GetWorkBook having supplied a workbook.
            loRet = My.Component.PreTest.isMedianTheme(Resources, loWorkBook.Theme)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRet
            End If
        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oException As Exception
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_PreTest_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loWEx
        Finally
            loWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades A1 in the order text, bold and italic, then colour, and stops at the first failure
    ''' with score 0 and a resource message (B, A or C); a full pass scores 100. Every graded
    ''' outcome returns an Ok state, so the grade travels in result and not in the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWorkBook As Workbook = Nothing
        Dim loWorkSheet As Worksheet = Nothing
        Dim loRange As Range = Nothing
        ' result is replaced before any other work, so the caller gets a fresh object even if the
        ' code below throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try block, so an exception here is not wrapped with the Test error
        ' number.
        loWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            loWorkSheet = loWorkBook.Sheets(1)

            loRange = loWorkSheet.Range("A1")

            ' Text is the displayed text, so an empty A1 yields "" and message B, before any
            ' formatting is examined.
            If loRange.Text.ToString = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Excel returns a null, seen here as DBNull, for Bold or Italic when the cell's
            ' characters are mixed; for example "Hello" with only "He" bold fails here with
            ' message A.
            If IsDBNull(loRange.Font.Bold) Or IsDBNull(loRange.Font.Italic) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Both flags must be True; bold True with italic False gives message A. Neither
                ' value can be DBNull here because that case was handled above.
                If Not CBool(loRange.Font.Bold) Or Not CBool(loRange.Font.Italic) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' The colour is checked only after the formatting passes, so a cell wrong in both gets
            ' message A rather than C.
            If CellA1ColorCorrect(loRange) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oException As Exception
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_Test_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loWEx
        Finally
            loWorkBook = Nothing
            loWorkSheet = Nothing
            loRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise files, restores the user's settings and closes everything left in the
    ''' exercise folders, returning the first non-Ok state; MyBase.TestComplete is reached only when
    ''' every step succeeds.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim loRet As Client.Plugin.Base.AssignedUnit.ReadyState

            loRet = My.Component.TestComplete.CommonTasks(Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers a cleanup of the destination and
                ' template folders; a failed cleanup state replaces it, otherwise the None state
                ' is returned.
                If loRet.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim loRes As Client.Plugin.Base.AssignedUnit.ReadyState
                    loRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If loRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loRes
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loRet
            End If

            ' Reuses the PreTest edit-mode check so files are not closed while a cell is being
            ' edited.
            loRet = My.Component.PreTest.IsInEditMode(Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loRet
            End If

            ' Closes working file number 1 before CloseOtherFiles, and no state is read from this
            ' call.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            loRet = My.Component.TestComplete.CloseOtherFiles(Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loRet
            End If

            ' Restores the settings captured in PreInit, so it depends on pioUserParameters having
            ' been filled there.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)


            ' A final pass over the destination and template folders, run after the user's
            ' settings are restored.
            loRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If loRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loRet
            End If

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oException As Exception
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_TestComplete_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loWEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private methods"
    ''' <summary>
    ''' Vérifie la couleur des caractères de la cellule.
    ''' </summary>
    ''' <param name="ocell">Cellule a tester.</param>
    ''' <returns>True = La cellule A1 a bien la couleur attendue otherwise, false.</returns>
    Private Function CellA1ColorCorrect(ByVal ocell As Range) As Boolean
        ' Compares each character's font colour with the resource value Var_NumColor and returns
        ' False at the first mismatch; an empty text skips the loop and returns True.
        Dim i As Integer
        Dim HelpRange As Characters = Nothing
        Dim loIndex As XlColorIndex

        TraceHelp.DebutTrace(Me.GetType.ToString, "CellA1ColorCorrect")
        Try

            ' Loops from 1 to the length of the displayed text, reading one character at a time
            ' through Characters(i, 1).
            For i = 1 To ocell.Text.ToString.Length

                HelpRange = ocell.Characters(i, 1)
                ' Characters with an empty Caption are skipped, so they never cause a mismatch.
                If Not HelpRange.Caption = "" Then
                    ' Font.Color is converted to Integer and cast to XlColorIndex only to get its
                    ' ToString form, which is a member name when the value matches a defined
                    ' member and the decimal number otherwise; for example a colour of 255 becomes
                    ' "255".
                    loIndex = CType(CInt(HelpRange.Font.Color), XlColorIndex)

                    ' The string form is compared with the resource text, so Var_NumColor must be
                    ' written in that same form, a member name or decimal digits, to match.
                    If loIndex.ToString <> Resources.GetStringValue("Var_NumColor") Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect", "False")
                        Return False
                    End If
                End If

            Next

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect")
            Throw
        Catch oException As Exception
            Dim loWEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CellA1ColorCorrect de la classe : " & Me.GetType.ToString, oException)
            loWEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4116_CellA1ColorCorrect_Error)
            Trace.TraceError("Error : " & loWEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect")
            Throw loWEx
        Finally
            HelpRange = Nothing
        End Try

        ' Reached only when no character differed from the expected colour.
        TraceHelp.FinTrace(Me.GetType.ToString, "CellA1ColorCorrect", "True")
        Return True
    End Function
#End Region

End Class
