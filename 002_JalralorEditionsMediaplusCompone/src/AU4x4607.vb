' Grades one spreadsheet exercise in Excel through the plugin lifecycle that the base
' assigned-unit manager drives. PreInit validates the application and saves the user's settings
' into pioUserParameters. Init copies the exercise workbook into the destination folder, opens it
' and saves it, and PreTest checks that it is still open, visible, active and shaped as expected.
' Test reads the criteria block at H1:I4 of the first sheet and scores 100 or 0 with a feedback
' message. TestComplete closes the files and restores the saved settings. Each method either
' rethrows a WindowsApplicationException unchanged or wraps any other exception with its own
' number from enuExceptionNumber.
#Region " Option "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "

Imports System
Imports System.IO
Imports XL = Microsoft.Office.Interop.Excel

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component

#End Region

''' * <summary>
'''  * Summary description for AU4x4607.
'''  * </summary>
Friend Class AU4x4607
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enum "

    ''' <summary>
    ''' The codes run consecutively, one for each lifecycle phase and one for each private check.
    ''' Each is written into ErrorNumber when that method wraps a non-WindowsApplicationException,
    ''' so the number in a log shows which method failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU4x4607_PreInit_Error = 2005464
        AU4x4607_Init_Error = 2005465
        AU4x4607_InitComplete_Error = 2005466
        AU4x4607_PreTest_Error = 2005467
        AU4x4607_Test_Error = 2005468
        AU4x4607_TestComplete_Error = 2005469
        AU4x4607_isEmpty_Error = 2005470
        AU4x4607_correctConditions_Error = 2005471
        AU4x4607_correctCriteriaField_Error = 2005472
        AU4x4607_correctCriteriaValue_Error = 2005473
        AU4x4607_correctCriteriaResult_Error = 2005474
    End Enum

#End Region

#Region " Overrides "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Holds the user settings captured in PreInit. TestComplete passes them back to
    ''' RestoreParamUser, so PreInit must have run on this instance before TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Shadows the base Paths to expose the component-specific type over the same pioPaths field.
    ''' The CType in the getter throws InvalidCastException if pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the application-validation state as soon as it is not Ok, so CommonTasks and
    ''' SaveParamUser run only for a valid application. Otherwise it defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' CommonTasks runs before SaveParamUser, so the saved settings reflect the state after
            ' the common preparation.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch oWAExcept As WindowsApplicationException
            ' A WindowsApplicationException already carries its own ErrorNumber, so it is rethrown
            ' unchanged after the trace is closed. Only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_PreInit_Error)
            Trace.TraceError("Error : " + oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWAExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only when both calls above complete without throwing.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source workbook named by File_SourceName_1 from SourceFilePath into the folder
    ''' that Paths(Resources) resolves to, under the name File_DestinationName_1. It then opens that
    ''' copy in the shared Excel instance and prepares the window. PreTest and TestComplete later
    ''' look up the same folder and file name, so the three must stay in step.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkbook As XL.Workbook = Nothing
        Try
            oFolderInfos = New FolderInfos

            'Init Path
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The same Paths(Resources) lookup is repeated in PreTest and TestComplete to locate
            ' the copied workbook again.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Params Files
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Workbooks.Open below, because the path that is opened is
            ' built from the destination folder and the destination file name.
            FileSystem.FileCopy(oFolderInfos)

            ' récupération des questions
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the opened workbook makes it the ActiveWorkbook and ActiveWindow that
            ' InitComplete saves, that this method maximizes, and that Test grades.
            oWorkbook.Activate()

            ' configuration bar d'affichage des commenetaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XL.XlCommentDisplayMode.xlNoIndicator
            ' Agrandir fenetre
            If Not oWorkbook Is Nothing Then
                ' Turns off comment indicators for the whole Excel application, not just this
                ' workbook. The window is then maximized, and FinalTasks receives the source path
                ' and the exercise folder under PersonalFolder.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If
            ' Taches finales génériques
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_Init_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWAExcept
        Finally
            ' libération
            oWorkbook = Nothing
            ' Only the local references are cleared here. The workbook itself stays open for the
            ' user to work in.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whatever workbook is active, which after Init is the opened copy. The Count check
    ''' avoids touching ActiveWorkbook when no workbook is open.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_InitComplete_Error)
            Trace.TraceError("Error : " + oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWAExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks and stops at the first one that is not Ok, returning that
    ''' state so the caller can report it. The order matters: the application is activated before
    ''' the edit-mode check, and GetWorkBook runs before every check that takes oWorkBook.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oWorkBook As XL.Workbook = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        Try
            ' common task
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each early return closes the trace before leaving, as every other exit path of this
            ' method does.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' activate application
            My.Component.ApplicationManager.Activate()
            ' Test Is Edition Mode 
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Test si le Workbook (passé en param) existe et on le retourne 
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Test Is Hide
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Test Is Active
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Test nb de sheet
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Test nom Sheet 1
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            ' The index 0 is passed as given to IsSheetsNameOK. The cell and comment checks below
            ' address the sheet as 1.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' IsValidCell centrale pour verification de cellule
            Dim oVAR(,) As Object = New Object(0, 1) {}
            oVAR(0, 0) = 1
            oVAR(0, 1) = "H1"

            oReadyState = My.Component.PreTest.IsValidCell(Me.Resources, oWorkBook, oVAR)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Test CommentOK
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "K79")
            ' Checks the comment on cell K79 of sheet 1. This is the last readiness check before
            ' the base PreTest is reached.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_PreTest_Error)
            Trace.TraceError("Error : " + oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWAExcept
        Finally
            ' libération
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The result is graded from the first sheet of the active workbook. The checks run in order,
    ''' and the first failure sets score 0 with the matching Html_Response message; passing them all
    ''' gives 100. The order is required, not just cosmetic: each later check calls ToString on
    ''' cells that an earlier check has already proved non-null (H1 through isEmpty, I1 through
    ''' correctCriteriaField). Returning Ok on a failed answer means the exercise was evaluated, not
    ''' that the answer is right.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWb As XL.Workbook = Nothing
        Dim oXLSheet As XL.Worksheet = Nothing
        Dim oRange As XL.Range = Nothing

        ' A new Result is always assigned here, so the caller never sees an earlier value through
        ' the ByRef parameter.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' These two lines sit outside the Try block, so an error in getting the active workbook or
        ' sheet 1 is not wrapped with AU4x4607_Test_Error.
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook
        oXLSheet = CType(oWb.Sheets(1), XL.Worksheet)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            oRange = oXLSheet.Range("H1", Type.Missing)

            ' On vérifie qu'une reponse a été saisie
            If isEmpty(oRange) Then
                ' H1 holds no value or only empty text, so nothing has been entered yet (response
                ' A).
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' On vérifie les conditions
            If Not correctConditions(oXLSheet) Then
                ' H4 and I4 must both be blank; any value in either gives response E before the
                ' field names are checked.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' On vérifie les champs
            If Not correctCriteriaField(oXLSheet) Then
                ' Wrong or missing field names in H1 and I1 give response B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' On vérifie les valeurs
            If Not correctCriteriaValue(oXLSheet) Then
                ' Field names are right, but the criteria values under the matching column are
                ' wrong (response C).
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' On vérifie les résultat
            If Not correctCriteriaResult(oXLSheet) Then
                ' Values are right, but the cells under the other column do not match
                ' Var_CriteriaResult (response D).
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le TEST est réussi
            result.Score = 100
            ' Reached only after all five checks pass.
            result.Message = Resources.HtmlWellDone

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_Test_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWAExcept
        Finally
            'libération 
            oWb = Nothing
            oXLSheet = Nothing
            oRange = Nothing
        End Try
        ' The trace closes here with the text Ok whether the score is 0 or 100, because every
        ' failed check has already returned early.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' common task
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from CommonTasks ends the method. When that state is None, the files
            ' in the Jalralor folders are also closed; a failure there is returned in place of the
            ' original state.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Si l'exercice est en echec,
                ' à la suite de la fermeture totale de l'application, on effectue le nettoyage du poste 
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Takes the same destination folder as Init and PreTest, plus the template
                    ' folder.
                    Dim oReadyState1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), _
                                                                                                                      Me.Resources)
                    If oReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState1
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Files are closed only when Excel is not in edit mode. Otherwise that state is
            ' returned and nothing is closed or restored.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Fermeture des classeurs
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture de tous les fichiers ouverts
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The working file is closed before the other files, and settings are restored only
            ' after CloseOtherFiles succeeds. If it fails, pioUserParameters is never passed back.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Fermeture de tous les fichiers ouvert dans le reptoire Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), _
                                                                              Me.Resources)
            ' The final folder-wide close runs after the settings are restored. Its non-Ok state
            ' is returned instead of the base TestComplete result.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_TestComplete_Error)
            Trace.TraceError("Error : " + oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWAExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Method "

    ' isEmpty
    Private Function isEmpty(ByVal oCell As XL.Range) As Boolean
        ' Treats a cell as empty when Value returns Nothing or when its text form is empty. Any
        ' other value, including a number or False, counts as filled.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isEmpty")
        Try
            If oCell.Value(Type.Missing) Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty", "True")
                Return True
            ElseIf oCell.Value(Type.Missing).ToString = "" Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty", "True")
                Return True
            End If

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEmpty de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_isEmpty_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty")
            Throw oWAExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty", "False")
        Return False
    End Function

    ' correctConditions
    Private Function correctConditions(ByVal oSheet As XL.Worksheet) As Boolean
        ' Passes only when H4 and I4 both return Nothing from Value. Because Or does not
        ' short-circuit, both cells are always read.
        Dim oRange1, oRange2 As XL.Range
        oRange1 = Nothing
        oRange2 = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "correctConditions")
        Try
            ' définition des ranges
            oRange1 = oSheet.Range("H4", Type.Missing)
            oRange2 = oSheet.Range("I4", Type.Missing)

            If Not oRange1.Value(Type.Missing) Is Nothing Or Not oRange2.Value(Type.Missing) Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctConditions", "False")
                Return False
            End If
        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctConditions")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction correctConditions de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_correctConditions_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctConditions")
            Throw oWAExcept
        Finally
            ' libération
            oRange1 = Nothing
            oRange2 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctConditions", "True")
        Return True
    End Function

    ' correctCriteriaField
    Private Function correctCriteriaField(ByVal oSheet As XL.Worksheet) As Boolean
        ' Concatenates H1 and I1, lower-cased, and accepts the sheet when the result equals either
        ' Var_CriteriaField1 or Var_CriteriaField2, also lower-cased. For example, H1 "Ab" and I1
        ' "Cd" give "abcd", which must match one of the two resources. H1 is not null-checked here
        ' because Test has already rejected an empty H1.
        Dim oRange1, oRange2 As XL.Range
        oRange1 = Nothing
        oRange2 = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "correctCriteriaField")
        Try
            ' définition des ranges
            oRange1 = oSheet.Range("H1", Type.Missing)
            oRange2 = oSheet.Range("I1", Type.Missing)

            ' Test
            If oRange2.Value(Type.Missing) Is Nothing Then
                ' A missing I1 fails first, so the ToString calls on I1 in the next condition
                ' never see Nothing.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaField", "False")
                Return False
            ElseIf oRange1.Value(Type.Missing).ToString.ToLower + oRange2.Value(Type.Missing).ToString.ToLower <> Resources.GetStringValue("Var_CriteriaField1").ToLower And oRange1.Value(Type.Missing).ToString.ToLower + oRange2.Value(Type.Missing).ToString.ToLower <> Resources.GetStringValue("Var_CriteriaField2").ToLower Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaField", "False")
                Return False
            End If
        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaField")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction correctCriteriaField de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_correctCriteriaField_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaField")
            Throw oWAExcept
        Finally
            ' libération
            oRange1 = Nothing
            oRange2 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaField", "True")
        Return True
    End Function

    ' correctCriteriaValue
    Private Function correctCriteriaValue(ByVal oSheet As XL.Worksheet) As Boolean
        ' Picks the column whose criteria values are graded by comparing H1+I1 with
        ' Var_CriteriaField1. On a match, H2+H3 is checked; otherwise I2+I3 is checked. Either
        ' pair, lower-cased and concatenated, must equal Var_CriteriaValue1 or Var_CriteriaValue2.
        ' For example, when H1+I1 matches, H2 "X" and H3 "Y" give "xy".
        Dim oRangeF1, oRangeF2, oRangeF3, oRangeF4, oRangeF5, oRangeF6 As XL.Range
        oRangeF1 = Nothing
        oRangeF2 = Nothing
        oRangeF3 = Nothing
        oRangeF4 = Nothing
        oRangeF5 = Nothing
        oRangeF6 = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "correctCriteriaValue")
        Try
            ' définition des ranges
            oRangeF1 = oSheet.Range("H1", Type.Missing)
            oRangeF2 = oSheet.Range("H2", Type.Missing)
            oRangeF3 = oSheet.Range("H3", Type.Missing)
            oRangeF4 = oSheet.Range("I1", Type.Missing)
            oRangeF5 = oSheet.Range("I2", Type.Missing)
            oRangeF6 = oSheet.Range("I3", Type.Missing)

            ' The sheet text is lower-cased here but the resource is not, so this branch is taken
            ' only when Var_CriteriaField1 equals its own lower-case form. correctCriteriaResult
            ' uses the same condition, so both methods choose the same branch.
            If oRangeF1.Value(Type.Missing).ToString.ToLower + oRangeF4.Value(Type.Missing).ToString.ToLower = Resources.GetStringValue("Var_CriteriaField1") Then
                ' Test
                If oRangeF2.Value(Type.Missing) Is Nothing Or oRangeF3.Value(Type.Missing) Is Nothing Then
                    ' Both cells of the chosen pair must hold values; Or reads both before the
                    ' text comparison.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue", "False")
                    Return False
                ElseIf oRangeF2.Value(Type.Missing).ToString.ToLower + oRangeF3.Value(Type.Missing).ToString.ToLower <> Resources.GetStringValue("Var_CriteriaValue1").ToLower And oRangeF2.Value(Type.Missing).ToString.ToLower + oRangeF3.Value(Type.Missing).ToString.ToLower <> Resources.GetStringValue("Var_CriteriaValue2").ToLower Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue", "False")
                    Return False
                End If
            Else
                ' Test
                If oRangeF5.Value(Type.Missing) Is Nothing Or oRangeF6.Value(Type.Missing) Is Nothing Then
                    ' This branch covers sheets whose field names matched Var_CriteriaField2 in
                    ' correctCriteriaField, so the values are read from column I.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue", "False")
                    Return False
                ElseIf oRangeF5.Value(Type.Missing).ToString.ToLower + oRangeF6.Value(Type.Missing).ToString.ToLower <> Resources.GetStringValue("Var_CriteriaValue1").ToLower And oRangeF5.Value(Type.Missing).ToString.ToLower + oRangeF6.Value(Type.Missing).ToString.ToLower <> Resources.GetStringValue("Var_CriteriaValue2").ToLower Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue", "False")
                    Return False
                End If
            End If
        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction correctCriteriaValue de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_correctCriteriaValue_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue")
            Throw oWAExcept
        Finally
            ' libération 
            oRangeF1 = Nothing
            oRangeF2 = Nothing
            oRangeF3 = Nothing
            oRangeF4 = Nothing
            oRangeF5 = Nothing
            oRangeF6 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaValue", "True")
        Return True
    End Function

    ' correctCriteriaResult
    Private Function correctCriteriaResult(ByVal oSheet As XL.Worksheet) As Boolean
        ' Checks the cells of the column that correctCriteriaValue did not grade. When H1+I1
        ' matches Var_CriteriaField1, I2+I3 is checked; otherwise H2+H3 is checked. The
        ' concatenated text must equal Var_CriteriaResult exactly. Unlike the other checks it is
        ' case-sensitive, and numeric cells are turned into text by Double.ToString in the current
        ' culture.
        Dim oRangeF1, oRangeF2, oRangeF3, oRangeF4, oRangeF5, oRangeF6 As XL.Range
        oRangeF1 = Nothing
        oRangeF2 = Nothing
        oRangeF3 = Nothing
        oRangeF4 = Nothing
        oRangeF5 = Nothing
        oRangeF6 = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "correctCriteriaResult")
        Try
            ' définition des ranges
            oRangeF1 = oSheet.Range("H1", Type.Missing)
            oRangeF2 = oSheet.Range("H2", Type.Missing)
            oRangeF3 = oSheet.Range("H3", Type.Missing)
            oRangeF4 = oSheet.Range("I1", Type.Missing)
            oRangeF5 = oSheet.Range("I2", Type.Missing)
            oRangeF6 = oSheet.Range("I3", Type.Missing)

            ' This condition matches the one in correctCriteriaValue, so the two methods always
            ' pick opposite columns of the same sheet.
            If oRangeF1.Value(Type.Missing).ToString.ToLower + oRangeF4.Value(Type.Missing).ToString.ToLower = Resources.GetStringValue("Var_CriteriaField1") Then
                ' Test
                If oRangeF5.Value(Type.Missing) Is Nothing Or oRangeF6.Value(Type.Missing) Is Nothing Then
                    ' Both result cells must be filled before their text is concatenated.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaResult", "False")
                    Return False
                ElseIf oRangeF5.Value(Type.Missing).ToString + oRangeF6.Value(Type.Missing).ToString <> Resources.GetStringValue("Var_CriteriaResult") Then
                    ' For example, I2 "10" and I3 "20" give "1020", which must equal
                    ' Var_CriteriaResult character for character.
                    Return False
                End If
            Else
                ' Test
                If oRangeF2.Value(Type.Missing) Is Nothing Or oRangeF3.Value(Type.Missing) Is Nothing Then
                    ' When Var_CriteriaField1 does not match, the result is read from column H,
                    ' under the first field name.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaResult", "False")
                    Return False
                ElseIf oRangeF2.Value(Type.Missing).ToString + oRangeF3.Value(Type.Missing).ToString <> Resources.GetStringValue("Var_CriteriaResult") Then
                    ' The comparison is exact text, so a cell formatted differently in Excel still
                    ' compares by the text form of its stored value.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaResult", "False")
                    Return False
                End If

            End If

        Catch oWAExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaResult")
            Throw
        Catch oExcept As Exception
            Dim oWAExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction correctCriteriaResult de la classe : " & Me.GetType.ToString, oExcept)
            oWAExcept.ErrorNumber = CInt(enuExceptionNumber.AU4x4607_correctCriteriaResult_Error)
            Trace.TraceError("Error : " & oWAExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaResult")
            Throw oWAExcept
        Finally
            ' libération 
            oRangeF1 = Nothing
            oRangeF2 = Nothing
            oRangeF3 = Nothing
            oRangeF4 = Nothing
            oRangeF5 = Nothing
            oRangeF6 = Nothing
        End Try
        ' Reached only when the chosen pair matches Var_CriteriaResult. This is the last gate
        ' before Test awards 100.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "correctCriteriaResult", "True")
        Return True
    End Function

#End Region

End Class
