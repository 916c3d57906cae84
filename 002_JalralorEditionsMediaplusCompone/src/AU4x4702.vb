' Grades one Excel exercise through the assigned-unit lifecycle overrides PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit saves the user's parameters into a field
' that TestComplete restores later, so both must run on the same instance and in that order. Init
' copies the exercise workbook into the destination folder and opens it. PreTest finds that same
' copied file and checks its state, then Test grades cell B4 on the first sheet. Most phases stop
' at the first non-Ok ReadyState and wrap unexpected exceptions with a phase-specific number;
' every override except Test ends by calling the base implementation.
#Region " Imports "
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Xml
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
#End Region 'Imports

Friend Class AU4x4702
   Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

   ''' <summary>
   ''' Filled by SaveParamUser in PreInit and given back to RestoreParamUser in TestComplete; if
   ''' PreInit returns before that step, the field keeps its default of Nothing.
   ''' </summary>
   Private pioUserParameters As Tools.UserParameters

#Region " Attributes "

#End Region 'Attributes

#Region " Constants "


#End Region 'Constants

#Region " Functions "

#End Region 'Functions

#Region " Procedures "


#End Region 'Procedures

#Region " Constructors "


#End Region 'Constructors

#Region " Destructors "

#End Region 'Destructors

#Region " ReadOnly Properties "

#End Region 'ReadOnly Properties

#Region " WriteOnly Properties "

#End Region 'WriteOnly Properties

