' Grades one Excel exercise: it copies a workbook into a working folder, opens it, checks the
' formula the user typed in cell L4 of the first sheet, and scores it 0 or 100 with a message from
' the resources. The host is expected to call the overrides in lifecycle order. PreInit saves the
' user's options into pioUserParameters, and TestComplete later restores them. Init copies and
' opens the file, InitComplete saves it, PreTest validates the Excel state, Test grades, and
' TestComplete closes files and cleans up. Every phase returns the first non-Ok ReadyState it
' meets, and any unexpected exception is wrapped with that phase's own number from
' enuExceptionNumber.
Imports System
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

'''<summary>                                                    
'''4x4302 saisir une fonction : strict supérieur 
'''</summary>
Friend Class AU4x4302
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' Each catch-all in this class wraps a foreign exception with one of these numbers. A
    ''' WindowsApplicationException is rethrown unchanged, so a number set deeper in the call chain
    ''' is never overwritten by these.
    ''' </summary>
    Friend Enum enuExceptionNumber
        'Quand vous ajoutez une valeur à cette enumé pensez à modifier le fihcier Resources RessourceException.xml
        AU4x4302_PreInit_Error = 2005093
        AU4x4302_Init_Error = 2005094
        AU4x4302_InitComplete_Error = 2005095
        AU4x4302_PreTest_Error = 2005096
        AU4x4302_Test_Error = 2005097
        AU4x4302_TestComplete_Error = 2005098
        AU4x4302_ReplaceFormula_Error = 2005099
        AU4x4302_StrictSup_Error = 2005100
        AU4x4302_FormuleOK_Error = 2005101
    End Enum
#End Region

#Region "Variables members"
    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreParamUser in TestComplete. If PreInit returned
    ''' early or threw before the save, it is still Nothing when TestComplete uses it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Methods"

#Region "Constructors"
#End Region

#Region "Destructors"
#End Region

#Region "Guid"
    ''' <summary>
    ''' Returns Guid.Empty, so no distinct identifier is exposed for this unit.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
#End Region

#Region "Paths"
    ''' <summary>
    ''' Shadows the base property to expose the base field pioPaths with the Excel component's Paths
    ''' type, so Paths(Resources) and TemplateFolder are reachable without casts.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            MyBase.pioPaths = Value
        End Set
        Get
            Return MyBase.pioPaths
        End Get
    End Property
#End Region

