Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Each phase follows the same pattern. It traces its start, returns the first non-Ok ReadyState
''' from its checks, rethrows a WindowsApplicationException unchanged, wraps any other exception
''' with its own error number, and traces its end on every exit.
''' </summary>
Class AU4x4407
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    '************************************************************************************************************************************
    ' Exception Numbers 2005249 - 
    '************************************************************************************************************************************

    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Later members take consecutive values: Init_Error is 2005250, InitComplete_Error
        ''' 2005251, PreTest_Error 2005252, Test_Error 2005253 and TestComplete_Error 2005254.
        ''' Inserting or reordering a member shifts every number after it.
        ''' </summary>
        AU4x4407_PreInit_Error = 2005249
        AU4x4407_Init_Error
        AU4x4407_InitComplete_Error
        AU4x4407_PreTest_Error
        AU4x4407_Test_Error
        AU4x4407_TestComplete_Error
    End Enum

    '------------------------------------------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    '************************************************************************************************************************************
    ' Variables Globales
    '************************************************************************************************************************************

    Private pioUserParameters As Tools.UserParameters

    '************************************************************************************************************************************
    ' Properties
    '************************************************************************************************************************************

    Protected Property Paths() As Component.Paths
        Get
            ' This casts the base field pioPaths. If the field holds some other type, every use of
            ' Paths throws InvalidCastException.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    '************************************************************************************************************************************
    '	Procedure: Prétraitements qui seront effectués avant le lancement de la méthode Init
    '************************************************************************************************************************************

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        '--- Ecriture de la trace d'appel de la fonction -------

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Each early return calls FinTrace itself, because the FinTrace after End Try runs only
        ' when the Try block completes.
        Try

            '--- Préparation à l'initialisation de la classe ------

            Dim rsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            rsResult = My.Component.PreInit.IsValidApplication(resources)

            ' An early return here skips CommonTasks and SaveParamUser, so pioUserParameters keeps
            ' whatever it held before.
            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                '--- Exécution de la fonction -------

                Return rsResult


            End If

            ' This must run before SaveParamUser so that both happen before Init changes the
            ' comment indicator and window state. The saved parameters are handed back to
            ' RestoreParamUser in TestComplete.
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName)

            '--- Sauvegarde la configuration utilisateur ------

            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(resources, paths.SourceFilePath)


        Catch ex As WindowsApplicationException

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' An exception that is already a WindowsApplicationException is rethrown as it is. Its
            ' ErrorNumber and stack are kept, and it is not logged again here.
            Throw

        Catch ex As System.Exception

            ' Any other exception is wrapped, with the original kept as InnerException. It is
            ' tagged with this phase's error number and logged before being thrown.
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x4407_PreInit_Error

            Trace.TraceError("Error : " & myEx.ToString)

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw myEx

        End Try

        '--- Ecriture de la trace de fin de la fonction -------

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        '--- Exécution de la fonction -------

        Return MyBase.PreInit

    End Function

    '************************************************************************************************************************************
    '	Procedure: Initialisation de la classe
    '************************************************************************************************************************************

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim fiInfos As FileInfos
        Dim foInfos As FolderInfos
        Dim wkWorkBook As Microsoft.Office.Interop.Excel.Workbook

        wkWorkBook = Nothing

        '--- Ecriture de la trace d'appel de la fonction -------

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            '--- Initialisation de la classe ------

            foInfos = New FolderInfos
            foInfos.SourceFolder = paths.SourceFilePath
            ' Paths is indexed by resources to get the destination folder. PreTest and
            ' TestComplete use the same expression, so the workbook must be copied to, opened from
            ' and looked up in this one folder under File_DestinationName_1.
            foInfos.DestinationFolder = paths(resources)

            'Initialisation du classeur source

            fiInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            foInfos.FileInfosList.Add(fiInfos)

            ' The copy must finish before Workbooks.Open. The learner works on the copy in the
            ' destination folder, and the source file is never opened.
            FileSystem.FileCopy(foInfos)

            ' A full path is passed so that the file is found no matter which folder the
            ' application treats as current.
            wkWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(foInfos.DestinationFolder, resources.GetStringValue("File_DestinationName_1"))))
            'Rend actif le classeur ouvert
            wkWorkBook.Activate()

            'Masque les commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Maximise la fenêtre Excel
            If Not wkWorkBook Is Nothing Then
                ' ActiveWindow belongs to the workbook activated just above, so this step depends
                ' on Activate running first.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '---- Taches d'achèvement de l'initialisation ----

            My.Component.Init.FinalTasks(resources, _
                                         paths.SourceFilePath, _
                                         System.IO.Path.GetFullPath(System.IO.Path.Combine(paths.PersonalFolder, resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As System.Exception

            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x4407_Init_Error

            Trace.TraceError("Error : " & myEx.ToString)

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw myEx

        Finally

            ' Clearing these variables only drops the .NET references. The workbook stays open in
            ' the application for the learner.
            wkWorkBook = Nothing
            fiInfos = Nothing
            foInfos = Nothing

        End Try

        '--- Ecriture de la trace de fin de la fonction -------

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        '--- Exécution de la fonction -------

        Return MyBase.Init

    End Function

    '************************************************************************************************************************************
    '	Procedure: Actions a effectuer une fois que la méthode Init est effectuée	
    '************************************************************************************************************************************

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '--- Ecriture de la trace d'appel de la fonction -------

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '--- Taches de post-initialisation ------

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' This is skipped when no workbook is open, since ActiveWorkbook would then be
                ' Nothing. Otherwise the active workbook is saved, whichever one that is.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch ex As WindowsApplicationException

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As System.Exception

            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x4407_InitComplete_Error

            Trace.TraceError("Error : " & myEx.ToString)

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw myEx

        End Try

        '--- Ecriture de la trace de fin de la fonction -------

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        '--- Exécution de la fonction -------

        Return MyBase.InitComplete

    End Function

    '************************************************************************************************************************************
    '	Procedure: Prétraitements qui seront effectués avant le lancement de la méthode Test
    '************************************************************************************************************************************

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim rsResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wkWorkBook As Microsoft.Office.Interop.Excel.Workbook

        wkWorkBook = Nothing

        '--- Ecriture de la trace d'appel de la fonction -------

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks run in a fixed order, and the first non-Ok result is returned unchanged.
            ' Later checks do not run after that.
            rsResult = My.Component.PreTest.CommonTasks(resources)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Vérifie que l'on est en mode édition

            rsResult = My.Component.PreTest.IsInEditMode(resources)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            ' wkWorkBook is Nothing until this call. Every check after this one receives it, so
            ' none of them can move above this line.
            rsResult = My.Component.PreTest.GetWorkBook(resources, wkWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(paths(resources), resources.GetStringValue("File_DestinationName_1"))))

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            ' This check is made by file name, not through wkWorkBook.
            rsResult = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            rsResult = My.Component.PreTest.IsWorkBookActive(resources, wkWorkBook)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            'Actions spécifiques au test
            '***************************

            rsResult = My.Component.PreTest.IsSheetNumberOK(resources, wkWorkBook)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            rsResult = My.Component.PreTest.IsSheetsNameOK(resources, wkWorkBook, 0)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            rsResult = My.Component.PreTest.IsCommentOK(resources, wkWorkBook, 1, "I9")

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            rsResult = My.Component.PreTest.IsChartOK(resources, wkWorkBook, 1)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            rsResult = My.Component.PreTest.SeriesNb4OK(resources, wkWorkBook, 1)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

        Catch ex As WindowsApplicationException

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As System.Exception

            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x4407_PreTest_Error

            Trace.TraceError("Error : " & myEx.ToString)

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw myEx

        Finally

            ' This drops only the reference. The workbook stays open for Test.
            wkWorkBook = Nothing

        End Try

        '--- Ecriture de la trace de fin de la fonction -------

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        '--- Exécution de la fonction -------

        Return MyBase.PreTest

    End Function

    '************************************************************************************************************************************
    '	Procedure: Test
    '************************************************************************************************************************************

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myWorkBook As Microsoft.Office.Interop.Excel.Workbook

        Dim wsWorkSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim coChart As Microsoft.Office.Interop.Excel.ChartObjects
        Dim ChChart As Microsoft.Office.Interop.Excel.Chart

        myWorkBook = Nothing
        wsWorkSheet = Nothing
        coChart = Nothing
        ChChart = Nothing

        ' A new Result is created before any check, so every return path and every exception
        ' leaves the caller with a fresh object rather than one it passed in.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This grades whichever workbook is active when Test runs.
        myWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        '--- Ecriture de la trace d'appel de la fonction -------

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' This takes the first sheet by position, not by name, because Excel collections start
            ' at 1. If that sheet is not a Worksheet, the conversion fails and the error is
            ' reported under AU4x4407_Test_Error.
            wsWorkSheet = myWorkBook.Sheets(1)

            coChart = wsWorkSheet.ChartObjects
            ' Only the first chart object on the first sheet is graded, and any other charts are
            ' ignored. HasLegend is checked before Legend is read, because reading Legend on a
            ' chart without a legend raises an error.
            ChChart = CType(coChart.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

            'Vérifie si le graphique possède une légende
            If ChChart.HasLegend = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' The third argument records which response key ended the test.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' A wrong answer still returns Ok. The failure is carried by result.Score and
                ' result.Message, and Ok only means the test itself ran.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Si la légende est placée de manière personnalisée
            If ChChart.Legend.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionCustom Then

                ' A custom position is checked before the general "not at the bottom" test. If the
                ' two checks were swapped, a custom legend would get Html_Response_C instead of
                ' Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Si la légende n'est pas placée en bas du graphique
            If ChChart.Legend.Position <> Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionBottom Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Grading is all or nothing. No legend gives A, a custom position gives B, any other
            ' position except bottom gives C, and each of these scores 0. A bottom legend scores
            ' 100.
            result.Score = 100
            result.Message = resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As System.Exception

            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x4407_Test_Error

            Trace.TraceError("Error : " & myEx.ToString)

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw myEx

        Finally

            ' These clear only the references. The workbook and chart stay as they are in the
            ' application.
            myWorkBook = Nothing
            wsWorkSheet = Nothing
            coChart = Nothing
            ChChart = Nothing

        End Try

        '--- Ecriture de la trace de fin de la fonction -------

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        '--- Exécution de la fonction -------

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '************************************************************************************************************************************
    '	Procedure: Actions a réaliser a la fin de l'exercice
    '************************************************************************************************************************************

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '--- Ecriture de la trace d'appel de la fonction -------

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim rsResult As Client.Plugin.Base.AssignedUnit.ReadyState

            rsResult = My.Component.TestComplete.CommonTasks(resources)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Undetermined is the only non-Ok state that triggers closing the exercise files.
                ' If that closing succeeds, the original rsResult is still returned, not Ok.
                If rsResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim fnResult As Client.Plugin.Base.AssignedUnit.ReadyState

                    ' The same folders are passed here as at the end of the normal path, so both
                    ' paths close files in the same places.
                    fnResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.paths(resources), Me.paths.TemplateFolder(resources), resources)

                    If fnResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        '--- Ecriture de la trace de fin de la fonction -------

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        '--- Exécution de la fonction -------

                        Return fnResult

                    End If
                End If

                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            ' Edit mode is checked again before any file is closed. If the check does not return
            ' Ok, the files and user settings are left as they are.
            rsResult = My.Component.PreTest.IsInEditMode(resources)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            ' The working file is closed first, then the other files, then the user settings are
            ' restored, and finally any files left in the exercise folders are closed.
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            rsResult = My.Component.TestComplete.CloseOtherFiles(resources)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

            ' This is reached only when CommonTasks, IsInEditMode and CloseOtherFiles all returned
            ' Ok. Any earlier return leaves pioUserParameters unused.
            My.Component.TestComplete.RestoreParamUser(resources, paths.SourceFilePath, Me.pioUserParameters)

            'Fermeture des classeurs restants

            rsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.paths(resources), Me.paths.TemplateFolder(resources), resources)

            If rsResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '--- Ecriture de la trace de fin de la fonction -------

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                '--- Exécution de la fonction -------

                Return rsResult

            End If

        Catch ex As WindowsApplicationException

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As System.Exception

            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x4407_TestComplete_Error

            Trace.TraceError("Error : " & myEx.ToString)

            '--- Ecriture de la trace de fin de la fonction -------

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw myEx

        End Try

        '--- Ecriture de la trace de fin de la fonction -------

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        '--- Exécution de la fonction -------

        Return MyBase.TestComplete

    End Function

End Class
