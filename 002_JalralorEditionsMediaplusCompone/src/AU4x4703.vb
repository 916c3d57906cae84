Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Classe Excel 2007 used to check the unit : 4x4703
''' </summary>
''' <remarks></remarks>

Friend Class AU4x4703
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declarations"
    ''' <summary>
    ''' Enumeration of exception
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle phase has its own number, so a caller can tell from ErrorNumber alone
        ''' which phase of this unit failed. Keep the values distinct.
        ''' </summary>
        AU4x4703_PreInit_Error = 2005539
        AU4x4703_Init_Error = 2005540
        AU4x4703_InitComplete_Error = 2005541
        AU4x4703_PreTest_Error = 2005542
        AU4x4703_Test_Error = 2005543
        AU4x4703_TestComplete_Error = 2005544
    End Enum

    ''' <summary>
    ''' User properties list
    ''' </summary>
    ''' <remarks></remarks>

    Private pioUserParameters As UserParameters
#End Region

#Region "Properties"
    ''' <summary>Identifier of class</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so that SourceFilePath, TemplateFolder and the Resources-indexed
    ''' folder of Component.Paths can be reached. The CType throws InvalidCastException if
    ''' pioPaths holds another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    '''  First method to be called during the initialisation
    ''' </summary>
    ''' <remarks>
    ''' 6 objectives :
    '''    * verify that Excel (the correct) application is present on client workstation
    '''    * verify that user rights are sufficient
    '''    * close all documents for verify that no document is open
    '''    * Store file name of documents (user parameters)
    '''    * change properties of macro security and user parameters
    '''    * cleaning objects
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ros As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            ' 1er Objectif : Verify that Excel (the correct) application is installed on the workstation

            ros = My.Component.PreInit.IsValidApplication(Resources)
            ' Returns before CommonTasks and SaveParamUser, so when the application check
            ' fails no Excel settings are touched or saved.
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return ros
            End If

            ' * 2ème Objectif :
            '   - Verifies that user rights are sufficient
            '   - close all documents for verify that no document is open
            '   - Store file name of documents (user parameters)
            '   - change properties of macro security and user parameters
            '   - cleaning objects and close application

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' * 3ème Objectif : Save parameters of user
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that its own ErrorNumber
            ' survives. Any other exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU4x4703_PreInit_Error
            Trace.TraceError("Error : " & erreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw erreur
        End Try
        ' pioUserParameters, filled by SaveParamUser above, is the value TestComplete hands to
        ' RestoreParamUser. It has to be set here, before any later phase changes the user's
        ' settings.
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' we always declare ready state ok (reason no action on saving)
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Initialize phase
    ''' Method to be called after PreInit
    ''' </summary>
    ''' <remarks> 
    ''' 4 objectives :
    '''  * copy files in personal folder
    '''  * open files
    '''  * disable macro during File open and restore parameters
    '''  * save parameters of file
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            ' * 1er Objectif : copy files in personal folder

            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The destination name read here must stay the same resource key used to open the
            ' copy below and to find it in PreTest. If the keys differ, those steps look for a
            ' file that was never copied.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Workbooks.Open, which opens the copied file in the
            ' destination folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' 2ème Objectif : open file

            oWorkBook = _
                ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' InitComplete saves ActiveWorkbook and Test reads ActiveWorkbook, so this
            ' workbook has to be the active one when Init ends.
            oWorkBook.Activate()

            ' This sets the comment indicator on the Excel application as a whole, so it
            ' affects every open workbook, not just this one.
            ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator
            ' After Activate, ActiveWindow is this workbook's window, so only that window is
            ' maximized.
            If Not oWorkBook Is Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU4x4703_Init_Error
            Trace.TraceError("Error : " & erreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw erreur
        Finally
            ' This only drops the local reference. The workbook stays open in Excel for
            ' InitComplete, PreTest and Test.
            oWorkBook = Nothing

            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Call after complete initialization of all assigned unit
    ''' </summary>
    ''' <remarks>
    ''' Save file
    ''' </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' 1er Objectif : save file
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ' This relies on the Activate in Init having left the copied workbook active.
                ' When no workbook is open, nothing is saved and the phase still reports its
                ' base state.
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU4x4703_InitComplete_Error
            Trace.TraceError("Error : " & erreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw erreur
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Call before execution of the test (after Init and InitComplete)
    ''' </summary>
    ''' <remarks>
    ''' 7 objectives :
    '''   * verify that user rights are sufficient
    '''   * Close all documents for verify that no document is open
    '''   * verify that file exists
    '''   * verify that desired file is open
    '''   * verify that document is not hide
    '''   * verify that number(s) sheets is/are ok
    '''   * verify that name(s) sheets is/are ok </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        Dim ros As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCells(,) As Object

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' * 1er Objectif : Verify that user rights are sufficient
            ros = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its own non-Ok state at the first failure, so later checks
            ' run only when every earlier one has passed.
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 2ème Objectif : Verify that the application is in a state consistent with the implementation of the important parts of the code
            ApplicationManager.Activate()
            ' * 3ème Objectif : Verify that workbook is in edit mode
            ros = My.Component.PreTest.IsInEditMode(Resources)
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 4ème Objectif : Verify that file exist
            ' * 5ème Objectif : Verify that workbook is open
            ros = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook fills oWorkBook by reference. Every check below uses that workbook,
            ' so they must stay after this one.
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 6ème Objectif : Verify that workbook is not hidden
            ros = My.Component.PreTest.IsWorkBookHide(Resources, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' Test reads ActiveWorkbook rather than oWorkBook, so this check is what ties the
            ' graded workbook to the copied file.
            ros = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 7ème Objectif : Verify that number(s) sheets is/are ok 
            ros = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 8ème Objectif : Verify that name(s) sheets is/are ok 
            ros = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If


            ' * 9ème Objectif : Verify that Cells is not Nothing
            ReDim oCells(0, 1)
            ' Each row of oCells is a sheet index and a cell address. ReDim (0, 1) gives one
            ' row and two columns. Sheet index 1 must match Sheets(1) in Test, and "B2" must
            ' match the cell graded there.
            oCells(0, 0) = 1
            oCells(0, 1) = "B2"
            ros = My.Component.PreTest.IsValidCell(Resources, oWorkBook, oCells)
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 10ème Objectif : Verify that Comment contain string 1 
            ros = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D8")
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If
            ' * 11ème Objectif : Verify that Comment contain string 2 
            ros = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "K84")
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

            ' * 12ème Objectif : Verify that Comment contain string 3 
            ros = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 3, "G21")
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ros
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU4x4703_PreTest_Error
            Trace.TraceError("Error : " & erreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw erreur
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Call during the execution of the test (after Init, initComplete and PreTest)
    ''' </summary>
    ''' <param name="Result">Result of test of the assigned unit</param>
    ''' <remarks> 4 objectives :
    '''   * verify that B2 is filled in sheet 1
    '''   * Verify that Cell original contain a formula
    '''   * Verify that value of cell is a date
    '''   * Verify that cell contain the good value </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim oCell As ExcelInterop.Range = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' These calls run before the Try, so a failure here reaches the caller without the
        ' AU4x4703_Test_Error wrapping.
        oWorkbook = ApplicationManager.Application.ActiveWorkbook
        ' Sheets is 1-based, so this is the first sheet in tab order, whatever its name.
        oSheet = oWorkbook.Sheets(1)
        oSheet.Activate()

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            ' * 1er Objectif : Verify that B2 is filled in sheet 1 
            oCell = oSheet.Range("B2")
            ' An empty cell gives Nothing through Interop, and calling ToString on it would
            ' throw. That is why this test must come before the empty-string test below.
            If oCell.Value Is Nothing Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A formula that returns an empty string passes the Nothing test. It is caught
            ' here and gets the same Html_Response_B message as an empty cell. Both emptiness
            ' tests come before HasFormula, so an empty cell is never reported as "no
            ' formula".
            If oCell.Value.ToString = "" Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' * 2ème Objectif : Verify that Cell original contain a formula
            If Not Convert.ToBoolean(oCell.HasFormula) Then
                ' Reached when B2 holds a typed constant, including a typed date. Only a
                ' formula can earn the score.
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' * 3ème Objectif : Verify that value of Cell is date 
            If Not IsDate(oCell.Text) Then
                ' Text is the displayed string, not the stored value. It depends on the cell's
                ' number format and column width, and it is parsed with the current culture. A
                ' column too narrow shows "#" characters and fails here even with a correct
                ' formula.
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Year, Month and Day are turned into strings and compared exactly with the
            ' resource strings, without leading zeros. A month of 3 gives "3", so a Var_Month
            ' of "03" would never match. The same displayed text can also split differently by
            ' culture: "05/04/..." reads as day 5, month 4 under a day-first culture and as
            ' month 5, day 4 under a month-first one. Any time part is ignored.
            If (Not Year(Convert.ToDateTime(oCell.Text)).ToString = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Year")) Or _
                (Not Month(Convert.ToDateTime(oCell.Text)).ToString = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Month")) Or _
                (Not Day(Convert.ToDateTime(oCell.Text)).ToString = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Day")) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above has passed. The score is always either 0 or
            ' 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU4x4703_Test_Error
            Trace.TraceError("Error : " & erreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw erreur
        Finally
            ' Clearing the references does not close the workbook. Closing is left to
            ' TestComplete.
            oWorkbook = Nothing
            oSheet = Nothing
            oCell = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' A wrong answer still returns Ok. The failure is carried in result.Score and
        ' result.Message, not in the ready state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    '''  Call after the execution of the test (after Init, initComplete, PreTest and Test)
    ''' </summary>
    ''' <remarks>
    ''' 5 objectives :
    '''    * verify that user rights are sufficient
    '''    * verify that application is in a state consistent with the implementation of the important parts of the code
    '''    * regenerate file os source in working folder
    '''    * restoration paramters (saved in PreInit)
    '''    * verify if all documents in personal folder are close </remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ros As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            ' * 1er Objectif : Verify that user rights are sufficient
            ' * 2ème Objectif : verify that the application is in a state consistent with the implementation of the important parts of the code
            ros = My.Component.TestComplete.CommonTasks(Resources)
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns NONE, files in the working and template folders are
                ' closed first. The cleanup's state is returned only if that cleanup itself
                ' fails. Otherwise the first state is returned.
                If ros.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.NONE Then
                    ' close all files in the working folders ...
                    Dim ros2 As Client.Plugin.Base.AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' and return the result of first call
                    If ros2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return ros2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ros
            End If

            ' * 3ème Objectif : verify that workbook is in edit mode
            ros = My.Component.PreTest.IsInEditMode(Resources)
            ' This comes before any file is closed, so a workbook still in edit mode stops the
            ' phase with nothing closed and no settings restored.
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ros
            End If

            ' * 4ème Objectif : close open workbook 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' * 6ème Objectif : close all documents
            ros = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file is closed before the other files. The user parameters are
            ' restored only after both closes.
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ros
            End If

            'restaure parameters
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ' * 7ème Objectif : verify if all documents in personal folder are close 
            ros = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This final sweep runs after the settings are restored, so the phase ends Ok only
            ' when nothing is left open in the working and template folders.
            If ros.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ros
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim erreur As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            erreur.ErrorNumber = enuExceptionNumber.AU4x4703_TestComplete_Error
            Trace.TraceError("Error : " & erreur.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw erreur
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
