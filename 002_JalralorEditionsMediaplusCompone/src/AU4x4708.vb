' Runs one Excel exercise, in which the learner consolidates data onto a sheet, through the base
' manager's lifecycle PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' the application and stores the user parameters in pioUserParameters, and TestComplete restores
' them before closing files. Init copies the exercise workbook into the destination folder and
' opens the copy maximized. PreTest runs a chain of checks and stops at the first state that is
' not Ok. Test grades the sixth sheet's consolidation settings as 0 or 100. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with that phase's error
' number from the enum.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component

''' <summary>
''' The phases share the copied workbook and pioUserParameters, so they rely on being called in
''' lifecycle order on one instance.
''' </summary>
Friend Class AU4x4708
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Attributes "
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returns early or throws before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per lifecycle phase, running from 2005575 to
    ''' 2005580 in phase order.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4708_PreInit_Error = 2005575
        AU4x4708_Init_Error = 2005576
        AU4x4708_InitComplete_Error = 2005577
        AU4x4708_PreTest_Error = 2005578
        AU4x4708_Test_Error = 2005579
        AU4x4708_TestComplete_Error = 2005580
    End Enum
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim k As New System.Guid
            Return k
        End Get
    End Property

#Region " Paths "

    ''' <summary>
    ''' Reads and writes the base field pioPaths directly. Shadows hides the base member by name
    ''' only, so code holding a base-typed reference still reaches the base property.
    ''' Me.Paths(Me.Resources) gives the destination folder that Init and PreTest both use.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        'Remplace la propriété Paths de AssignedUnit.Manager
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns the validation state at once when the application is not valid, skipping
    ''' CommonTasks, the parameter save and MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim loRes As ReadyState

            loRes = My.Component.PreInit.IsValidApplication(Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loRes
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Must run before the exercise changes anything, because TestComplete later restores
            ' exactly this snapshot.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with the
            ' PreInit number, logged, then thrown.
            Dim lo_Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lo_Ex2.ErrorNumber = enuExceptionNumber.AU4x4708_PreInit_Error
            Trace.TraceError("Error : " & lo_Ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lo_Ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies one source file to the destination folder, opens that copy in Excel, then runs the
    ''' shared final tasks before MyBase.Init.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim lioFoldersInfos As FolderInfos
        Dim lioFileInfos As FileInfos
        Dim loWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            lioFoldersInfos = New FolderInfos
            lioFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            lioFoldersInfos.DestinationFolder = Me.Paths(Me.Resources)

            'First Resource
            lioFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            lioFoldersInfos.FileInfosList.Add(lioFileInfos)

            ' The copy has to exist before Open, because Open reads the copied file in the
            ' destination folder, not the source.
            FileSystem.FileCopy(lioFoldersInfos)

            ' Combine joins folder and name, and GetFullPath normalizes the result. For example,
            ' C:\Work\..\Ex with a.xlsx becomes C:\Ex\a.xlsx.
            loWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(lioFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            loWorkbook.Activate()
            ' This is an application-wide Excel setting, so it applies to every open workbook, not
            ' only the copy.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator
            If loWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' The exercise folder passed here is JalralorExerciseFolder resolved under the
            ' personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lo_Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lo_Ex2.ErrorNumber = enuExceptionNumber.AU4x4708_Init_Error
            Trace.TraceError("Error : " & lo_Ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lo_Ex2

        Finally
            ' Only the .NET references are dropped here, on every exit path. The workbook itself
            ' stays open in Excel for the exercise.
            loWorkbook = Nothing
            lioFileInfos = Nothing
            lioFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves the active workbook once initialization is done. The Count test skips the save when no
    ''' workbook is open, where ActiveWorkbook would be Nothing.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Sauvegarde du document
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lo_Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lo_Ex2.ErrorNumber = enuExceptionNumber.AU4x4708_InitComplete_Error
            Trace.TraceError("Error : " & lo_Ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lo_Ex2
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Each check returns a ReadyState. The first one that is not Ok is returned at once, so later
    ''' checks and MyBase.PreTest run only when all earlier ones pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        ' Starts as Nothing and is handed to GetWorkBook before any check that takes a workbook.
        Dim loWorkbook As Workbook = Nothing    ' objet Workbook - classeur courant

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim loRes As ReadyState

            loRes = My.Component.PreTest.CommonTasks(Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            ' Brings Excel forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            loRes = My.Component.PreTest.IsInEditMode(Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            ' Looks for the same destination path that Init opened.
            loRes = My.Component.PreTest.GetWorkBook(Resources, loWorkbook, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsWorkBookActive(Me.Resources, loWorkbook)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsSheetNumberOK(Me.Resources, loWorkbook)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsSheetsNameOK(Me.Resources, loWorkbook, 0)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If


            ' Each IsCommentOK call checks one sheet by index at one cell address: sheets 1 to 5
            ' at D8, K84, G21, D7 and D7. Another check would follow the same early-return
            ' pattern.
            loRes = My.Component.PreTest.IsCommentOK(Me.Resources, loWorkbook, 1, "D8")
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsCommentOK(Me.Resources, loWorkbook, 2, "K84")
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsCommentOK(Me.Resources, loWorkbook, 3, "G21")
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

            loRes = My.Component.PreTest.IsCommentOK(Me.Resources, loWorkbook, 4, "D7")
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If


            loRes = My.Component.PreTest.IsCommentOK(Me.Resources, loWorkbook, 5, "D7")
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loRes
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lo_Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lo_Ex2.ErrorNumber = enuExceptionNumber.AU4x4708_PreTest_Error
            Trace.TraceError("Error : " & lo_Ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lo_Ex2
        Finally
            loWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the consolidation on the active workbook's sixth sheet. Each verdict returns
    ''' ReadyState Ok, and the grade is carried in result: Score 0 with message key B, C, D or E, or
    ''' Score 100 with the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim loWorkbook As Workbook = Nothing    ' objet Workbook - classeur courant
        Dim loWorkSheet As Worksheet = Nothing      ' objet WorkSheet - feuille courante
        Dim loObj As Object = Nothing
        Dim loArray As Array = Nothing
        Dim i As Integer

        ' A new Result replaces whatever the caller passed in, so no earlier score can leak
        ' through.
        result = New Result

        ' These lines run before the Try, so exceptions here propagate as they are, without the
        ' Test error number.
        loWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        loWorkSheet = loWorkbook.Sheets(6)

        loWorkSheet.Activate()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Nothing means no consolidation has been set up on the sheet, which is answered with
            ' message B.
            loObj = loWorkSheet.ConsolidationSources
            If loObj Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf TypeOf loObj Is Array Then
                loArray = CType(loObj, Array)

                ' The first source, read at index 1, must equal either of the two expected
                ' sources, so the learner may add them in either order. And evaluates both
                ' comparisons. For example, a source equal to Var_ConsoSource2 makes the second
                ' comparison False, so the check passes.
                If loArray.GetValue(1).ToString <> Me.Resources.GetStringValue("Var_ConsoSource1") And loArray.GetValue(1).ToString <> Me.Resources.GetStringValue("Var_ConsoSource2") Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' With at least two entries, the entry at index 2 is checked the same way. With
                ' fewer, the sources are incomplete and message B is returned.
                If loArray.Length >= 2 Then
                    If loArray.GetValue(2).ToString <> Me.Resources.GetStringValue("Var_ConsoSource1") And loArray.GetValue(2).ToString <> Me.Resources.GetStringValue("Var_ConsoSource2") Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If

                    ' The consolidation must use Sum. Any other function gets message D.
                    If loWorkSheet.ConsolidationFunction <> XlConsolidationFunction.xlSum Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If

                    ' All three option flags at indexes 1 to 3 must be True. A single False, or
                    ' options that do not come back as an array, gives message E.
                    If TypeOf loWorkSheet.ConsolidationOptions Is Array Then
                        loArray = CType(loWorkSheet.ConsolidationOptions, Array)
                        For i = 1 To 3
                            If Convert.ToBoolean(loArray.GetValue(i)) = False Then
                                result.Score = 0
                                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                                Return New ReadyState(ReadyState.EnuReadyState.Ok)
                            End If
                        Next
                    Else
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If

                Else
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If
            ' Reached only after every applicable check has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lo_Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lo_Ex2.ErrorNumber = enuExceptionNumber.AU4x4708_Test_Error
            Trace.TraceError("Error : " & lo_Ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lo_Ex2
        Finally
            ' Drops the COM references on every exit path, including early returns.
            loWorkbook = Nothing
            loWorkSheet = Nothing
            loObj = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the shared cleanup, checks edit mode, closes the exercise files, restores the user
    ''' parameters and sweeps the Jalralor folders, stopping at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim loRes As ReadyState

            loRes = My.Component.TestComplete.CommonTasks(Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers the folder sweep. A failed sweep's state replaces
                ' the CommonTasks state, and otherwise the CommonTasks state is returned.
                If loRes.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim loRes2 As ReadyState
                    loRes2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If loRes2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return loRes2
                    End If
                End If
                Return loRes
            End If


            loRes = My.Component.PreTest.IsInEditMode(Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loRes
            End If

            ' The return value of CloseWorkingFile is not checked, so the method goes on to
            ' CloseOtherFiles either way.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            loRes = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loRes
            End If

            ' Runs after the exercise files are closed and before the final sweep of the
            ' Jalralor folders.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Sweeps both the destination folder and the template folder.
            loRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If loRes.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loRes
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lo_Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lo_Ex2.ErrorNumber = enuExceptionNumber.AU4x4708_TestComplete_Error
            Trace.TraceError("Error : " & lo_Ex2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lo_Ex2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' MyBase.TestComplete runs only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
