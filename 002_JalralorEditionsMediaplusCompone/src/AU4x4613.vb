' Grades an Excel pivot-table exercise as a plugin unit whose overridden stages prepare, check,
' score and tear down a working workbook. PreInit checks component versions and saves the user's
' Excel parameters into pioUserParameters, which TestComplete later hands back to
' RestoreParamUser. Init copies the source file into the destination folder given by
' Paths(Resources), opens that copy and adjusts the Excel display. PreTest locates the workbook
' again through the same destination path and runs a chain of state checks, and Test scores the
' row layout of the first pivot table on the second sheet of the active workbook. Each stage
' reports failures through a ReadyState or a WindowsApplicationException carrying a number from
' enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports XL = Microsoft.Office.Interop.Excel

''' <summary>
''' Every stage follows one pattern: open a trace with DebutTrace, return the first non-Ok
''' ReadyState from a helper, rethrow WindowsApplicationException unchanged, wrap any other
''' exception, and close the trace with FinTrace on each exit path.
''' </summary>
Friend Class AU4x4613
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and read by TestComplete for RestoreParamUser, so it
    ''' holds the user's settings for the whole exercise; if PreInit returns early on a version
    ''' check, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' The value is built on every read rather than kept in a field.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class sees the inherited pioPaths field as the Excel-specific
    ''' Paths type; a caller holding a base-typed reference reaches the base property, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            ' Stores into the inherited field, so the base class and this typed view always share
            ' one Paths object.
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Validates the application first and stops before any side effect when that fails; only on
    ''' success does it run the common tasks and capture user parameters, then it defers to the base
    ''' PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Vérification des Versions des composants
            Dim v_ReadynessComposant As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok validation state is returned as is, skipping CommonTasks and SaveParamUser.
            If v_ReadynessComposant.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return v_ReadynessComposant
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the component's own type pass through with Throw, which keeps
            ' their stack and error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit error number,
            ' logged through Trace, and thrown so callers only ever see
            ' WindowsApplicationException.
            Dim va_Ex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            va_Ex.ErrorNumber = enuExceptionNumber.AU4x4613_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & va_Ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw va_Ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Prepares the working copy: copies the source file, opens the copy in the Excel instance held
    ''' by ApplicationManager, makes it active and shapes the display before FinalTasks runs.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim va_FileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim va_FolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pvt_wb As XL.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            va_FolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            va_FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from the indexed Paths(Resources); PreTest builds its
            ' workbook path from the same expression, so both must resolve to the same folder.
            va_FolderInfos.DestinationFolder = Me.Paths(Resources)

            ' The source and destination file names are resource strings; File_DestinationName_1
            ' is reused by Init, PreTest and the hidden-workbook check, so renaming it in
            ' resources changes all of them together.
            va_FileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            va_FolderInfos.FileInfosList.Add(va_FileInfos)

            ' The copy must finish before the Open below, which opens the file at its destination
            ' and not the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(va_FolderInfos)
            ' GetFullPath turns the combined folder and file name into an absolute path for
            ' Workbooks.Open.
            pvt_wb = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(va_FolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            pvt_wb.Activate()

            ' Hides the red comment markers application-wide; PreTest later checks comments at K79
            ' and K13.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XL.XlCommentDisplayMode.xlNoIndicator

            ' After Activate the opened workbook owns ActiveWindow, so maximizing ActiveWindow
            ' targets that workbook's window.
            If Not pvt_wb Is Nothing Then
                ' Maximise la fenetre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the absolute exercise folder under the
            ' user's personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim va_Ex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            va_Ex.ErrorNumber = enuExceptionNumber.AU4x4613_Init_Error
            Diagnostics.Trace.TraceError("Error : " & va_Ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw va_Ex
        Finally
            ' The Finally block drops the local references on every exit path, including the
            ' rethrows.
            pvt_wb = Nothing
            va_FileInfos = Nothing
            va_FolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Saves the active workbook so the file on disk matches the display changes Init made before
    ''' any test stage reads it.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The Count guard keeps ActiveWorkbook from being read when no workbook is open.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim va_Ex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            va_Ex.ErrorNumber = enuExceptionNumber.AU4x4613_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & va_Ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw va_Ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Verifies the working environment before grading and returns the first failing check's state;
    ''' the checks run in a fixed order because later ones use the workbook that GetWorkBook
    ''' supplies.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim va_Readyness As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pvt_wb As XL.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' Traitements du prétest
        Try
            ' Common pre-test tasks run before Excel is activated; a non-Ok state here skips every
            ' workbook check.
            va_Readyness = My.Component.PreTest.CommonTasks(Me.Resources)
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If
            ' Activation de l'application Office
            My.Component.ApplicationManager.Activate()

            ' Edit mode is checked before any workbook lookup.
            va_Readyness = My.Component.PreTest.IsInEditMode(Me.Resources)
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' pvt_wb starts as Nothing and the checks below read it, so this call is where it
            ' obtains the workbook found at the same destination path Init opened.
            va_Readyness = My.Component.PreTest.GetWorkBook(Me.Resources, pvt_wb, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' This check takes the destination file name rather than the workbook object.
            va_Readyness = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' Vérifie si le classeur et actif
            va_Readyness = My.Component.PreTest.IsWorkBookActive(Me.Resources, pvt_wb)
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' Vérifie si le nombre de feuille ne change pas
            va_Readyness = My.Component.PreTest.IsSheetNumberOK(Me.Resources, pvt_wb)
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' Vérifie si les noms des feuilles ne changent pas
            va_Readyness = My.Component.PreTest.IsSheetsNameOK(Me.Resources, pvt_wb, 0)
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' Vérifie si la feuille active est la bonne
            va_Readyness = My.Component.PreTest.IsSheetActive(Me.Resources, pvt_wb.Sheets(2))
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            ' The two IsCommentOK calls pass a sheet index and a cell address: K79 for index 1 and
            ' K13 for index 2; both must pass before the pivot-table count check on the second
            ' sheet.
            va_Readyness = My.Component.PreTest.IsCommentOK(Me.Resources, pvt_wb, 1, "K79")
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            va_Readyness = My.Component.PreTest.IsCommentOK(Me.Resources, pvt_wb, 2, "K13")
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If

            'Verifie si le tableau croisé dynamique a été supprimé
            va_Readyness = My.Component.PreTest.IsPivotTableNumberOK(Me.Resources, pvt_wb.Sheets(2))
            If Not va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return va_Readyness
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim va_Ex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            va_Ex.ErrorNumber = enuExceptionNumber.AU4x4613_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & va_Ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw va_Ex
        Finally
            ' Clears the workbook reference on every exit, including the early returns above.
            pvt_wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the exercise into result: the score and message come from the pivot table's default
    ''' row layout, while the returned ReadyState is Ok in all three graded outcomes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pvt_wb As XL.Workbook = Nothing
        Dim pvt_wszone As XL.Worksheet = Nothing
        Dim pvt_PivotTables As XL.PivotTables = Nothing
        Dim pvt_PivotTable As XL.PivotTable = Nothing
        ' result is replaced before any lookup, so the caller's object is never reused.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' These lookups run before the Try and before DebutTrace, so a failure here propagates
        ' unwrapped and without a trace entry; Sheets(2) and Item(1) are 1-based Excel indexes,
        ' meaning the second sheet and its first pivot table.
        pvt_wb = My.Component.ApplicationManager.Application.ActiveWorkbook
        pvt_wszone = pvt_wb.Sheets(2)
        ' Passing Missing.Value asks Excel for the whole PivotTables collection instead of one
        ' table.
        pvt_PivotTables = pvt_wszone.PivotTables(Reflection.Missing.Value)
        pvt_PivotTable = pvt_PivotTables.Item(1)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Compact layout scores 0 with Html_Response_A; any layout that is neither compact nor
        ' tabular, such as xlOutlineRow, scores 0 with Html_Response_B; only xlTabularRow reaches
        ' the else branch. The two early returns still run the Finally below.
        Try
            ' 1 - colonne
            If (pvt_PivotTable.LayoutRowDefault = XL.XlLayoutRowType.xlCompactRow) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                ' 2 - ligne
            ElseIf (pvt_PivotTable.LayoutRowDefault <> XL.XlLayoutRowType.xlTabularRow) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
                ' 3 - bon
            Else
                ' Only this branch falls through to the trace with Ok and the final return.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim va_Ex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            va_Ex.ErrorNumber = enuExceptionNumber.AU4x4613_Test_Error
            Diagnostics.Trace.TraceError("Error : " & va_Ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw va_Ex
        Finally
            pvt_wb = Nothing
            pvt_wszone = Nothing
            pvt_PivotTables = Nothing
            pvt_PivotTable = Nothing
        End Try
        ' The early-return branches write their response key to the trace instead of Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears down the exercise: common tasks, edit-mode check, closing the working and other files,
    ''' restoring user parameters and closing files in the exercise folders; the first non-Ok state
    ''' stops the sequence.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim va_Readyness As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Common tasks run before edit mode is checked, unlike PreTest where edit mode follows
            ' Excel activation.
            va_Readyness = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Any non-Ok state ends the method here; the nested comparison is against the None
            ' value, and only that value runs the folder cleanup before returning.
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a CriticalError triggers the cleanup of workbooks in the JALRALOR
                ' folders before returning. Other non-Ready states return with the workbooks
                ' still open. If the cleanup itself fails, its result is returned instead of
                ' the CriticalError.
                If va_Readyness.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermeture des classeurs ouverts dans les dossiers JALRALOR
                    Dim va_Ready As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If va_Ready.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return va_Ready
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return va_Readyness
            End If
            ' Reuses the PreTest edit-mode check, since files cannot be closed while Excel is
            ' editing a cell.
            va_Readyness = My.Component.PreTest.IsInEditMode(Me.Resources)
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return va_Readyness
            End If

            ' The state returned by CloseWorkingFile is not checked, so the sequence continues
            ' whatever it reports.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'On ferme les autres classeurs
            va_Readyness = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return va_Readyness
            End If
            ' Restores what PreInit saved; it runs after the workbooks are closed and before the
            ' final folder cleanup.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Fermeture des classeurs ouverts dans les dossiers JALRALOR
            va_Readyness = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The cleanup result decides the outcome only when it is not Ok; otherwise the base
            ' TestComplete supplies the return value.
            If va_Readyness.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return va_Readyness
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim va_Ex As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            va_Ex.ErrorNumber = enuExceptionNumber.AU4x4613_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & va_Ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw va_Ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Only the first member has an explicit value; each later one is one more than the member
    ''' before it, so Init is 2005509, InitComplete 2005510, PreTest 2005511, Test 2005512 and
    ''' TestComplete 2005513.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4613_PreInit_Error = 2005508
        AU4x4613_Init_Error
        AU4x4613_InitComplete_Error
        AU4x4613_PreTest_Error
        AU4x4613_Test_Error
        AU4x4613_TestComplete_Error
    End Enum

End Class
