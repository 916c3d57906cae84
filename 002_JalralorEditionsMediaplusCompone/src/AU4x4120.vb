' Grades an Excel exercise in which the learner must put borders on a title row. The class copies
' a template workbook into the learner's folder, opens it, checks that the workbook can be graded,
' and then scores the borders of row 1. The host calls the overrides in lifecycle order: PreInit,
' Init, InitComplete, PreTest, Test, TestComplete. Each override calls the base implementation
' only after its own steps succeed. PreInit keeps the user's Excel settings in pioUserParameters
' so that TestComplete can restore them once the files are closed. Test hands the grading to two
' private checks, style first and colour second, and reports the first one that fails.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.MediaPlus.Components.Office.V2007.Excel

Friend Class AU4x4120
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set by PreInit and read only by TestComplete to restore the user's settings. It stays
    ''' Nothing if PreInit returned early, or failed before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Sub New()
        MyBase.New()

    End Sub


    ' Nom de la fonction:      Guid
    ' Renvoi :                 Guid
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#Region "Proprietes"

    ''' <summary>
    ''' Typed view of the inherited pioPaths field; the getter casts, so whatever is stored there
    ''' must be a Component.Paths. Its default indexer, Paths(Resources), gives the working folder
    ''' that Init copies into, and PreTest and TestComplete look in that same folder again.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each phase and each check tags the exceptions it wraps with its own member here. Every
    ''' method rethrows an existing WindowsApplicationException unchanged, so the innermost number
    ''' survives: a failure inside hasStyleBordersCorrect still carries
    ''' AU4x4120_hasStyleBordersCorrect_Error after passing through Test.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4120_PreInit_Error = 2004938
        AU4x4120_Init_Error = 2004939
        AU4x4120_InitComplete_Error = 2004940
        AU4x4120_PreTest_Error = 2004941
        AU4x4120_Test_Error = 2004942
        AU4x4120_TestComplete_Error = 2004943
        AU4x4120_hasStyleBordersCorrect_Error = 2004944
        AU4x4120_hasColorBordersCorrect_Error = 2004945
    End Enum

