' Grades one spreadsheet exercise: it copies a source workbook into a working folder, opens it in
' Excel, checks the workbook is ready to be graded, scores the formula the user entered in B11 of
' the first sheet, then closes files and restores the user's Excel parameters. The base manager's
' phases are overridden, and each returns a ReadyState whose non-Ok value ends that phase early.
' PreInit saves the user parameters into a field that TestComplete later hands back, so those two
' phases share that state. Test calls two private checks: one compares B11's value with the sum of
' B5 to B10, the other requires the formula to be a plain chain of additions. A failed grade is
' reported as a zero score with an Ok state, and exceptions are left for faults.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports System.Activator
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Each override uses the same frame: opening and closing trace calls, a
''' WindowsApplicationException rethrown unchanged, and any other exception wrapped in a
''' WindowsApplicationException that carries this class's error number for that method.
''' </summary>
Friend Class AU4x4111
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per method that can fail, so a logged error
    ''' shows which method of this class raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4111_PreInit_Error = 2004870
        AU4x4111_Init_Error = 2004871
        AU4x4111_InitComplete_Error = 2004872
        AU4x4111_PreTest_Error = 2004873
        AU4x4111_Test_Error = 2004874
        AU4x4111_TestComplete_Error = 2004875
        AU4x4111_ResultB11OK_Error = 2004876
        AU4x4111_ResultOKWithoutToolAutoSum_Error = 2004879
    End Enum

#End Region

#Region "Constants"
#End Region

#Region "Constructor"

