' Grades one Excel exercise across a fixed sequence of lifecycle phases. PreInit saves the user's
' application settings into pioUserParameters, and TestComplete restores them. Init copies the
' exercise workbook to a working folder and opens it, and InitComplete then names A2:E2 of its
' first sheet and saves it. PreTest runs a chain of gate checks and returns the first state that
' is not Ok. Test then grades cell A2 and the JALRALOR name into the result, and TestComplete
' closes files and undoes the setup. Every phase rethrows a WindowsApplicationException unchanged
' and wraps any other exception with that phase's own error number.
Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU4x4107
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "MEMBERS"

''' <summary>
''' One error number per phase, each set on the WindowsApplicationException built in that phase's
''' generic Catch. Adding a phase needs a new member here so its failures can be told apart from the
''' others.
''' </summary>
Friend Enum enuExceptionNumber
    AU4x4107_PreInit_Error = 2004844
    AU4x4107_Init_Error = 2004845
    AU4x4107_InitComplete_Error = 2004846
    AU4x4107_PreTest_Error = 2004847
    AU4x4107_Test_Error = 2004848
    AU4x4107_TestComplete_Error = 2004849
End Enum


#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Filled only by PreInit and handed back to RestoreParamUser in TestComplete. If PreInit
    ''' returns early, or if TestComplete is reached without PreInit having run, it is still
    ''' Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
    Get
        Return New System.Guid
    End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so that callers here get the component-specific type. The getter and
    ''' setter both work on the inherited pioPaths field, so the base class and this class share one
    ''' value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds another type. Inside a
            ' phase, that exception is caught and wrapped with the phase's error number.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "METHODES"



#End Region

#Region "OVERLOAD FUNCTIONS"

    ''' <summary>
    ''' Checks the application first and returns its non-Ok state without doing any setup. Only when
    ''' that check is Ok does it run the common tasks, save the user settings, and defer to the base
    ''' PreInit for the final state.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' An early return here skips SaveParamUser, so pioUserParameters is not assigned on
            ' this path.
            Dim rvValidateApp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rvValidateApp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rvValidateApp
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Saves the current settings before Init changes the display. For example, Init hides
            ' the comment indicators, and TestComplete later restores these saved values.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Only exceptions that are not already WindowsApplicationException reach this wrap.
            ' Errors from the helper calls that are already numbered keep their own number.
            Dim Err As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            Err.ErrorNumber = CType(enuExceptionNumber.AU4x4107_PreInit_Error, Integer)
            Trace.TraceError("Error : " + Err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (Err)
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The phase result comes from the base class only after every local step has succeeded.
        ' Each exit path calls FinTrace to pair with the DebutTrace at entry.
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Copies the source workbook into the working folder and opens the copy, not the original.
    ''' PreTest later rebuilds the same path from Paths.Item(Resources) and File_DestinationName_1,
    ''' so both places must use the same folder and resource key.
    ''' </summary>
    Public Overloads Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim xWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' The source folder and destination folder live on FolderInfos, and each FileInfos
            ' pairs a source file name with a destination file name. FileCopy copies every entry
            ' in FileInfosList.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.Item(Resources)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie du fichier Excel dans Mes Documents
            FileSystem.FileCopy(oFolderInfos)

            ' GetFullPath normalises the combined folder and file name before Open. Activate makes
            ' this copy the ActiveWorkbook, which InitComplete and Test both rely on.
            xWB = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            xWB.Activate()

            'On affiche pas les commentaires dans la feuille
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator


            If Not xWB Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' FinalTasks receives the source path and the full path of the exercise folder under
            ' the personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            Err.ErrorNumber = CType(enuExceptionNumber.AU4x4107_Init_Error, Integer)
            Trace.TraceError("Error : " + Err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (Err)
        Finally
            ' Clearing the locals only drops this method's references. No Close is called, so the
            ' workbook stays open for the user.
            xWB = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Defines the JALRALOR name on sheet 1 of the active workbook, which is expected to be the
    ''' copy opened and activated by Init. The workbook is then saved so that the name is stored in
    ''' the file.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim xWS As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim xRg As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' With no workbook open, the name is not added and nothing is saved, but the phase
            ' still returns the base InitComplete state.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                xWS = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
                xRg = xWS.Range("A2:E2")
                ' The third argument (False) adds JALRALOR as a hidden name over A2:E2. Test
                ' later requires any JALRALOR name to still refer to $A$2:$E$2 of the graded
                ' sheet.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", xRg, False)
                'sauvegarde
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            Err.ErrorNumber = CType(enuExceptionNumber.AU4x4107_InitComplete_Error, Integer)
            Trace.TraceError("Error : " + Err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (Err)
        Finally
            xWS = Nothing
            xRg = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the gate checks in a fixed order and stops at the first one that is not Ok. Later
    ''' checks depend on earlier ones, for example on the application being activated and the
    ''' workbook being found.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rvReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim xWB As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            rvReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If

            ' Activates the application before the edit-mode check and the workbook checks that
            ' follow.
            My.Component.ApplicationManager.Activate()

            rvReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If

            ' xWB starts as Nothing and is passed along with the expected full path of the working
            ' copy. The later sheet, name and comment checks all receive this same variable.
            rvReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, xWB, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If

            rvReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If

            rvReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, xWB)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If



            ' test nombre de feuille
            rvReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, xWB)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If
            ' test nom des feuilles
            rvReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, xWB, 0)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If
            ' test commentaires présents
            rvReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, xWB, 1, "D11")
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If
            ' The same comment check runs a second time with 2 instead of 1, again on cell D11.
            rvReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, xWB, 2, "D11")
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rvReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            Err.ErrorNumber = CType(enuExceptionNumber.AU4x4107_PreTest_Error, Integer)
            Trace.TraceError("Error : " + Err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (Err)
        Finally
            xWB = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' This line is reached only if every gate returned Ok, so the final state comes from the
        ' base PreTest.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades cell A2 and the JALRALOR name. A failed check sets Score to 0 and a message but still
    ''' returns Ok, because Ok means grading ran. The grade itself is in result.Score. Checks run in
    ''' order and the first failure wins. For example, a cell that is both reformatted and filled in
    ''' gets Html_Response_A, because the formatting checks come before the empty-text check.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim xWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xWS As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim xRg As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim xBS As Microsoft.Office.Interop.Excel.Borders = Nothing
        Dim xN As Microsoft.Office.Interop.Excel.Name = Nothing
        ' result is replaced on entry, so the caller always gets a new Result even when an
        ' exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This line runs before the Try block and before DebutTrace, so an exception here
        ' propagates unwrapped and without trace output.
        xWB = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Sheet 1 is the sheet InitComplete named in its Names.Add call.
            xWS = CType(xWB.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' A2 must keep the formatting it was given when the exercise was set up. The Nothing
            ' guard that follows keeps NumberFormat.ToString from being called on Nothing.
            xRg = xWS.Range("A2")

            'TEST 1
            'modification de la cellule interdite
            'cellule A2
            If xRg.NumberFormat Is Nothing Then
                ' Test 1 failures all return Html_Response_A with a score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' This uses And/Or, not AndAlso/OrElse, so every operand is evaluated. Either of
            ' two resource number formats is accepted. WrapText must not be True.
            If (xRg.NumberFormat.ToString <> Resources.GetStringValue("Var_FormatA2") And xRg.NumberFormat.ToString <> Resources.GetStringValue("Var1_FormatA2")) Or
                CInt(xRg.HorizontalAlignment) <> Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral Or
                CInt(xRg.VerticalAlignment) <> Microsoft.Office.Interop.Excel.XlVAlign.xlVAlignBottom Or
                xRg.WrapText.Equals(True) Or
                CInt(xRg.Orientation) <> Microsoft.Office.Interop.Excel.XlOrientation.xlHorizontal Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Police
            If (xRg.Font.FontStyle.ToString <> Resources.GetStringValue("Var_FontStyleA2") And xRg.Font.FontStyle.ToString <> Resources.GetStringValue("Var1_FontStyleA2")) Then
                ' Either of two resource font-style strings is accepted. The check fails only when
                ' FontStyle matches neither of them.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'bordures
            xBS = xRg.Borders
            ' All four edges must have LineStyle xlLineStyleNone. A border on any side
            ' fails.
            If Convert.ToInt32(xBS.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or Convert.ToInt32(xBS.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone _
             Or Convert.ToInt32(xBS.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Or Convert.ToInt32(xBS.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle) <> Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone Then


                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' No fill colour, no pattern and no pattern colour. The cell must also still be
            ' Locked and must not be FormulaHidden.
            If Convert.ToInt32(xRg.Interior.ColorIndex) <> Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Or
                Convert.ToInt32(xRg.Interior.Pattern) <> Microsoft.Office.Interop.Excel.Constants.xlNone Or
                Convert.ToInt32(xRg.Interior.PatternColorIndex) <> Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Or
                xRg.Locked.Equals(False) Or
                 xRg.FormulaHidden.Equals(True) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TEST 2
            If xRg.Text.ToString <> "" Then
                ' Test 2 uses the displayed Text, so any visible content in A2 fails with
                ' Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'TEST 3 
            'la zone A2:E2 est appelée JALRALOR
            For i As Integer = 1 To xWB.Names.Count
                ' Names is a 1-based collection, so the loop runs from 1 to Count. If no name is
                ' called JALRALOR, or the workbook has no names at all, test 3 adds no failure.
                xN = xWB.Names.Item(i)
                If xN.Name.ToString = "JALRALOR" Then

                    ' The comparison ignores case. For example, with a sheet resource of Sheet1,
                    ' both =Sheet1!$A$2:$E$2 and =SHEET1!$a$2:$e$2 pass. =Sheet1!$A$2:$F$2 fails.
                    If xN.RefersTo.ToString.ToLower <> ("=" & Resources.GetStringValue("Name_Sheet_1") & "!$A$2:$E$2").ToLower Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                End If
            Next
            ' Score 100 is reached only when no earlier check has returned.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Failures that are not WindowsApplicationException, such as a CInt or Convert.ToInt32
            ' on an unexpected property value, are wrapped here with the Test error number.
            Dim Err As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            Err.ErrorNumber = CType(enuExceptionNumber.AU4x4107_Test_Error, Integer)
            Trace.TraceError("Error : " + Err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (Err)

        Finally
            ' These are only local references being cleared. The workbook is still open when
            ' TestComplete runs.
            xWB = Nothing
            xWS = Nothing
            xRg = Nothing
            xBS = Nothing
            xN = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the exercise setup in order: it closes the working file, closes other files, restores
    ''' the saved user settings, and then closes files in the exercise folders. Any state that is
    ''' not Ok stops the sequence early and is returned.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rvReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state still triggers the folder cleanup before returning. If the
                ' cleanup itself is not Ok, its state is returned instead of the original one. Any
                ' other non-Ok state from CommonTasks returns with no cleanup.
                If rvReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim nwState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Me.Resources)
                    If nwState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return nwState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rvReadyState
            End If

            ' This reuses the PreTest edit-mode check, so files are not closed while the
            ' application is in edit mode.
            rvReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rvReadyState
            End If

            'ferme le fichier de travail 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' The state returned by CloseWorkingFile just above is not checked. CloseOtherFiles is
            ' the first close whose state can stop the phase.
            rvReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rvReadyState
            End If

            ' Hands back the settings that PreInit saved. This runs after the working files are
            ' closed and before the folder cleanup.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, pioUserParameters)

            rvReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Me.Resources)
            If rvReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rvReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            Err.ErrorNumber = CType(enuExceptionNumber.AU4x4107_TestComplete_Error, Integer)
            Trace.TraceError("Error : " + Err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (Err)
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete supplies the final state only when every step above returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