#Region " Properties "

   ''' <summary>
   ''' Exposes the paths object under the Excel component type. Paths.SourceFilePath is where the
   ''' exercise files come from, and Paths(Resources) gives the destination folder that Init,
   ''' PreTest and TestComplete all use.
   ''' </summary>
   Protected Overloads Property Paths() As Excel.Component.Paths
      Set(ByVal value As Excel.Component.Paths)
         pioPaths = value
      End Set
      Get
         Return pioPaths
      End Get
   End Property

#End Region 'Properties
#Region " Overrides Functions "
   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
      End Get
   End Property

   ''' <summary>
   ''' Returns the first non-Ok state from the validation step without calling the base PreInit.
   ''' Every exit path calls FinTrace exactly once, so each DebutTrace is closed.
   ''' </summary>
   Public Overrides Function PreInit() As ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

      Try
         Dim pioReadyState As ReadyState
         pioReadyState = My.Component.PreInit.IsValidApplication(Resources)

         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return pioReadyState
         End If
         ' Runs only after the application check has returned Ok, and receives the application
         ' process name from Resources.
         My.Component.PreInit.CommonTasks(CStr(Resources.ApplicationProcessName))

         ' The user's parameters are captured here, before Init changes anything, so that
         ' TestComplete can restore them.
         pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

      Catch WinEx As WindowsApplicationException
         ' An exception that is already a WindowsApplicationException is rethrown unchanged by the
         ' bare Throw, which keeps its original error number and stack trace.
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw
      Catch Ex As System.Exception
         ' Any other exception is wrapped and tagged with this phase's number from
         ' enuExceptionNumber. It is logged through Trace.TraceError before it is thrown.
         Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, Ex)
         WinEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4702_PreInit_Error)
         Trace.TraceError("Error : " + WinEx.ToString())
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw WinEx
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      ' The base PreInit is reached only when every step above succeeded.
      Return MyBase.PreInit()
   End Function

   ''' <summary>
   ''' Copies File_SourceName_1 from the source folder to the destination folder under the name
   ''' File_DestinationName_1. It then opens that copy in Excel as the working workbook.
   ''' </summary>
   Public Overrides Function Init() As ReadyState
      Dim pioInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      Dim pioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
      Dim pioExcelWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
      Try
         pioInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

         pioInfos.SourceFolder = Paths.SourceFilePath
         ' This destination folder must match the folder that PreTest and TestComplete build from
         ' Paths(Resources). Otherwise GetWorkBook would look for the workbook somewhere else.
         pioInfos.DestinationFolder = CType(Paths(Resources), String)

         pioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
         pioInfos.FileInfosList.Add(pioFileInfos)

         ' The workbook is opened from the copy, so the source file stays untouched while the user
         ' works.
         Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioInfos)

         'Ouverture du classeur master
         pioExcelWkb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(System.IO.Path.Combine(pioInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
         pioExcelWkb.Activate()
         ' Sets the comment indicator to xlNoIndicator for the whole Excel application, not just
         ' this workbook, so cell comments show no marker.
         My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
         If Not (pioExcelWkb Is Nothing) Then
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
         End If

         ' Runs last, after the workbook is open. It receives the source folder and the full path
         ' of the exercise folder under the personal folder.
         My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

      Catch WinEx As WindowsApplicationException
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch Ex As System.Exception
         Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
         WinEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4702_Init_Error)
         Trace.TraceError("Error : " & WinEx.ToString())
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
         Throw WinEx
      Finally
         ' Clears only the local references to the workbook and infos. The workbook stays open in
         ' Excel for the user.
         pioExcelWkb = Nothing
         pioFileInfos = Nothing
         pioInfos = Nothing
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init()
   End Function

   ''' <summary>
   ''' Saves the active workbook so the freshly opened copy is stored on disk before the user starts
   ''' working.
   ''' </summary>
   Public Overrides Function InitComplete() As ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try
         ' Excel returns Nothing for ActiveWorkbook when no workbook is open, so the save is
         ' skipped in that case.
         If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
         End If
      Catch WinEx As WindowsApplicationException
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch Ex As System.Exception
         Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
         WinEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4702_InitComplete_Error)
         Trace.TraceError("Error : " & WinEx.ToString())
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw WinEx
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete()
   End Function

   ''' <summary>
   ''' Runs the readiness checks in a fixed order and returns the first state that is not Ok. The
   ''' base PreTest runs only when every check passes.
   ''' </summary>
   Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
      Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Dim pioExcelWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

      Try
         ' Application-level checks run before Excel is activated. A non-Ok state here stops
         ' PreTest before any workbook is looked at.
         pioReadyState = My.Component.PreTest.CommonTasks(Resources)
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Active l'application si besoin
         My.Component.ApplicationManager.Activate()

         'Vérifie mode édition si office 2007
         pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Récupère le classeur travail si existe
         pioReadyState = My.Component.PreTest.GetWorkBook(Resources, pioExcelWkb, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Verifie si le fichier n'est pas masqué
         pioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Verifie si le classeur est actif
         pioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, pioExcelWkb)
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Verifie si le nombre de feuilles dans le classeur est correct
         pioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, pioExcelWkb)
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Verifie si le nom des feuilles dans le classeur est ok
         pioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, pioExcelWkb, 0)
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Vérifie si la cellule B4 est valide
         Dim pioArray(,) As Object = New Object(0, 1) {{1, "B4"}}
         ' The array has one row and two columns, pairing the integer 1 with the address "B4".
         ' More cells can be added by growing the first dimension, for example New Object(1, 1)
         ' for two rows.
         pioReadyState = My.Component.PreTest.IsValidCell(Resources, pioExcelWkb, pioArray)
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         'Vérifie les différents commentaires
         pioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioExcelWkb, 1, "D8")
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         pioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioExcelWkb, 2, "K84")
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

         pioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioExcelWkb, 3, "G21")
         If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Return pioReadyState
         End If

      Catch WinEx As WindowsApplicationException
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch Ex As System.Exception
         Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
         WinEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4702_PreTest_Error)
         Trace.TraceError("Error : " & WinEx.ToString())
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw WinEx
      Finally
         pioExcelWkb = Nothing
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()
   End Function

   ''' <summary>
   ''' Grades cell B4 of the first sheet and writes the outcome into result. A wrong answer still
   ''' returns ReadyState Ok; only Score and Message show the grade.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

      Dim pioExcelWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
      Dim pioSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
      Dim pioRange As Microsoft.Office.Interop.Excel.Range = Nothing
      Dim objCommon As New Tools.Common()

      ' result is replaced before any check, so the caller always gets a fresh object, even when
      ' an exception is thrown later.
      result = New Client.Plugin.Interfaces.AssignedUnit.Result()

      ' These lines run before the Try block. An exception here escapes as is, without the
      ' wrapping and tracing used below.
      pioExcelWkb = My.Component.ApplicationManager.Application.ActiveWorkbook
      pioSheet = CType(pioExcelWkb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
      pioSheet.Activate()

      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
      Try
         ' Step one: B4 must hold a formula. A typed constant, even the right number, fails with
         ' Html_Response_A.
         pioRange = pioSheet.Range("B4")         'Vérifie si la cellule contient une formule
         If Not Convert.ToBoolean(pioRange.HasFormula) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_A")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If
         ' Step two: an empty result, or any value that is not a Double, gets Html_Response_B.
         If (pioRange.Value Is Nothing) Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_B")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If
         If TypeOf pioRange.Value Is Double Then
            ' The cell value is rounded to five decimals through its text form before it is
            ' compared. For example, 1.2345678 formats as "1.23457" and converts back to 1.23457,
            ' which must equal Var_CellB4Value after it passes through convertDecimalSeparator.
            ' The comparison is exact, so the expected value must be written to the same
            ' five-decimal precision.
            If Convert.ToDouble(Format(pioRange.Value, "###0.00000")) <> Convert.ToDouble(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_CellB4Value"))) Then
               result.Score = 0
               result.Message = Resources.GetStringValue("Html_Response_B")
               Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
               Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
         Else
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_B")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If
         ' Step three checks the displayed text, which depends on the cell's number format. Every
         ' '0' character is removed before the Var_TotalTime string is searched for. For example,
         ' the text "10:05" becomes "1:5", so a search string containing '0' can never match.
         If pioRange.Text.ToString().Replace("0", "").IndexOf(Resources.GetStringValue("Var_TotalTime")) = -1 Then
            result.Score = 0
            result.Message = Resources.GetStringValue("Html_Response_C")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
         End If
         ' Reached only when the formula, value and display checks have all passed.
         result.Score = 100
         result.Message = Resources.HtmlWellDone

      Catch WinEx As WindowsApplicationException
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
      Catch Ex As System.Exception
         Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
         WinEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4702_Test_Error)
         Trace.TraceError("Error : " & WinEx.ToString())
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
         Throw WinEx
      Finally
         ' Only the local references are released here; the workbook stays open for TestComplete
         ' to close.
         pioExcelWkb = Nothing
         pioSheet = Nothing
         pioRange = Nothing
         objCommon = Nothing
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
      Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
   End Function

   ''' <summary>
   ''' Cancel from CommonTasks still closes the files in the Jalralor folders before returning.
   ''' Any other non-Ok state returns without closing anything.
   ''' </summary>
   Public Overrides Function TestComplete() As ReadyState
      Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try
         ' Runs the common checks first. If they return any non-Ok state, TestComplete returns at
         ' once and skips the per-workbook closing and the restore steps below.
         oReadyState = My.Component.TestComplete.CommonTasks(Resources)
         If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            ' Only the None state leads to closing the files in both the destination and template
            ' folders. A failure during that close is returned in place of None.
            If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
               Dim oCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
               oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Paths(Resources), String), Paths.TemplateFolder(Resources), Resources)
               If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return oCloseReadyState
               End If
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If

         'Vérifie le mode édition
         oReadyState = My.Component.PreTest.IsInEditMode(Resources)
         ' The edit-mode check runs before anything is closed.
         If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If

         'ferme le classeur travail
         My.Component.TestComplete.CloseWorkingFile(Resources, 1)

         'Ferme les autres classeurs 
         oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
         ' A non-Ok result from closing the other workbooks returns before the user parameters are
         ' restored.
         If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If

         'Restitution des paramètres utilisateurs
         My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

         oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Paths(Resources), String), Paths.TemplateFolder(Resources), Resources)
         If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oReadyState
         End If
      Catch WinEx As WindowsApplicationException
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch Ex As System.Exception
         Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
         WinEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4702_TestComplete_Error)
         Trace.TraceError("Error : " & WinEx.ToString())
         Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw WinEx
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete()
   End Function

   ''' <summary>
   ''' Holds one error number per lifecycle phase, used by the catch blocks to tag wrapped
   ''' exceptions.
   ''' </summary>
   Friend Enum enuExceptionNumber
      AU4x4702_PreInit_Error = 2005533
      ''' <summary>
      ''' Members without an explicit value count up by one from the member before. Init_Error is
      ''' therefore 2005534, and so on up to TestComplete_Error at 2005538.
      ''' </summary>
      AU4x4702_Init_Error
      AU4x4702_InitComplete_Error
      AU4x4702_PreTest_Error
      AU4x4702_Test_Error
      AU4x4702_TestComplete_Error
   End Enum

#End Region 'Overrides Functions
End Class
