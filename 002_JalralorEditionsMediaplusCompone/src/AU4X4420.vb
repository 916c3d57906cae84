' Drives one Excel exercise through its phases: checking the environment and saving user settings,
' copying two files named in the resources into the exercise folder and opening the first copy,
' saving it, checking the learner's workbook, scoring it by counting pictures on the first sheet,
' and finally closing files and restoring settings. Each phase override returns a ReadyState. A
' non-Ok state from a helper is returned at once and skips the rest of that phase, while a phase
' whose steps all pass returns the base class's result. The field pioUserParameters is filled in
' PreInit and read back in TestComplete. The destination path built from Paths(MyBase.Resources)
' plus File_DestinationName_1 must match between Init and PreTest. Every phase brackets its work
' with DebutTrace and FinTrace and turns unexpected exceptions into a WindowsApplicationException
' that carries a phase-specific number from enuExceptionNumber.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' All file names, messages and folders come from MyBase.Resources by key, so the keys used here
''' (File_SourceName_1/2, File_DestinationName_1/2, Html_Response_A/B) must exist in that resource
''' set or the lookups fail at run time.
''' </summary>
Friend Class AU4x4420
    Inherits Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the user settings returned by SaveParamUser in PreInit and handed back to
    ''' RestoreParamUser in TestComplete. It stays Nothing if PreInit returns before the save, and
    ''' nothing else in this class writes it.
    ''' </summary>
    Private pioUserParameters As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

