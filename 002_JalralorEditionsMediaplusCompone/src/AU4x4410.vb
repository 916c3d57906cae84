' Runs one Excel chart exercise through the assigned-unit phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the base manager and ending with the base
' implementation when nothing fails. PreInit saves the user's application parameters into
' pioUserParameters, and TestComplete restores them, so the two phases share that field and
' PreInit has to run first. Init copies the exercise file into the working folder and opens the
' copy, PreTest checks that workbook's state and structure, and Test grades the first chart on the
' first sheet as 0 or 100. Each phase passes a WindowsApplicationException through unchanged and
' wraps any other exception with its own error number. Each catch and early return closes the
' DebutTrace with a matching FinTrace.
Option Explicit On 
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports XL = Microsoft.Office.Interop.Excel


''' <summary>
''' Friend, so it can only be used inside its own assembly; the base manager's phase methods are
''' what it overrides.
''' </summary>
Friend Class AU4x4410
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Private Members "

    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Enumeration "
    ''' <summary>
    ''' One error number per phase, written to WindowsApplicationException.ErrorNumber when an
    ''' unexpected exception is wrapped; Test is 2005275, not 2005274, so the numbers are not
    ''' consecutive.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4410_PreInit_Error = 2005270
        AU4x4410_Init_Error = 2005271
        AU4x4410_InitComplete_Error = 2005272
        AU4x4410_PreTest_Error = 2005273
        AU4x4410_Test_Error = 2005275
        AU4x4410_TestComplete_Error = 2005276

    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get


        End Get
    End Property
    ''' <summary>
    ''' Typed view over the inherited pioPaths field; the CType cast fails at run time if pioPaths
    ''' holds some other Paths type.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Public Methods "
    ''' <summary>
    ''' Check if all dependencies are instanciated
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Défined value :
    ''' FeebleH (NA) ==> End training, not configured or unavayable 
    ''' Critical ==> End training, critical error
    ''' Error ==> End training, the exercise cannpt continue
    ''' Warning (NA) ==> Display a message box, the student can continu the exercise
    ''' InfoH (NA) ==> Message add in the training history
    ''' OK ==> The process continue 
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit below must call FinTrace with the same method name so the trace stays
        ' balanced.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '---------------------------------------------------------------------------------------------
            '---- 1 - Vérify Condition
            '---------------------------------------------------------------------------------------------
            Dim ResultState As AssignedUnit.ReadyState

            ' A non-Ok state from the application check is returned as it is, and the common tasks
            ' and parameter save are skipped.
            ResultState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ResultState
            End If

            '---------------------------------------------------------------------------------------------
            '---- 2 - Common Tasks
            '---------------------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Has to come after the application check, because TestComplete later restores
            ' whatever is stored here.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Only exceptions that are not already WindowsApplicationException reach this point;
            ' the original is kept as the inner exception and the phase number is attached.
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = CType(enuExceptionNumber.AU4x4410_PreInit_Error, Integer)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is returned only when every local step succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialize dependencies
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try so the Finally block can clear these references on both success
        ' and failure.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim SourceDestinationFolder As FolderInfos

        Dim XLWBExercice As XL.Workbook = Nothing

        Dim CopyFileInfos As FileInfos

        Try
            '---------------------------------------------------------------------------------------------
            '---- 1 - Activation Document
            '---------------------------------------------------------------------------------------------
            SourceDestinationFolder = New FolderInfos()
            ' The copy goes from the shared source folder into the folder that Paths.Item resolves
            ' from the resources; PreTest and TestComplete look in that same folder.
            SourceDestinationFolder.SourceFolder = Paths.SourceFilePath
            SourceDestinationFolder.DestinationFolder = Paths.Item(Resources)


            ' The source and destination names come from resources, so the copy can be renamed;
            ' PreTest later finds it with File_DestinationName_1, so that key must stay the same
            ' across phases.
            CopyFileInfos = New FileInfos((Resources.GetStringValue("File_SourceName_1")), Resources.GetStringValue("File_DestinationName_1"))
            SourceDestinationFolder.FileInfosList.Add(CopyFileInfos)

            ' The copy must finish before the Open call, which opens the destination file and not
            ' the source.
            FileSystem.FileCopy(SourceDestinationFolder)

            ' The full path built from the destination folder and destination name points at the
            ' student's working copy, not the original.
            XLWBExercice = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(SourceDestinationFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            CType(XLWBExercice, XL._Workbook).Activate()
            ' Turns off the comment indicator for the whole Excel application, not only this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XL.XlCommentDisplayMode.xlNoIndicator

            If XLWBExercice IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' This runs after the copy is open and active. It receives the source folder and
            ' the personal exercise folder built from JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
            '---------------------------------------------------------------------------------------------
            '---- n - Common Tasks
            '---------------------------------------------------------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = CType(enuExceptionNumber.AU4x4410_Init_Error, Integer)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewEx
        Finally
            ' Clearing the local references releases this method's hold on the Excel objects; the
            ' workbook itself stays open for the later phases.
            XLWBExercice = Nothing
            CopyFileInfos = Nothing
            SourceDestinationFolder = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the workbook is open and the final tasks have finished.
        Return MyBase.Init()
    End Function

    ''' <summary>
    '''Manage reinit of values before using it 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' The Count check keeps Save from being called on ActiveWorkbook when no workbook is
            ' open; otherwise the active workbook, normally the copy opened in Init, is saved as
            ' delivered.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()                                  ' Sauvegarde du fichier tel qu'il a été fourni par JALRALOR
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = CType(enuExceptionNumber.AU4x4410_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Prepare automatic test
    ''' </summary>
    ''' <remarks>Défined value :
    ''' FeebleH (NA) ==> End training, not configured or unavayable 
    ''' Critical ==> End training, critical error
    ''' Error ==> End training, the exercise cannot continue
    ''' Warning (NA) ==> Display a message box, the student can continu the exercise
    ''' InfoH (NA) ==> Message add in the training history
    ''' OK ==> The process continue 
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' XLWBExercice is filled ByRef by GetWorkBook and then shared by the later checks.
        Dim XLWBExercice As XL.Workbook = Nothing
        Dim ResultState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '---------------------------------------------------------------------------------------------
            '---- 1 - Vérify Condition
            '---------------------------------------------------------------------------------------------
            ResultState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order and stop at the first non-Ok state, which is
            ' returned unchanged as the verdict.
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ' Excel is brought to the front before the edit-mode check and before the workbook is
            ' looked up.
            My.Component.ApplicationManager.Activate()

            ' Checked before any workbook access, since Excel's object model can reject calls
            ' while a cell is being edited.
            ResultState = My.Component.PreTest.IsInEditMode(Resources)
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ' Must succeed before any check below that takes XLWBExercice, because a failed lookup
            ' may leave it Nothing.
            ResultState = My.Component.PreTest.GetWorkBook(Resources, XLWBExercice, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            '---- Vérification si le classeur est caché
            ResultState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ' The workbook has to be the active one, because Test reads ActiveWorkbook and not the
            ' reference found here.
            ResultState = My.Component.PreTest.IsWorkBookActive(Resources, XLWBExercice)
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            '---- Verif d'une modif du nombre de feuilles
            ResultState = My.Component.PreTest.IsSheetNumberOK(Resources, XLWBExercice)
            ' The sheet count is checked before the sheet names and before sheet 1 is indexed by
            ' the comment and chart checks.
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ' The argument 0 is passed through to IsSheetsNameOK as it stands.
            ResultState = My.Component.PreTest.IsSheetsNameOK(Resources, XLWBExercice, 0)
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ' Sheet index 1 and cell I9 name where the comment check looks; the chart checks below
            ' also use sheet 1.
            ResultState = My.Component.PreTest.IsCommentOK(Resources, XLWBExercice, 1, "I9")
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ' Checks the chart on sheet 1 first; the series-count check then runs only if a chart
            ' passes.
            ResultState = My.Component.PreTest.IsChartOK(Resources, XLWBExercice, 1)
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

            ResultState = My.Component.PreTest.SeriesNb5OK(Resources, XLWBExercice, 1)
            If ResultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ResultState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = CType(enuExceptionNumber.AU4x4410_PreTest_Error, Integer)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewEx
        Finally
            XLWBExercice = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is returned only after all the listed checks gave Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Manage automatic test : give a note to student's app
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim XLWBExercice As XL.Workbook = Nothing
        Dim XLWSGraph As XL.Worksheet = Nothing

        Dim XLCObjets As XL.ChartObjects = Nothing
        Dim XLCChart1 As XL.Chart = Nothing

        Dim XLCChartGroupe1 As XL.ChartGroup = Nothing

        ' A new Result is assigned before anything can fail, so the caller's ByRef argument never
        ' keeps an old score.
        result = New AssignedUnit.Result

        ' Read from ActiveWorkbook outside the Try, which relies on PreTest having already
        ' confirmed that the exercise workbook is active.
        XLWBExercice = My.Component.ApplicationManager.Application.ActiveWorkbook   '--- Mode Ctrl -- Fichier jalralor
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            '---- On le doit !!!! Le tableau de fichier s'incrémente 

            '---------------------------------------------------------------------------------------------
            '---- 1 - Set object Chart et Series
            '---------------------------------------------------------------------------------------------
            XLWSGraph = CType(XLWBExercice.Sheets.Item(1), XL.Worksheet)
            ' Sheet 1, chart object 1 and chart group 1 are hard-coded; PreTest's sheet and chart
            ' checks are what make these indexes safe to use.
            XLCObjets = CType(XLWSGraph.ChartObjects, XL.ChartObjects)
            XLCChart1 = CType(XLCObjets.Item(1), XL.ChartObject).Chart
            ' Only the first chart group is graded, so bars placed in another group are not looked
            ' at.
            XLCChartGroupe1 = CType(XLCChart1.ChartGroups, XL.ChartGroups).Item(1)

            '---- 2 - Opérations vers le graphique
            '---------------------------------------------------------------------------------------------
            If XLCChartGroupe1.Overlap >= 0 Then
                ' Any Overlap of zero or more fails; only a negative Overlap, which leaves a gap
                ' between bars in a category, moves on to the next check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---- 5 - Contrôle Série 1
            '---------------------------------------------------------------------------------------------
            If XLCChartGroupe1.GapWidth >= CInt(Resources.GetStringValue("Var_GapWidth")) Then
                ' GapWidth must be strictly below the resource value; for example, with
                ' Var_GapWidth at 150, a GapWidth of 150 fails and 149 passes. CInt throws if the
                ' resource is not numeric, and that exception is wrapped as a Test error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when Overlap is negative and GapWidth is under the threshold; for
            ' example, Overlap -20 with GapWidth 50 against a threshold of 150 scores 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = CType(enuExceptionNumber.AU4x4410_Test_Error, Integer)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NewEx
        Finally
            ' Only the local references are cleared; the chart and the workbook stay open in
            ' Excel.
            XLWBExercice = Nothing
            XLWSGraph = Nothing

            XLCObjets = Nothing
            XLCChart1 = Nothing

            XLCChartGroupe1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' A failing answer also returns Ok, because the grade is carried by result.Score and
        ' result.Message and not by the ready state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Free the allocation of manual test
    ''' </summary>
    ''' <remarks>Défined value :
    ''' FeebleH (NA) ==> End training, not configured or unavayable 
    ''' Critical ==> End training, critical error
    ''' Error ==> End training
    ''' Warning (NA) ==> Display a message box
    ''' InfoH (NA) ==> Message add in the training history
    ''' OK ==> The process continue 
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ResultVerif As AssignedUnit.ReadyState

            ' Any non-Ok result ends the phase early, but a None state first tries to close every
            ' file in the working and template folders.
            ResultVerif = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ResultVerif.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ResultVerif.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyState As AssignedUnit.ReadyState

                    ' A failure of this cleanup is returned in place of the None state; if cleanup
                    ' gives Ok, the None state is still returned.
                    ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The base TestComplete and parameter restore are skipped on this path.
                Return ResultVerif
            End If

            '---------------------------------------------------------------------------------------------
            '---- 1 - Vérify Condition
            '---------------------------------------------------------------------------------------------
            ResultVerif = My.Component.PreTest.IsInEditMode(Resources)
            ' Files are not closed while Excel is in edit mode, which could block the close calls.
            If ResultVerif.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultVerif
            End If
            ' Closes the first working file, the exercise copy, before other workbooks are closed;
            ' its result is not checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)  ' Close jalralor file

            ' A non-Ok result returns before RestoreParamUser, so the saved user parameters are
            ' not restored on this path.
            ResultVerif = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ResultVerif.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultVerif
            End If

            ' Gives back the Excel settings saved in PreInit; if PreInit never filled
            ' pioUserParameters, Nothing is passed here.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            '---------------------------------------------------------------------------------------------
            '---- 2 - Others Tasks
            '---------------------------------------------------------------------------------------------
            ResultVerif = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final folder cleanup runs after the parameters are restored, and its failure
            ' state is returned as it is.
            If ResultVerif.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ResultVerif
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = CType(enuExceptionNumber.AU4x4410_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & NewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every close and restore step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region
End Class
