' Runs one Excel exercise through the assigned-unit lifecycle (PreInit, Init, InitComplete,
' PreTest, Test, TestComplete), overriding each phase of the base manager and returning a
' ReadyState whose non-Ok value ends the phase early. PreInit validates the host application and
' stores the user's Excel settings in pioUserParameters, which TestComplete later restores. Init
' copies the exercise workbook from the source folder to the destination folder and opens that
' copy. PreTest checks that the copy is open, visible and active, Test grades its sheet count and
' names, and TestComplete closes files and puts the settings back. Each phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception in one carrying that phase's
' error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports ICP = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports AU = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports AB = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.IO
Imports EO = Microsoft.Office.Interop.Excel
Friend Class AU4x4214
    Inherits AU.Manager
    ''' <summary>
    ''' Only the first member has an explicit value; the rest count up by one, so Init_Error is
    ''' 2005071 and isSheetRenamed_Error is 2005077. Inserting a member shifts every later number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4214_PreInit_Error = 2005070
        AU4x4214_Init_Error
        AU4x4214_InitComplete_Error
        AU4x4214_PreTest_Error
        AU4x4214_Test_Error
        AU4x4214_TestComplete_Error

        AU4x4214_isSheetName_Error
        AU4x4214_isSheetRenamed_Error
    End Enum


#Region "Enumerations"

#End Region

#Region "Variables membres"
    ''' <summary>
    ''' Written by PreInit and read by TestComplete. It stays Nothing if PreInit returned early or
    ''' threw before SaveParamUser.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as the Excel component Paths type. The CType throws
    ''' InvalidCastException if pioPaths holds an object of another type. Elsewhere Paths(resources)
    ''' is used as the destination folder for the working copy.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Constructeur par défaut
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Méthodes"


    ''' <summary>
    ''' Application validation comes first. If it is not Ok, its state is returned before any common
    ''' tasks run or parameters are saved, and the base PreInit is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AB.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AB.ReadyState = My.Component.PreInit.IsValidApplication(resources)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName)

            ' The saved parameters are the only state carried between phases; TestComplete hands
            ' them back to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(resources, Paths.SourceFilePath)

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its stack trace survives in
            ' the logged text.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


        ' Reached only when every step succeeded; the base result becomes this phase's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds a FolderInfos holding a single source/destination file pair, copies the file, then
    ''' opens the destination copy. The source file is never opened here.
    ''' </summary>
    Public Overrides Function Init() As AB.ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkBook As EO.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(resources) is the same expression PreTest and TestComplete use, so all three
            ' phases agree on where the working copy lives.
            oFolderInfos.DestinationFolder = Paths(resources)


            oFileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' Opens the copied file by its absolute path, built from the destination folder and
            ' the File_DestinationName_1 resource. PreTest rebuilds this exact path to find the
            ' workbook again.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()
            ' This application-wide display setting is changed here; restoring user settings is
            ' left to TestComplete.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = EO.XlCommentDisplayMode.xlNoIndicator


            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = EO.XlWindowState.xlMaximized
            End If

            ' Receives both the source path and the exercise folder under the personal folder.
            My.Component.Init.FinalTasks(resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, resources.JalralorExerciseFolder)))

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_Init_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            ' Only local references are cleared; the opened workbook stays open for the later
            ' phases.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active workbook when at least one workbook is open. With zero workbooks nothing is
    ''' saved and the base InitComplete still runs.
    ''' </summary>
    Public Overrides Function InitComplete() As AB.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, but the error number (2005072) tells the two phases
            ' apart.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks in a fixed order and returns the first state that is not Ok. The
    ''' order is common tasks, application activation, edit mode, locating the workbook, visibility,
    ''' then active status.
    ''' </summary>
    Public Overrides Function PreTest() As AB.ReadyState
        Dim oReadyState As AB.ReadyState
        Dim obookCurrent As EO.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(resources)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is activated before the edit-mode check, and that activation runs
            ' even if a later check fails.
            My.Component.ApplicationManager.Activate()


            oReadyState = My.Component.PreTest.IsInEditMode(resources)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Locates the workbook by the same full destination path Init opened. obookCurrent is
            ' then passed to IsWorkBookActive, so GetWorkBook must come first.
            oReadyState = My.Component.PreTest.GetWorkBook(resources, obookCurrent, IO.Path.GetFullPath(IO.Path.Combine(Paths(resources), resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Visibility is checked by file name only, not by the workbook reference.
            oReadyState = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(resources, obookCurrent)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        Finally
            obookCurrent = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the active workbook; result is always replaced with a new Result. Only a workbook
    ''' with exactly three sheets reaches the name checks. Four or more sheets give Html_Response_C
    ''' and fewer than three give Html_Response_A, both scoring 0. With three sheets, a sheet named
    ''' Var_SheetName2 gives B, a sheet outside names 1, 3 and 4 gives C, and otherwise the score is
    ''' 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As ICP.AssignedUnit.Result) As AB.ReadyState
        Dim oWorkBook As EO.Workbook = Nothing
        result = New ICP.AssignedUnit.Result
        ' Fetched before the Try, so a failure while reading ActiveWorkbook is not wrapped with
        ' Test_Error.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The upper bound is tested first: a five-sheet workbook returns C here and is never
            ' counted as too few or checked by name.
            If oWorkBook.Sheets.Count >= 4 Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AB.ReadyState(AB.ReadyState.EnuReadyState.Ok)
            End If

            If oWorkBook.Sheets.Count < 3 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AB.ReadyState(AB.ReadyState.EnuReadyState.Ok)
            End If


            ' Runs before isSheetRenamed on purpose. A sheet named Var_SheetName2 would also count
            ' as renamed, so this order makes B win over C.
            If isSheetName(oWorkBook) Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AB.ReadyState(AB.ReadyState.EnuReadyState.Ok)
            End If

            If isSheetRenamed(oWorkBook) Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AB.ReadyState(AB.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when there are three sheets, none named Var_SheetName2, and every name
            ' matches SheetName1, 3 or 4. Example: sheets named after resources 1, 3 and 4 in any
            ' order and any letter case score 100.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_Test_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AB.ReadyState(AB.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' If CommonTasks returns None, all files in the exercise folders are closed before that state
    ''' is returned. Any other non-Ok state is returned directly. A failed close returns the close's
    ''' state instead.
    ''' </summary>
    Public Overrides Function TestComplete() As AB.ReadyState
        Dim oReadyState As AB.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            oReadyState = My.Component.TestComplete.CommonTasks(resources)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = AB.ReadyState.EnuReadyState.None Then
                    Dim Operation As AB.ReadyState

                    Operation = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
                    If (Operation.ReadyState) <> AB.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Operation
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The same edit-mode check as PreTest, run again because files are about to be closed.
            oReadyState = My.Component.PreTest.IsInEditMode(resources)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Its return value is ignored, so a failure to close the working file does not stop
            ' the phase.
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(resources)

            If oReadyState.ReadyState <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Passes back the parameters PreInit saved. It runs only after the working and other
            ' files are closed.
            My.Component.TestComplete.RestoreParamUser(resources, Paths.SourceFilePath, pioUserParameters)

            ' The closing sweep runs on the normal path as well as on the None path above.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
            If (oReadyState.ReadyState) <> AB.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns True at the first sheet whose name equals the Var_SheetName2 resource. Both sides
    ''' are lowercased, so "Sheet" and "SHEET" match. An empty Sheets collection returns False. The
    ''' resource is read again on each iteration.
    ''' </summary>
    Private Function isSheetName(ByVal oworkbook As EO.Workbook) As Boolean
        Dim oWorkSheet As EO.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "isSheetName")
        Try

            For Each oWorkSheet In oworkbook.Sheets
                If oWorkSheet.Name.ToLower = resources.GetStringValue("Var_SheetName2").ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "isSheetName", "True")
                    Return True
                End If
            Next
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isSheetName")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isSheetName de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_isSheetName_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isSheetName")
            Throw wex
        Finally
            ' Clears the loop variable even when returning True from inside the loop, because
            ' Finally runs before the return completes.
            oWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isSheetName", "False")
        Return False

    End Function


    ''' <summary>
    ''' Returns True at the first sheet whose lowercased name differs from all three expected
    ''' resources (1, 3 and 4). Example: with sheets named after resources 1 and 3 plus one called
    ''' "Data", the third sheet triggers True. It returns False only if every sheet matches one of
    ''' the three.
    ''' </summary>
    Private Function isSheetRenamed(ByVal oworkbook As EO.Workbook) As Boolean
        Dim oWorkSheet As EO.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "isSheetRenamed")
        Try

            For Each oWorkSheet In oworkbook.Sheets
                ' VB's And does not short-circuit, so all three comparisons are evaluated for
                ' every sheet even after one has already matched.
                If oWorkSheet.Name.ToLower <> resources.GetStringValue("Var_SheetName1").ToLower And _
                oWorkSheet.Name.ToLower <> resources.GetStringValue("Var_SheetName3").ToLower And _
                oWorkSheet.Name.ToLower <> resources.GetStringValue("Var_SheetName4").ToLower Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "isSheetRenamed", "True")
                    Return True
                End If
            Next
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isSheetRenamed")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isSheetRenamed de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x4214_isSheetRenamed_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isSheetRenamed")
            Throw wex
        Finally
            oWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "isSheetRenamed", "False")
        Return False

    End Function

#End Region

End Class