#Region "Implémentation des membres"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member with a typed view of the same base field, so code here reaches
    ''' SourceFilePath, PersonalFolder and TemplateFolder without casting. Calls made through a
    ''' base-typed reference still see the base member, not this one.
    ''' </summary>
    Protected Shadows Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' DirectCast does no conversion: if pioPaths holds an object of another type this
            ' throws InvalidCastException, and if it holds Nothing the getter returns Nothing.
            Return DirectCast(MyBase.pioPaths, Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            ' Writes straight into the base field, so the base class and this typed property
            ' always share one Paths object.
            MyBase.pioPaths = value
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Effectue les vérifications et opérations nécessaires avant le lancement de l'application.
    ''' </Description>
    ''' <Remarques>
    '''Si la méthode renvoye un retour différent de ReadyState.States.Ready, la méthode Init ne
    '''sera pas appelée et le processus d'exercice sera suspendu jusqu'à ce que la méthode
    '''renvoie un état Ready.
    ''' </Remarques>
    ''' <History>
    ''' 	16/02/2006	Created
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' This DebutTrace is matched by exactly one FinTrace on every exit path below (early
        ' return, either catch, normal end), and the same pairing holds in every phase method;
        ' keep it when adding a return.
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim oReadyState As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' The application check runs first. If it reports anything but Ok, its state is passed
            ' back unchanged and neither CommonTasks nor SaveParamUser runs, so pioUserParameters
            ' stays Nothing.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName)

            ' SourceFilePath comes from the shadowed Paths property, so pioPaths must already be
            ' set when PreInit runs; otherwise this line throws a NullReferenceException, which
            ' the general catch wraps as PreInit_Error.
            pioUserParameters = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.SaveParamUser(MyBase.Resources, Me.Paths.SourceFilePath)

        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception already of the application's own type is rethrown as is and keeps its
            ' ErrorNumber. This catch must stay above the general one, because VB uses the first
            ' matching Catch and the general one would wrap it a second time.
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch oEx As System.Exception
            ' Any other exception is wrapped with the original as inner exception, so the cause is
            ' kept while callers only need to handle WindowsApplicationException.
            Dim oWindowsApplicationException As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oWindowsApplicationException.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWindowsApplicationException
        End Try
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Returns the base class's state rather than a fixed Ok, so the base implementation has
        ' the last word once every local step has passed.
        Return MyBase.PreInit()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Prépare les ressources pour le travail de l'apprenant.
    ''' </Description>
    ''' <Remarques>
    ''' </Remarques>
    ''' <History>
    ''' 	16/02/2006	Created
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function Init() As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            oFoldersInfos = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The source is the resource folder from Paths, and the destination is the exercise
            ' folder that PreTest and TestComplete also compute with Me.Paths(MyBase.Resources);
            ' all three must agree.
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Me.Paths(MyBase.Resources)
            ' Two source/destination name pairs are queued. Pair _1 is the workbook opened below
            ' and checked later; pair _2 is copied alongside but never opened by this class.
            oFileInfos = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_2"), MyBase.Resources.GetStringValue("File_DestinationName_2"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)

            ' Copies every queued pair from SourceFolder to DestinationFolder in one call. If the
            ' copy throws, Open below is never reached and the catches handle the error.
            Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            ' Opens the copy in the destination folder, not the source file, so edits made in
            ' Excel land on the copy. GetFullPath normalises the combined path before Excel
            ' receives it.
            oWorkBook = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()
            ' DisplayCommentIndicator is an Application-level Excel setting, so hiding comment
            ' indicators affects every workbook in this Excel instance, not only the one just
            ' opened.
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            If (Not oWorkBook Is Nothing) Then
                ' ActiveWindow here is the window of the workbook activated above, so that window
                ' is the one maximised.
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The third argument is the exercise folder, built from PersonalFolder plus
            ' JalralorExerciseFolder.
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.Init.FinalTasks(MyBase.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, MyBase.Resources.JalralorExerciseFolder)))

        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch oEx As Exception
            Dim oWindowsAppEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oWindowsAppEx.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsAppEx.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWindowsAppEx
        Finally
            ' Runs whether Init succeeded or threw. It drops only this method's references; the
            ' workbook stays open in Excel for the later phases.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Effectue les dernières opérations sur la ressource avant que l'apprenant ne passe à 
    ''' la partie Pré-test
    ''' </Description>
    ''' <Remarques>
    ''' </Remarques>
    ''' <History>
    ''' 	16/02/2006	Created
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Saves whichever workbook is active, normally the copy opened in Init, though this
            ' method does not check which one it is. With no workbook open, the Count test skips
            ' the save instead of calling Save on a Nothing ActiveWorkbook.
            If Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As Exception
            ' The message text is the same as Init's, so the ErrorNumber InitComplete_Error is
            ' what tells the two phases apart in the trace.
            Dim oWindowsAppEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oWindowsAppEx.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsAppEx.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWindowsAppEx
        End Try
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Détermine, avant lancement du test, les parties de la tache quelle effectuera
    ''' </Description>
    ''' <Remarques>
    ''' </Remarques>
    ''' <History>
    ''' 	27/03/2006	Created
    ''' 	09/05/2007  Modified    Ajout du contrôle sur le mode d'édition
    '''                             Renommage de la méthode isWorkBookHide()
    '''                             Controle par programme de la présence d'un classeur intégré dans un autre
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreTest() As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oReadyState As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Each check below runs only if every earlier one returned Ok, and the first non-Ok
            ' state goes back to the caller unchanged. When several problems apply, this order
            ' decides which one is reported.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Excel is brought to the front only after CommonTasks has passed, and before the
            ' edit-mode and workbook checks.
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Looks for the workbook at the same full path Init opened (exercise folder plus
            ' File_DestinationName_1). oWorkBook starts as Nothing and is handed to GetWorkBook,
            ' and every later check that takes a workbook receives this same variable.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(MyBase.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' IsWorkBookHide gets only the destination file name, not the full path that
            ' GetWorkBook used above.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(MyBase.Resources, oWorkBook)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Sheet count, sheet names, the comment and the text box are checked on oWorkBook with
            ' fixed literal arguments. A change to the exercise workbook means revisiting these
            ' literals together with the resource strings.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, oWorkBook)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(MyBase.Resources, oWorkBook, 0)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(MyBase.Resources, oWorkBook, 1, "I9")
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsTextBoxOK(MyBase.Resources, oWorkBook, 1)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As Exception
            Dim oWindowsAppEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oEx)
            oWindowsAppEx.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsAppEx.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWindowsAppEx
        Finally
            ' Clears only the local reference. Test does not reuse this variable; it reads
            ' ActiveWorkbook again.
            oWorkBook = Nothing
        End Try

        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Teste le travail de l'élève.
    ''' </Description>
    ''' <Remarques>
    ''' </Remarques>
    ''' <History>
    ''' 00 15/04/2009  Created
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim iCount As Integer = 0

        ' result is replaced before anything else and is passed ByRef, so the caller holds a new
        ' Result even if a later line throws. Score and Message are set only on the branch that is
        ' reached.
        result = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Grades whatever workbook is active at this moment rather than looking it up by path as
        ' PreTest does.
        oWorkBook = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook

        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Sheets(1) is the first sheet by position, since Excel collections are 1-based. If
            ' that sheet is a chart sheet, the CType to Worksheet throws and the error is wrapped
            ' as Test_Error.
            oWorkSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            iCount = iCountPicture(oWorkSheet)

            ' Grading rule, by picture count on the first sheet: 0 pictures gives Score 0 with
            ' Html_Response_A; 2 or more (for example 3) gives Score 0 with Html_Response_B;
            ' exactly 1 gives Score 100 with HtmlWellDone.
            If iCount = 0 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A wrong answer still returns EnuReadyState.Ok. The failure travels in
                ' result.Score and result.Message, not in the state, and the Finally block still
                ' runs before the method returns.
                Return New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iCount > 1 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = MyBase.Resources.HtmlWellDone
            End If

        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As Exception
            Dim oWindowsAppEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oEx)
            oWindowsAppEx.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsAppEx.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oWindowsAppEx
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
        End Try
        ' Only the exactly-one-picture branch gets here; the two zero-score branches have already
        ' returned after their own FinTrace labels.
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Effectue les dernières vérifications et opérations avant de passer à la suite de la tache
    ''' </Description>
    ''' <Remarques>
    ''' </Remarques>
    ''' <History>
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' When CommonTasks reports anything but Ok, the rest of the phase is skipped. For
            ' EnuReadyState.None only, the files in the exercise and template folders are closed
            ' first; any other non-Ok state is returned without closing anything.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If the result is Stop we close all open files in Template or Exercices folder (ask for saving if is neccessary)
                    Dim oReadyState2 As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
                            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If Not oReadyState2.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        ' If the folder sweep fails, its state replaces the None from CommonTasks;
                        ' otherwise None is what the line after this block returns.
                        Return oReadyState2
                    End If
                End If
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' On vérifie si le mode d'édition est actif
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' CloseWorkingFile is called with the fixed argument 1, and no state from it is
            ' checked, so the phase carries on to CloseOtherFiles regardless.
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Settings are restored only after the edit-mode check and CloseOtherFiles have both
            ' returned Ok; an early return above leaves RestoreParamUser uncalled on that pass.
            ' pioUserParameters is still Nothing here if PreInit stopped before saving.
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.RestoreParamUser(MyBase.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' The same folder sweep used in the None branch runs last, after settings are
            ' restored. Its non-Ok state is returned in place of the base result.
            oReadyState = Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            If Not oReadyState.ReadyState = Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            ' Each phase's general catch has the same shape; only the message text and the
            ' enuExceptionNumber member differ, and the number is the reliable way to tell phases
            ' apart.
            Dim oWindowsAppEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oEx)
            oWindowsAppEx.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsAppEx.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWindowsAppEx
        End Try
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Counts the top-level shapes on oSheet whose Type is msoPicture. Test uses this count as its
    ''' whole grading rule, and any failure here is wrapped as iCountPicture_Error before Test's
    ''' catch sees it.
    ''' </summary>
    Private Function iCountPicture(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Integer
        Dim oPicture As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim iCount As Integer = 0

        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "iCountPicture")

        Try

            ' Shapes is 1-based, and the loop reads its upper bound once at the start. A sheet
            ' with no shapes skips the loop and returns 0.
            For i As Integer = 1 To oSheet.Shapes.Count
                oPicture = oSheet.Shapes.Item(i)

                ' Only msoPicture matches. A linked picture (msoLinkedPicture), a chart, a text
                ' box, or a group that contains pictures has another type and is not counted. For
                ' example, a sheet holding a picture, a text box and a picture returns 2.
                If oPicture.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                    iCount = iCount + 1
                End If

            Next
        Catch oWAEx As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "iCountPicture")
            Throw
        Catch oEx As Exception
            Dim oWindowsAppEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType().ToString(), oEx)
            oWindowsAppEx.ErrorNumber = CLng(enuExceptionNumber.AU4x4420_iCountPicture_Error)
            System.Diagnostics.Trace.TraceError("Error : " & oWindowsAppEx.ToString())
            Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "iCountPicture")
            Throw oWindowsAppEx
        Finally
            ' Drops the reference to the last shape visited, whether the loop finished or threw.
            oPicture = Nothing
        End Try
        Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "iCountPicture", "iCount")
        Return iCount
    End Function

#End Region

    ''' --------------------------------------------------------------------------------
    ''' <Description>
    ''' Enumaration des erreurs levées par cette classe
    ''' </Description>
    ''' <Remarques>
    ''' </Remarques>
    ''' <History>
    ''' 	16/02/2006	Created
    ''' </History>
    ''' --------------------------------------------------------------------------------
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number for each method of this class, assigned to ErrorNumber through CLng when a
        ''' non-application exception is wrapped. Keep the values distinct so that a trace entry
        ''' points to a single method.
        ''' </summary>
        AU4x4420_PreInit_Error = 2005335
        AU4x4420_Init_Error = 2005336
        AU4x4420_InitComplete_Error = 2005337
        AU4x4420_PreTest_Error = 2005338
        AU4x4420_Test_Error = 2005339
        AU4x4420_TestComplete_Error = 2005340
        AU4x4420_iCountPicture_Error = 2005341
    End Enum

End Class
