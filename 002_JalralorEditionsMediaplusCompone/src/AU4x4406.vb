' Runs one Excel exercise through the host's assigned-unit lifecycle. PreInit checks the Office
' application and saves the user's settings. Init copies the exercise workbook into the working
' folder and opens it, and InitComplete saves it. PreTest runs ordered gates before anything is
' graded, Test grades the fonts and category labels of the first chart on the first sheet, and
' TestComplete closes the files and restores the saved settings. The user parameters captured in
' PreInit are the only state this class carries between phases, besides the paths and resources
' held by the base. Each phase brackets its work with begin and end trace calls and wraps
' unexpected exceptions with its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports Office = Microsoft.Office.Core
Imports System.IO

''' <summary>
''' The base Manager supplies Resources, the paths field and a default result for each phase; every
''' override except Test returns the base result once its own steps have passed.
''' </summary>
Friend Class AU4x4406
  Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "

  ''' <summary>
  ''' There is one number per phase plus one for LabelOK, and each catch-all handler stamps its own
  ''' value on the wrapped exception, so the number alone tells which step failed.
  ''' </summary>
  Friend Enum enuExceptionNumber
    AU4x4406_PreInit_Error = 2005242
    AU4x4406_Init_Error = 2005243
    AU4x4406_InitComplete_Error = 2005244
    AU4x4406_PreTest_Error = 2005245
    AU4x4406_Test_Error = 2005246
    AU4x4406_TestComplete_Error = 2005247
    AU4x4406_LabelOK_Error = 2005248
  End Enum

#End Region

#Region " Variables privées "

  ''' <summary>
  ''' SaveParamUser fills this in PreInit and TestComplete hands it back to RestoreParamUser. If
  ''' PreInit returned early at the application check, it was never assigned.
  ''' </summary>
  Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