#End Region

    ''' <summary>
    ''' Checks that the expected application is running before any setup. On a non-Ok state it
    ''' returns that state at once, so CommonTasks, the settings save and the base PreInit are all
    ''' skipped.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérifier que le bon logiciel est lancé
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Runs after CommonTasks, and its result is the only copy of the settings that
            ' TestComplete later restores.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la " & "classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_PreInit_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objICSEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the template into the working folder, opens the copy in the shared Excel instance and
    ''' prepares the window. Later phases find the workbook again from Paths(Resources) and the
    ''' File_DestinationName_1 name, so those two must stay consistent with what is copied here.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFileInfosMediaplus As Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Client.Plugin.Base.Component.FolderInfos

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing ' Objet nécessaire pour faire référence à un classeur ouvert par VBA.

        Try
            'Copy template in personal folder
            oFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The Open call below rebuilds the full path from this same DestinationFolder, so the
            ' file it opens is the one FileCopy wrote.
            oFoldersInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' FileInfos pairs the template's name with the name the copy gets. Only this one entry
            ' is added to the list handed to FileCopy.
            oFileInfosMediaplus = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfosMediaplus)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            ' Opens the copy rather than the template, so the learner's edits and the later checks
            ' all concern the file in the working folder.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Activate the workbook which VBA will refer to.
            oWorkBook.Activate()

            'Cache les bulles d'infos sous Excel.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            ' ActiveWindow belongs to the workbook activated just above, so it is the copied
            ' workbook's window that is maximized.
            If Not (oWorkBook Is Nothing) Then _
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            'Final task
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.Combine(Me.pioPaths.PersonalFolder, Me.Resources.JalralorExerciseFolder))
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_Init_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objICSEx
        Finally
            ' Runs on success and on failure and only drops the local references; the workbook
            ' itself stays open in Excel for the learner.
            oWorkBook = Nothing
            oFileInfosMediaplus = Nothing
            oFoldersInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active workbook, which after Init is the activated copy, so the prepared state is
    ''' on disk before the learner starts. The Count test keeps ActiveWorkbook from being used when
    ''' Excel has no workbook open.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then _
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_InitComplete_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objICSEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of guards before grading and returns the first state that is not Ok. The order
    ''' therefore decides which message the learner sees, and the base PreTest runs only when every
    ''' guard passes.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Try
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings Excel forward before the edit-mode check and the workbook lookups that
            ' follow.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'récupère le workbook
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, (System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook is given oWorkBook and the full path of the working copy. Every later
            ' guard reads oWorkBook, including its Theme, so this lookup must stay ahead of them.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Looks the workbook up by the copy's file name only, the same name Init used for the
            ' copy.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The two comment checks look at the same cell address, D11, on sheet 1 and then sheet
            ' 2.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D11")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' The theme passed here is read from the workbook found by GetWorkBook.
            oReadyState = My.Component.PreTest.isMedianTheme(Resources, oWorkBook.Theme)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_PreTest_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objICSEx
        Finally
            ' Drops only the local reference on every exit path; the workbook stays open for Test.
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the first sheet of the active workbook. A failed check sets score 0 with that check's
    ''' message and returns None; passing both checks sets score 100 with the well-done message and
    ''' returns Ok. result is replaced on entry, so the caller never sees a score left over from an
    ''' earlier call.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRange_StartCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRange_EndCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim iColumnWidth As Integer = 0

        Dim iFirstRow As Integer = 1
        Dim iFirstColumn As Integer = 1

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The active workbook is taken as it is, not looked up by file name, and this happens
        ' before the Try. If no workbook is open, the Sheets call below throws inside the Try and
        ' is wrapped with the Test error number.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            oWorkSheet = DirectCast(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' CInt throws on text that is not a number, and that exception is wrapped as a Test
            ' error.
            iColumnWidth = CInt(Me.Resources.GetStringValue("Var_TitleColumnWidth"))

            oRange_StartCell = CType(oWorkSheet.Cells(iFirstRow, iFirstColumn), Microsoft.Office.Interop.Excel.Range)
            ' The range covers row 1 from column 1 to column iColumnWidth. With a width of 5 the
            ' end cell is Cells(1, 1 + 5 - 1) = Cells(1, 5), so the range is A1:E1. A width of 1
            ' gives the single cell A1, which hasStyleBordersCorrect handles separately.
            oRange_EndCell = CType(oWorkSheet.Cells(iFirstRow, ((iFirstColumn + iColumnWidth) - 1)), Microsoft.Office.Interop.Excel.Range)
            oRange = oWorkSheet.Range(oRange_StartCell, oRange_EndCell)

            'Tester si le style des bordures est respecté
            If hasStyleBordersCorrect(oRange) = False Then
                ' Style is checked before colour, so a range with a missing line gets message A
                ' even when its colours are also wrong.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_A"))
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)
            End If
            'Tester si la couleur des bordures est respecté
            If hasColorBordersCorrect(oRange) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Me.Resources.GetStringValue("Html_Response_B"))
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None)
            End If

            ' Le exercice est réussi
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_Test_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objICSEx
        Finally
            ' Drops the local references on every exit path, including the early returns after a
            ' failed check.
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: closes the working copy and other files, restores the saved Excel
    ''' settings, and closes what is still open from the exercise folders. Each step that returns a
    ''' state stops the sequence at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state also closes every file in the working and template folders. If
                ' that close fails, its state is returned; otherwise the original None state is
                ' returned. Other non-Ok states return without closing anything.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Fermer le document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            ' CloseWorkingFile above is called without checking any result, so the sequence always
            ' goes on to CloseOtherFiles.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restaure les paramétres utilisateur.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Fermer le fichier original fourni par le menu contextuel
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This last close comes after the settings saved in PreInit have been restored, so the
            ' restore is not skipped when this step fails.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_TestComplete_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objICSEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Checks that the range is drawn as one outlined block. The outer edges must have a line, no
    ''' vertical line may separate the cells inside, and the cell just right of the range may carry
    ''' only the edge it shares with the range. Rules are chosen by column alone, so every row of a
    ''' taller range would follow the same column rules; Test passes a single row.
    ''' </summary>
    Private Function hasStyleBordersCorrect(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim oRange_End As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRange_OffSet As Microsoft.Office.Interop.Excel.Range = Nothing

        Dim iBorderTop As Microsoft.Office.Interop.Excel.XlBordersIndex
        Dim iBorderBottom As Microsoft.Office.Interop.Excel.XlBordersIndex
        Dim iBorderLeft As Microsoft.Office.Interop.Excel.XlBordersIndex
        Dim iBorderRight As Microsoft.Office.Interop.Excel.XlBordersIndex

        iBorderTop = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop
        iBorderBottom = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom
        iBorderLeft = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft
        iBorderRight = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "hasStyleBordersCorrect")

        Try
            ' The last cell by index gives the last column. It picks the right-end rule inside the
            ' loop and locates the neighbouring cell after it.
            oRange_End = CType(oRange.Item(oRange.Count), Microsoft.Office.Interop.Excel.Range)

            If oRange.Count = 1 Then
                oRange_OffSet = CType(oRange.Item(1), Microsoft.Office.Interop.Excel.Range)
                ' Each test here means "this edge has no line". A single cell passes only when all four edges have a line, and it
                ' returns before the neighbouring cell is checked.
                If CInt(oRange_OffSet.Borders(iBorderLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                 CInt(oRange_OffSet.Borders(iBorderRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                 CInt(oRange_OffSet.Borders(iBorderTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                 CInt(oRange_OffSet.Borders(iBorderBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "False, Cas : cellule unique")
                    Return False
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "True, Cas : cellule unique")
                    Return True
                End If
            End If

            ' Worked example for A1:E1: A1 needs left, top and bottom lines and no right line. B1
            ' to D1 need top and bottom lines and neither side line. E1 needs right, top and
            ' bottom lines and no left line. The first cell that breaks its rule returns False.
            For Each cell As Microsoft.Office.Interop.Excel.Range In oRange

                ' The first-column test comes first, so in a one-column range that reaches this
                ' loop every cell takes the first-cell rule.
                If cell.Column = CType(oRange.Item(1), Microsoft.Office.Interop.Excel.Range).Column Then

                    If (CInt(cell.Borders(iBorderLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                        Not ((CInt(cell.Borders(iBorderRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone)) Or _
                        CInt(cell.Borders(iBorderTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                        CInt(cell.Borders(iBorderBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "False, Cas : plage de cellules")
                        Return False
                    Else
                        Continue For
                    End If

                ElseIf cell.Column = oRange_End.Column Then
                    ' Mirror image of the first-cell rule: the block's right edge must be drawn
                    ' here, and a left line would split the block.
                    If (Not (CInt(cell.Borders(iBorderLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
                        (CInt(cell.Borders(iBorderRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
                        CInt(cell.Borders(iBorderTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                        CInt(cell.Borders(iBorderBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "False, Test de la dernière celllule de la plage")
                        Return False
                    Else
                        Continue For
                    End If
                Else
                    ' Inner cells have no Else branch; a passing cell simply falls through to
                    ' Next.
                    If (Not (CInt(cell.Borders(iBorderLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
                        Not (CInt(cell.Borders(iBorderRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
                        CInt(cell.Borders(iBorderTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                        CInt(cell.Borders(iBorderBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "False, Test des cellules internes")
                        Return False
                    End If
                End If
            Next

            ' The cell just after the range, F1 for A1:E1, must show a line on its left edge, the
            ' one it shares with the range's right end, and none on its other three edges. This
            ' rejects a border that runs on past the range.
            oRange_OffSet = oRange_End.Offset(0, 1)
            If (CInt(oRange_OffSet.Borders(iBorderLeft).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or _
                Not (CInt(oRange_OffSet.Borders(iBorderRight).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
                Not (CInt(oRange_OffSet.Borders(iBorderTop).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone) Or _
                Not (CInt(oRange_OffSet.Borders(iBorderBottom).LineStyle) = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone)) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "False, Test de la première cellule qui suit la plage")
                Return False
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasStyleBordersCorrect de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_hasStyleBordersCorrect_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "")
            Throw objICSEx

        Finally
            ' Runs on every path, including the single-cell returns and the exception paths.
            oRange_End = Nothing
            oRange_OffSet = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasStyleBordersCorrect", "True")
        Return True
    End Function

    ''' <summary>
    ''' Compares the colour of the range's four outer edges with the Var_NumColor resource text. The
    ''' edges are read on the whole range, not cell by cell, and any edge that differs fails the
    ''' check. It is reached only after the style check has passed.
    ''' </summary>
    Private Function hasColorBordersCorrect(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim iBorderTop As Microsoft.Office.Interop.Excel.XlBordersIndex
        Dim iBorderBottom As Microsoft.Office.Interop.Excel.XlBordersIndex
        Dim iBorderLeft As Microsoft.Office.Interop.Excel.XlBordersIndex
        Dim iBorderRight As Microsoft.Office.Interop.Excel.XlBordersIndex

        iBorderTop = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop
        iBorderBottom = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom
        iBorderLeft = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft
        iBorderRight = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight

        ' Color comes back as a number and is cast to XlColorIndex only so it can be turned into
        ' text. For a value that is not a member of that enum, ToString gives its digits, so a
        ' colour value of 255 becomes "255" and the resource must hold that exact text. These
        ' reads come before DebutTrace and the Try, so an exception here is wrapped by Test with
        ' the Test error number.
        Dim iBorderLeftColor As Microsoft.Office.Interop.Excel.XlColorIndex = CType(oRange.Borders(iBorderLeft).Color, Microsoft.Office.Interop.Excel.XlColorIndex)
        Dim iBorderTopColor As Microsoft.Office.Interop.Excel.XlColorIndex = CType(oRange.Borders(iBorderTop).Color, Microsoft.Office.Interop.Excel.XlColorIndex)
        Dim iBorderBottomColor As Microsoft.Office.Interop.Excel.XlColorIndex = CType(oRange.Borders(iBorderBottom).Color, Microsoft.Office.Interop.Excel.XlColorIndex)
        Dim iBorderRightColor As Microsoft.Office.Interop.Excel.XlColorIndex = CType(oRange.Borders(iBorderRight).Color, Microsoft.Office.Interop.Excel.XlColorIndex)

        Dim sBorderColorToTest As String = Me.Resources.GetStringValue("Var_NumColor")

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "hasColorBordersCorrect")
        Try
            ' Plain string equality: the resource text must match the digits exactly, with no
            ' spaces or other formatting.
            If iBorderLeftColor.ToString <> sBorderColorToTest _
             Or iBorderTopColor.ToString <> sBorderColorToTest _
             Or iBorderBottomColor.ToString <> sBorderColorToTest _
            Or iBorderRightColor.ToString <> sBorderColorToTest Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasColorBordersCorrect", "False")
                Return False
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasColorBordersCorrect")
            Throw
        Catch ex As Exception
            Dim objICSEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasColorBordersCorrect de la classe : " & Me.GetType.ToString(), ex)
            objICSEx.ErrorNumber = AU4x4120.enuExceptionNumber.AU4x4120_hasColorBordersCorrect_Error
            Trace.TraceError("Error : " & objICSEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasColorBordersCorrect")
            Throw objICSEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "hasColorBordersCorrect", "True")
        Return True
    End Function


End Class