#Region "Main methods"
    '''<summary>
    '''PreInit method
    '''</summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Holds the state of each check; any non-Ok state ends PreInit at once.
            Dim rsTask As Plugin.Base.AssignedUnit.ReadyState
            'Check if the excel version is OK
            rsTask = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' A failed version check skips CommonTasks and SaveParamUser, so no user options are
            ' saved in that case.
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsTask
            End If

            'Common Tasks
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName)

            'Save param definy by the user in files Options
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown as is so the error number already set by the inner component is kept.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name in the message and the PreInit
            ' error number, then logged before being thrown.
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_PreInit_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw entException
        Finally
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Once every step succeeds, the final state comes from the base class rather than a local
        ' Ok.
        Return MyBase.PreInit

    End Function

    '''<summary>
    '''Init method
    '''</summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' These objects describe a single copy job: one source folder, one destination folder and
        ' one file pair.
        Dim entFolderInfos As Plugin.Base.Component.FolderInfos
        Dim entFilesInfos As Plugin.Base.Component.FileInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            entFolderInfos = New Plugin.Base.Component.FolderInfos
            entFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder. PreTest looks for the workbook there, and
            ' TestComplete closes files there, so all three phases must resolve it the same way.
            entFolderInfos.DestinationFolder = Paths(Resources)
            ' File_DestinationName_1 is also used to open the copy below and to locate and check
            ' the workbook in PreTest, so renaming it in the resources affects all of those.
            entFilesInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            entFolderInfos.FileInfosList.Add(entFilesInfos)
            'Copy file
            Plugin.Base.Component.FileSystem.FileCopy(entFolderInfos)

            'Open a copy of the original file
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(entFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The workbook is activated before the window is maximized because ActiveWindow refers
            ' to the active workbook's window.
            oWorkBook.Activate()

            'Désactivation des commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Set  WindowsState to Maximized
            If oWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' Runs after the workbook is open and displayed, and receives both the source path and
            ' the user's exercise folder under PersonalFolder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_Init_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw entException
        Finally
            ' Clearing the variable only drops this reference. The workbook stays open in Excel
            ' for the user to work in.
            oWorkBook = Nothing
            entFilesInfos = Nothing
            entFolderInfos = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    '''<summary>
    '''InitComplete method
    '''</summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The count check keeps Save from running when no workbook is open, because
            ' ActiveWorkbook is Nothing in that case.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_InitComplete_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw entException
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    '''<summary>
    '''PreTest method
    '''</summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim rsTask As Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The checks run in a fixed order and the first non-Ok state is returned. Later checks
        ' therefore assume the earlier ones passed, for example that Excel is not in edit mode.
        Try
            'CommonTasks
            rsTask = My.Component.PreTest.CommonTasks(Resources)
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            'Put Excel on the foreground
            My.Component.ApplicationManager.Activate()

            'Check if the application is in editing mode
            rsTask = My.Component.PreTest.IsInEditMode(Resources)
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            ' Check if the workbook is the one expected
            rsTask = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The expected path is Paths(Resources) combined with File_DestinationName_1, exactly
            ' as Init built the copy's path. Changing one side alone makes this check fail.
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            'check if the workbook is invisible
            rsTask = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            'Check if the workbook is activated
            rsTask = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            ' From here on, every check receives oWorkbook, which was passed to GetWorkBook above
            ' after starting as Nothing.
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            'Check SheetsNumber
            rsTask = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            'Check SheetsName
            rsTask = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If

            'Check Comment
            rsTask = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "N22")
            ' Last gate before Test. It is given the cell address N22 along with the workbook.
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsTask
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_PreTest_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw entException
        Finally
            oWorkbook = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' If all checks pass, PreTest returns the base class's state.
        Return MyBase.PreTest

    End Function

    '''<summary>
    '''Test method
    '''</summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        ' These COM references are cleared in Finally whether grading succeeds or throws.
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim entCommon As New Tools.Common
        ' A new Result is created before any check, so the caller always gets an object back even
        ' when an exception escapes.
        result = New Interfaces.AssignedUnit.Result
        ' Read outside the Try but only used inside it, so a missing active workbook surfaces as
        ' the wrapped Test error.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Get Sheets
            oWorksheet = oWorkbook.Sheets(1)

            ' Gets first named cell
            oRange = oWorksheet.Range("L4")

            ' A constant or an empty L4 fails first, with response B, before the formula text is
            ' examined at all.
            If oRange.HasFormula.Equals(False) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                ' A wrong answer is still a successful test run. The grade is carried in
                ' result.Score and result.Message, and the ReadyState stays Ok.
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'On vérifie si il y a IF dans la formule
            If oRange.Formula.ToString.ToLower.IndexOf(Resources.GetStringValue("Var_FunctionL4").ToLower) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' The required function name comes from Var_FunctionL4 and is matched
                ' case-insensitively anywhere in the raw formula.
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All remaining checks work on the normalized, lower-case text rather than on
            ' oRange.Formula.
            Dim sFormula As String = ReplaceFormula(oRange)

            ' The split is taken after normalization, so the pieces contain no spaces, parentheses
            ' or plus signs, and semicolons have already become commas.
            Dim sTab() As String = Split(sFormula, Resources.GetStringValue("Var_SeparatorFormula"))
            ' StrictSup runs before FormuleOK so that a non-strict or reversed comparison on k4
            ' gets its own response D instead of the general response C.
            If StrictSup(sFormula) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' FormuleOK checks the comparison and the order of the last two pieces. Any mismatch
            ' gives response C.
            If FormuleOK(sFormula, sTab) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check error into the Formula
            If entCommon.isErrorFormula(oRange, Resources) = True Then
                ' Even a textually correct formula scores 0 if isErrorFormula reports an error in
                ' the cell. This also gives response C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_Test_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw entException

        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
            oRange = Nothing
            entCommon = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only after full marks. Every grading outcome, failed or not, returns Ok.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '''<summary>
    '''TestComplete method
    '''</summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim rsTask As Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Common
            rsTask = My.Component.TestComplete.CommonTasks(Resources)
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks first triggers a close of all files in the
                ' working and template folders. Any other non-Ok state is returned without closing
                ' anything.
                If rsTask.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Only a ReadyKO from the common tasks closes the files in the Jalralor
                    ' folders first. Other non-OK states return without closing anything.
                    Dim rsClose As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' A failed close takes priority and is returned instead of the common-tasks
                    ' state.
                    If rsClose.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsClose
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTask
            End If

            'Check if a workbook is in edit mod
            rsTask = My.Component.PreTest.IsInEditMode(Resources)
            ' Files are only closed once Excel is known not to be in edit mode.
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTask
            End If

            'Closr the working workbook
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Close all Office files
            rsTask = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The user's saved options are restored only after the other Office files closed
                ' successfully. An earlier return leaves them unrestored.
                Return rsTask
            End If

            'restore Options Parameter
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Close all new files into the JalralorFolder
            rsTask = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The working and template folders are swept last, after options have been restored.
            If rsTask.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsTask
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_TestComplete_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw entException
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region "User methods"

    '''<summary>
    '''ReplaceFormula method
    '''</summary>
    Private Function ReplaceFormula(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As String
        ' Stays empty when the cell has no formula, and the final Return then yields an empty
        ' string. Test only calls this after confirming that a formula exists.
        Dim sFormula As String = ""
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "ReplaceFormula")

        Try
            If oRange.HasFormula.Equals(True) Then
                ' The text is lower-cased first, so every later match, including the k4 patterns
                ' in StrictSup and FormuleOK, is case-insensitive. For example, =MAX(K4 ; 120) + 1
                ' becomes =max(k4 ; 120) + 1.
                sFormula = oRange.Formula.ToString.ToLower

                '1° On remplace les espaces par rien du tout
                sFormula = sFormula.Replace(" ", "")

                '2° On remplace les parenthèses par rien du tout
                sFormula = sFormula.Replace("(", "")
                ' Continuing the example: after removing spaces and parentheses the text is
                ' =maxk4;120+1.
                sFormula = sFormula.Replace(")", "")

                '3° On remplace les carractères + par rien du tout
                sFormula = sFormula.Replace("+", "")

                '3° On supprime les différents chiffres ascii
                sFormula = sFormula.Replace("chr(34)", "")

                '4° on convertit les ";" en ","
                sFormula = sFormula.Replace(";", ",")

                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "ReplaceFormula", "sFormula" & sFormula)
                ' In the example, dropping + gives =maxk4;1201, and the semicolon swap gives
                ' =maxk4,1201. Removing + can join neighbouring digits.
                Return sFormula

            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "ReplaceFormula")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le test du thème Median du classeur actif", ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_ReplaceFormula_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "ReplaceFormula")
            Throw entException
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "ReplaceFormula", "sFormula" & sFormula)
        ' Only reached when HasFormula was not True.
        Return sFormula

    End Function

    '''<summary>
    '''StrictSup method
    '''Return True If strict supérieur.
    '''</summary>
    Private Function StrictSup(ByVal sFormule As String) As Boolean

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "StrictSup")

        Try
            ' The text mentions k4 but contains no comparison sign at all, so it is rejected. A
            ' text with no k4 and no sign passes here and is caught by FormuleOK instead.
            If sFormule.IndexOf("k4") <> -1 And sFormule.IndexOf(">") = -1 And sFormule.IndexOf("<") = -1 Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "StrictSup", "False")
                Return False
            End If

            If sFormule.IndexOf(">") <> -1 Then
                ' Rejects the non-strict form. For example, ifk4>=120 fails here, while ifk4>120
                ' passes on to the next test.
                If sFormule.IndexOf("k4>=120") <> -1 Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "StrictSup", "False")
                    Return False
                End If
            End If

            If sFormule.IndexOf("<") <> -1 Then
                ' Rejects the reversed strict form. k4<120 fails, but k4<=120 does not contain
                ' that substring, so it passes.
                If sFormule.IndexOf("k4<120") <> -1 Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "StrictSup", "False")
                    Return False
                End If
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "StrictSup")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction StrictSup du point : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_StrictSup_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "StrictSup")
            Throw entException
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "StrictSup", "True")
        ' True means none of the rejected patterns occurred. It does not prove that a correct
        ' comparison is present.
        Return True
    End Function

    '''<summary>
    '''FormuleOK method
    '''</summary>
    Private Function FormuleOK(ByVal sFormule As String, ByVal sTab() As String) As Boolean
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "FormuleOK")

        Try

            ' At least three pieces are required so that the last two can be indexed safely. Three
            ' pieces give UBound 2 and pass, while two pieces give UBound 1 and fail.
            If UBound(sTab) < 2 Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "False")
                Return False
            End If

            ' A formula with no comparison sign cannot be correct here.
            If sFormule.IndexOf(">") = -1 And sFormule.IndexOf("<") = -1 Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "False")
                Return False
            End If

            If sFormule.IndexOf(">") <> -1 Then
                ' When > is present, the exact text k4>120 must appear somewhere.
                If sFormule.IndexOf("k4>120") = -1 Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "False")
                    Return False
                End If
                ' And binds tighter than Or. The check fails if the last piece is neither Var_Txt2
                ' nor Var_Txt3, or if the one before it is not Var_Txt1. Pieces are compared
                ' whole, so the resource values must match each piece exactly as normalization
                ' leaves it, quotes included.
                If sTab(UBound(sTab)).ToLower <> Resources.GetStringValue("Var_Txt2").ToLower And sTab(UBound(sTab)).ToLower <> Resources.GetStringValue("Var_Txt3").ToLower Or sTab(UBound(sTab) - 1).ToLower <> Resources.GetStringValue("Var_Txt1").ToLower Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "False")
                    Return False
                End If
            End If

            If sFormule.IndexOf("<") <> -1 Then
                ' When < is present, the exact text k4<=120 must appear. If both signs occur, both
                ' blocks must pass.
                If sFormule.IndexOf("k4<=120") = -1 Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "False")
                    Return False
                End If
                ' This mirrors the > case: the last piece must be Var_Txt1, and the piece before
                ' it must be Var_Txt2 or Var_Txt3. Both comparisons therefore accept the same two
                ' results in opposite order.
                If sTab(UBound(sTab)).ToLower <> Resources.GetStringValue("Var_Txt1").ToLower Or sTab(UBound(sTab) - 1).ToLower <> Resources.GetStringValue("Var_Txt2").ToLower And sTab(UBound(sTab) - 1).ToLower <> Resources.GetStringValue("Var_Txt3").ToLower Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "False")
                    Return False
                End If
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK")
            Throw
        Catch ex As Exception
            Dim entException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FormuleOK du point : " & Me.GetType.ToString, ex)
            entException.ErrorNumber = enuExceptionNumber.AU4x4302_FormuleOK_Error
            Trace.TraceError("Error : " & entException.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK")
            Throw entException
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "FormuleOK", "True")
        ' True only after the piece count, the comparison text and the ordering of the last two
        ' pieces all matched.
        Return True

    End Function

#End Region

#End Region

End Class