#End Region

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Reinterprets the base paths field as the Excel component's Paths type; CType throws
  ''' InvalidCastException if the base holds another type. The setter writes straight to the base
  ''' field, so both views share one value.
  ''' </summary>
  Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
    Get
      Return CType(MyBase.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
    End Get
    Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
      MyBase.pioPaths = Value
    End Set
  End Property

  ''' <summary>
  ''' When the application check is not Ok, its state is returned at once, and the common tasks and
  ''' the settings snapshot are skipped.
  ''' </summary>
  Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

    Try

      'Recherche de la version d'Office
      Dim ReadyStateObj = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(Me.Resources)
      If ReadyStateObj.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return ReadyStateObj
      End If

      Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

      ' The snapshot is taken after the application is known to be valid and before Init opens the
      ' exercise and changes Excel's display settings.
      Me.pioUserParameters = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      ' An application exception already carries its own error number, so it is rethrown unchanged
      ' once the trace is closed; only other exceptions are wrapped below, and every phase repeats
      ' this pattern.
      TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

      Throw

    Catch objExcept As Exception
      ' The caught exception becomes the inner exception, so its message and stack stay inside the
      ' wrapper the host receives.
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_PreInit_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

      Throw objExcept2

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

    Return MyBase.PreInit

  End Function

  ''' <summary>
  ''' Copies the exercise file, opens the copy and prepares the Excel window; nothing is graded
  ''' here.
  ''' </summary>
  Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    Dim fileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
    Dim folderInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
    Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

    Try

      ' One source-to-destination pair is queued: File_SourceName_1 in the source folder is copied
      ' as File_DestinationName_1 into the folder that Paths yields for these resources.
      folderInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      folderInfo.SourceFolder = Me.Paths.SourceFilePath
      folderInfo.DestinationFolder = Me.Paths(Me.Resources)

      fileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
      folderInfo.FileInfosList.Add(fileInfo)

      Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

      ' The copy is opened, not the source file, so the learner's edits land on the file in the
      ' destination folder.
      objWorkbook = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(folderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

      objWorkbook.Activate()
      ' DisplayCommentIndicator is an Application property, so hiding the indicators affects every
      ' workbook open in that Excel instance, not only the exercise.
      Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

      ' After Activate, the active window is the one belonging to the workbook just opened, so
      ' that is the window maximized.
      If Not (objWorkbook Is Nothing) Then Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

      ' The exercise folder is combined under the personal folder and made absolute before being
      ' passed along with the source path.
      Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

      Throw

    Catch objExcept As Exception
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_Init_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

      Throw objExcept2

    Finally

      ' Only the local references are cleared; the workbook stays open in Excel for the learner to
      ' work on.
      objWorkbook = Nothing
      fileInfo = Nothing
      folderInfo = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

    Return MyBase.Init

  End Function

  ''' <summary>
  ''' Saves whichever workbook is active when this runs, which need not be the copy Init opened if
  ''' focus has moved.
  ''' </summary>
  Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

    Try

      ' With no workbook open there is nothing active to save, so the count guard makes the phase
      ' a no-op instead of an error.
      If (Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Count > 0) Then
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
      End If

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

      Throw

    Catch objExcept As Exception
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_InitComplete_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

      Throw objExcept2

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

    Return MyBase.InitComplete

  End Function

  ''' <summary>
  ''' objWorkbook starts as Nothing and is first passed to GetWorkBook; every later gate uses the
  ''' same variable, so GetWorkBook must stay ahead of them.
  ''' </summary>
  Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
    Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

    Try

      'Fermeture des fichiers dans le répertoire
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(Me.Resources)
      ' Every gate below returns the first state that is not Ok. The order matters: files are
      ' closed and edit mode is checked before any workbook is read.
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Activation de l'application 
      Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

      'Application en mode Edition
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Me.Resources)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Récupération du Document
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(Me.Resources, objWorkbook, System.IO.Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
      ' The workbook is looked up by the same full path that Init opened: the destination folder
      ' from Paths joined with File_DestinationName_1. Changing the folder lookup or that resource
      ' in only one of the two places makes this gate fail.
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      ' This check identifies the workbook by its file name rather than by the object found above.
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Est ce qu'un document est actif ?
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Est ce que le fichier n'a pas trop de feuille de calcul
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      ' The sheet-name check receives 0 while the comment, chart and series checks receive 1; what
      ' that argument selects is decided inside each helper.
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, 0)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Vérification que le commentaire existe dans la cellule.
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, 1, "I9")
      ' The sheet index and the address I9 are fixed here, so moving the comment in the exercise
      ' file means changing this call.
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Vérification du graphique de la feuille
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsChartOK(Me.Resources, objWorkbook, 1)
      ' The chart and series checks both look at sheet 1, the same sheet Test takes its first
      ' chart from.
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

      'Vérification du nombre de séries
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.SeriesNb4OK(Me.Resources, objWorkbook, 1)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return objReadyState
      End If

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

      Throw

    Catch objExcept As Exception
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_PreTest_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

      Throw objExcept2

    Finally
      'Libération de la mémoire
      objWorkbook = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

    Return MyBase.PreTest

  End Function

  ''' <summary>
  ''' Each failed check sets Score to 0 and a feedback message, then still returns Ok.
  ''' A wrong answer is a result, not a phase failure. The order of the checks decides which
  ''' message the learner sees.
  ''' </summary>
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim objWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim objChartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
    Dim objChartObject As Microsoft.Office.Interop.Excel.ChartObject = Nothing
    Dim objChart As Microsoft.Office.Interop.Excel.Chart = Nothing
    Dim objAxis As Microsoft.Office.Interop.Excel.Axis = Nothing

    ' A new Result replaces whatever the caller passed in, so no score or message from an earlier
    ' run carries over.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result
    ' Grades whichever workbook is active, not one looked up by path.
    objWorkbook = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook

    TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

    Try

      objWorksheet = objWorkbook.Sheets(1)

      objChartObjects = CType(objWorksheet.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects)
      ' Only the first chart object on the first sheet is graded. If the sheet has none, Item(1)
      ' throws, and that surfaces as the Test error rather than a score of 0.
      objChartObject = objChartObjects.Item(1)
      objChart = objChartObject.Chart

      ' Size and name are compared as text with resource strings. Size is numeric and ToString
      ' uses the current culture, so a size of 10.5 prints as "10,5" under a comma-decimal
      ' culture, and the resource must be written the same way. Or evaluates both sides.
      If objChart.ChartArea.Font.Size.ToString <> Resources.GetStringValue("Var_FontSizeChart") Or objChart.ChartArea.Font.Name.ToString <> Resources.GetStringValue("Var_FontChart") Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' The remaining checks all inspect the primary category axis.
      objAxis = objChart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary)
      ' For example, a chart whose area font is right but whose category labels are missing stops
      ' here with message A, before any tick-label font is read.
      If Not LabelOK(objAxis) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' This check is inverted: the tick labels must not use the font required for the chart area.
      ' If they still carry it, message C is returned; any other font passes.
      If (objAxis.TickLabels.Font.Name.ToString = Resources.GetStringValue("Var_FontChart")) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Size gets the same inversion. If the resource held "12" and the tick labels are at 12,
      ' ToString gives "12" and message B is returned; at 10 they pass.
      If (objAxis.TickLabels.Font.Size.ToString = Resources.GetStringValue("Var_FontSizeChart")) Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when all four checks pass, in the order D, A, C, B.
      result.Score = 100
      result.Message = Me.Resources.HtmlWellDone

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

      Throw

    Catch objExcept As Exception
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_Test_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

      Throw objExcept2

    Finally
      objWorkbook = Nothing
      objWorksheet = Nothing
      objChartObjects = Nothing
      objChartObject = Nothing
      objChart = Nothing
      objAxis = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
    ' The success path also returns Ok; the score, not the state, carries the verdict.
    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

  End Function

  ''' <summary>
  ''' Closes down in order: common tasks, an edit-mode check, the working file, other workbooks,
  ''' restoring saved settings, then a sweep of the exercise folders.
  ''' </summary>
  Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

    Try

      'Lancement des taches communes
      Dim objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(Me.Resources)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        ' A None state from the common tasks triggers one extra step: files in the destination and
        ' template folders are closed. If that step fails, its state is returned; otherwise the
        ' original None is returned. Either way the settings are not restored.
        If objReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
          Dim objReadyState2 = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
          If objReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Return objReadyState2
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return objReadyState
      End If

      'Vérifie qu'il ne reste aucune  cellule en mode éditions
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return objReadyState
      End If

      'Fermeture du classeur de travail
      Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

      'Fermeture de tous les classeurs actifs
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return objReadyState
      End If

      'récupération des paramétres utilisateur;
      Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

      ' This sweep runs after the settings are restored and covers both the destination folder and
      ' the template folder.
      objReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
      If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return objReadyState
      End If

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

      Throw

    Catch objExcept As Exception
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_TestComplete_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

      Throw objExcept2

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

    Return MyBase.TestComplete

  End Function

  ''' <summary>
  ''' Passes only when the category axis shows exactly two non-empty labels next to the axis. Each
  ''' failed condition returns False, and only unexpected errors become the LabelOK exception.
  ''' </summary>
  Private Function LabelOK(ByVal oAxis As Microsoft.Office.Interop.Excel.Axis) As Boolean

    Dim oTicks As Microsoft.Office.Interop.Excel.TickLabels = Nothing
    Dim oCategoryNames As Object = Nothing

    TraceHelp.DebutTrace(Me.GetType.ToString(), "LabelOK")

    Try

      Dim sFirstCategory As String
      Dim sSecondCategory As String

      ' Any exception while reading TickLabels counts as a failed check, not an error, so it never
      ' reaches the outer handlers.
      Try
        oTicks = oAxis.TickLabels
      Catch ex As Exception
        TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK", "False")
        Return False
      End Try

      ' Labels placed high, low or hidden fail; only the next-to-axis position passes.
      If oAxis.TickLabelPosition <> Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNextToAxis Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK", "False")
        Return False
      End If

      oCategoryNames = oAxis.CategoryNames
      ' The upper bound must be 2, and indices 1 and 2 are then read. With a one-based array that
      ' means exactly two category names, and a third category raises the bound to 3 and fails
      ' here.
      If UBound(CType(oCategoryNames, System.Array)) <> 2 Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK", "False")
        Return False
      End If

      ' An entry that is Nothing makes ToString throw, which surfaces as the LabelOK error instead
      ' of False.
      sFirstCategory = CType(oCategoryNames, System.Array).GetValue(1).ToString
      sSecondCategory = CType(oCategoryNames, System.Array).GetValue(2).ToString
      ' Either name being empty is enough to fail; Or evaluating both sides costs nothing here,
      ' since both strings are already read.
      If sFirstCategory = "" Or sSecondCategory = "" Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK", "False")
        Return False
      End If

    Catch objExcept As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK")

      Throw

    Catch objExcept As Exception
      Dim objExcept2 As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, objExcept)
      objExcept2.ErrorNumber = enuExceptionNumber.AU4x4406_LabelOK_Error
      Trace.TraceError("Error : " & objExcept2.ToString())

      TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK")

      Throw objExcept2

    Finally

      oTicks = Nothing
      oCategoryNames = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString(), "LabelOK", "True")

    ' Reached only when every condition above held.
    Return True

  End Function

End Class