#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Folder set used by every phase: SourceFilePath is where the exercise files come from, and
    ''' Paths(Resources) yields the working folder the copy is opened from and later closed in.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

#End Region

#Region "Variables"

#End Region

#Region "Methods"


#Region "  Public methods"

    ''' <summary>
    ''' Excel user parameters captured in PreInit and passed back in TestComplete; stays Nothing if
    ''' PreInit returned early on the application check or failed before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Returns the validation state unchanged when the application check is not Ok, which skips the
    ''' common tasks and the parameter save; on success, the base PreInit supplies the final state.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim osrTemp As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If osrTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return osrTemp
            End If


            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)



            ''INITIALISATIONS DES VARIABLES UTILISEES POUR REMETTRE LES PARAMETRES INITIAUX EN FIN D'EXERCICE
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged before it is
            ' rethrown, so only WindowsApplicationException leaves the protected block.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the exercise file into the working folder and opens the copy, not the source, so the
    ''' user's edits land only in the file that PreTest later looks up by the same path.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFilesInfos As FileInfos
        Dim oFoldersInfos As FolderInfos
        Dim oWbkFileWork As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Initialisation des Structures de contrôles 
            oFoldersInfos = New FolderInfos

            'Initialisation Des répertoires source et destination
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination comes from Paths(Resources); PreTest and TestComplete rebuild the
            ' same folder through the same call, so changing it here alone would make them look in
            ' a different place.
            oFoldersInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One FileInfos pairs the source name with the destination name, so the copy can be
            ' renamed as it is copied; only this single pair is added to the list.
            oFilesInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                            Me.Resources.GetStringValue("File_DestinationName_1"))

            oFoldersInfos.FileInfosList.Add(oFilesInfos)


            'Copie des fichiers dans le dossier du personnel
            FileSystem.FileCopy(oFoldersInfos)


            ' The path is normalized with GetFullPath after combining folder and file name, the
            ' same form PreTest builds when it looks the workbook up.
            oWbkFileWork = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath( _
                            Path.Combine(oFoldersInfos.DestinationFolder, _
                            Me.Resources.GetStringValue("File_DestinationName_1"))))


            oWbkFileWork.Activate()
            ' Comment indicators are switched off through an Excel Application property rather
            ' than a workbook setting, so the change applies to the whole Excel session.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not oWbkFileWork Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            ' FinalTasks receives the source folder and the exercise folder, which is built under
            ' the personal folder from JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath( _
                         Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the local references are cleared; the opened workbook stays open in Excel for
            ' the user to work in.
            oWbkFileWork = Nothing
            oFilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whichever workbook is active when at least one is open; after Init, that is the
    ''' activated copy unless the user switched. With no workbook open, nothing is saved.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first non-Ok state unchanged, so
    ''' this order decides which problem the user is told about first; when every check passes, the
    ''' base PreTest gives the result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oRreadyState As AssignedUnit.ReadyState
        Dim oWbkFileWork As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            oRreadyState = My.Component.PreTest.CommonTasks(Me.Resources)


            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If


            My.Component.ApplicationManager.Activate()

            oRreadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If

            ' oWbkFileWork is still Nothing here, and the checks after this one use whatever
            ' GetWorkBook leaves in it through its parameter. The lookup uses the same full path
            ' that Init opened.
            oRreadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWbkFileWork, Path.GetFullPath( _
                           Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If


            oRreadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If

            oRreadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWbkFileWork)

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If

            oRreadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWbkFileWork)

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If


            oRreadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWbkFileWork)

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If


            ' One-row table for IsValidCell: column 0 holds 1 and column 1 holds the address
            ' B5:B11, which covers the six input cells and the result cell graded in Test. A
            ' second row would need the first dimension enlarged, as in ovalidCells(1, 1).
            Dim ovalidCells(0, 1) As Object

            ovalidCells(0, 0) = 1
            ovalidCells(0, 1) = "B5:B11"

            oRreadyState = My.Component.PreTest.IsValidCell(Me.Resources, oWbkFileWork, ovalidCells)

            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If


            'Contrôle de la présence des objets 
            oRreadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWbkFileWork, 1, "D11")


            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If

            ' The same cell, D11, is checked again with 2 instead of 1 as the third argument; both
            ' calls must return Ok for PreTest to go on.
            oRreadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWbkFileWork, 2, "D11")


            If oRreadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRreadyState
            End If
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally

            ' Clears only the local reference; the workbook stays open, and Test reads
            ' ActiveWorkbook rather than this variable.
            oWbkFileWork = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades B11 through a chain of checks. The first failing check sets score 0 and a message
    ''' from the keys Html_Response_A to Html_Response_E. Every graded outcome, pass or fail,
    ''' returns an Ok state; only faults surface as exceptions.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState


        Dim oWbkFileWork As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWsSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRangeResult As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oCommun As New Tools.Common

        ' A new Result replaces whatever the caller passed, so a fault thrown later leaves the
        ' caller holding this empty Result rather than an old one.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Read before the opening trace and outside the Try, so a failure here is not wrapped with
        ' the Test error number.
        oWbkFileWork = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Vérif résultat B11
            oWsSheet = oWbkFileWork.Sheets(1)
            oRangeResult = oWsSheet.Range("B11")

            ' Text is the cell's displayed text, so an empty display means nothing was entered and
            ' none of the later checks run.
            If (oRangeResult.Text()).ToString = "" Then

                'Pas de données

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Resources.GetStringValue("Html_Response_A"))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oRangeResult.HasFormula.Equals(False) Then

                '** le resultat ne doit pas etre en valeur **
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Resources.GetStringValue("Html_Response_B"))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf oCommun.isErrorFormula(oRangeResult, Me.Resources) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Resources.GetStringValue("Html_Response_C"))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not ResultB11OK(oWsSheet, oRangeResult) Then

                ' The sum check runs only after the empty, formula and error checks, so
                ' ResultB11OK only receives a cell that holds a formula not flagged as an error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Resources.GetStringValue("Html_Response_D"))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


                'l'exercice ne doit pas etre realisée avec l'outil AutoSomme
            ElseIf Not ResultOKWithoutToolAutoSum(oRangeResult) Then

                ' Reached only when the value is right; a correct value built with a function such
                ' as SUM still fails here and gets message E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", Resources.GetStringValue("Html_Response_E"))
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


            Else
                ' Full marks require all five checks to pass; the trace after the Try then closes
                ' with Ok.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If


        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            oWbkFileWork = Nothing
            oWsSheet = Nothing
            oRangeResult = Nothing
            oCommun = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleanup runs in this order: common tasks, edit-mode check, closing the working file, closing
    ''' other files, restoring the saved user parameters, then closing any files left in the working
    ''' and template folders. A non-Ok state at any checked step stops the sequence, so every later
    ''' step, including the parameter restore, is skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A Fin state still closes the files in the Jalralor folders before returning. If
                ' that closing fails, its state is returned in place of Fin.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim oReadyStateEnd As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyStateEnd.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateEnd
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            ' The state returned by CloseWorkingFile is not examined, so the sequence moves on to
            ' CloseOtherFiles whatever it reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The parameter restore comes only after this step returns Ok; if it does not,
            ' pioUserParameters is never passed back.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres utilisateur initiaux
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            '5.6. Fermeture de fichiers "de secours" --------------------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If




        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every checked step returned Ok; the base TestComplete then gives the
        ' final state.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private methods"


    ''' <summary>
    ''' Adds the numeric values of B5 to B10 and compares the total with B11's value as Doubles,
    ''' using exact equality; non-numeric cells in the range are skipped rather than causing a
    ''' failure. Example: B5 to B10 holding 10, 20, text, 5, 0 and 15 sum to 50, so B11 must
    ''' evaluate to exactly 50. A B11 value that CDbl cannot convert throws, and the exception is
    ''' wrapped with the ResultB11OK error number.
    ''' </summary>
    Private Function ResultB11OK(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet, _
                               ByVal oRAnge As Microsoft.Office.Interop.Excel.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ResultB11OK")
        Try

            Dim ResultatCell As Double = 0

            ' Row 11 is left out because it holds the result being checked; rows 5 to 10 are the
            ' six input rows.
            For i As Integer = 5 To 10 'Commence à 5 : lignes 1à 4 dans le tableau 
                If IsNumeric(oSheet.Range("B" & i).Value) Then
                    ResultatCell = ResultatCell + oSheet.Range("B" & i).Value
                End If
            Next


            If CDbl(oRAnge.Value) <> ResultatCell Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK", "False")
                Return False
            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultB11OK du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_ResultB11OK_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK")
            Throw oEx
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultB11OK", "True")
        Return True

    End Function


    ''' <summary>
    ''' Accepts B11's formula when it matches the Var_FormulaB11 resource, ignoring case. Otherwise
    ''' the formula must be exactly six terms joined by +, each one of B5 to B10 written in upper
    ''' case with no $ and no spaces.
    ''' </summary>
    Private Function ResultOKWithoutToolAutoSum(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum")
        Try

            If ((oRange.Formula).ToString).ToUpper() <> Me.Resources.GetStringValue("Var_FormulaB11").ToUpper() Then


                Dim resultFormula As String

                ' Every = is removed, not only the leading one. Example: =B5+B6+B7+B8+B9+B10
                ' becomes B5+B6+B7+B8+B9+B10, which splits into six terms, so UBound is 5 and the
                ' count check passes; =SUM(B5:B10) gives a single term with UBound 0, and the
                ' method returns False.
                resultFormula = Replace((oRange.Formula).ToString(), "=", "")

                '1 - Split of the string in tab
                Dim tab() As String = Split(resultFormula, "+")

                '3 -Vérif Que le string contient les 5 + : 
                If UBound(tab) <> 5 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum", "False")
                    Return False
                End If

                '4 - Contrôle des éléments de la fonction 
                For j As Integer = 0 To UBound(tab)

                    ' The comparison is exact and case-sensitive, so $B$5, or B5 followed by a
                    ' space, does not match. Each term is checked only against the six allowed
                    ' names, not for being distinct from the other terms.
                    If tab(j) <> "B5" _
                        And tab(j) <> "B6" And tab(j) <> "B7" _
                        And tab(j) <> "B8" And tab(j) <> "B9" _
                        And tab(j) <> "B10" Then

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum", "False")
                        Return False
                    End If

                Next


            End If

        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultOKWithoutToolAutoSum du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4111_ResultOKWithoutToolAutoSum_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum")
            Throw oEx
        End Try

        'Réponse CORRECT
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultOKWithoutToolAutoSum", "True")
        Return True

    End Function

#End Region

#End Region

End Class
