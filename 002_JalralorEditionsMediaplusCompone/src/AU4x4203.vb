' Grades one Excel exercise through the plugin's assigned-unit lifecycle, whose phases PreInit,
' Init, InitComplete, PreTest, Test and TestComplete are overridden here. PreInit validates the
' host application and saves the user's Excel parameters into pioUserParameters, which
' TestComplete later restores, so PreInit must run before TestComplete. Init copies the source
' workbook to the destination folder and opens that copy, and InitComplete names A5:E5 of its
' first sheet "JALRALOR" and saves it. PreTest confirms the copy is open, visible, active and
' still carries the expected comments. Test then reads comment text at fixed cells through the
' private helpers and picks either a score of 0 with a response key or a score of 100. Every phase
' brackets its work with DebutTrace/FinTrace and turns unexpected exceptions into a
' WindowsApplicationException numbered from enuExceptionNumber.
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Five of the six lifecycle overrides run their own steps and then return the base
''' implementation's state, so the base class still gets its turn once the class-specific work
''' succeeds; Test instead builds its own Ok state. An early non-Ok return skips the base call for
''' that phase.
''' </summary>
Friend Class AU4x4203
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
    'variable contenant les paramètres utilisateurs
    Private pioUserParameters As Tools.UserParameters

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase or helper. A member without an
    ''' initializer takes the previous value plus one, so Init_Error is 2004979, InitComplete_Error
    ''' 2004980, PreTest_Error 2004981 and Test_Error 2004982.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4203_PreInit_Error = 2004978
        AU4x4203_Init_Error
        AU4x4203_InitComplete_Error
        AU4x4203_PreTest_Error
        AU4x4203_Test_Error
        ''' <summary>
        ''' Pinned explicitly, so no member takes 2004983; the members after it count on from here,
        ''' from hasNoComment_Error at 2004985 to offsetCells_Error at 2004990.
        ''' </summary>
        AU4x4203_TestComplete_Error = 2004984
        AU4x4203_hasNoComment_Error
        AU4x4203_noDeletedCells_Error
        AU4x4203_noDeletedAllCells_Error
        AU4x4203_checkRangeName_Error
        AU4x4203_onlyDeletedCells_Error
        AU4x4203_offsetCells_Error
    End Enum

#End Region

#Region " Proprietes "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths. Init, PreTest and TestComplete all build their folders from it
    ''' (SourceFilePath, Item, PersonalFolder, TemplateFolder), so it must be set before PreInit
    ''' runs.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Evènements "

#Region " PreInit "

    ''' <summary>
    ''' Checks that the application is usable, runs the tasks shared by every exercise, and stores
    ''' the user's parameters in pioUserParameters for TestComplete to restore. When validation
    ''' returns a non-Ok state, the common tasks and the save are skipped and pioUserParameters
    ''' keeps whatever value it already had.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'On vérifie que l'application est valide
            loReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is passed straight back to the caller; FinTrace runs first so every
            ' DebutTrace still has a matching end trace.
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return loReadyState
            End If
            'On exécute les taches communes de chaque lecture
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramètres utilisateur avant l'exécution de l'exercice
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch loEx As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so the bare
            ' Throw passes it on unchanged with its original stack instead of wrapping it a second
            ' time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch loEx As Exception
            ' Any other exception is wrapped with the class name and kept as the inner exception,
            ' then tagged 2004978 so the phase that failed can be told apart in the logs.
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_PreInit_Error

            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw loNewEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when validation passed and the save succeeded; the base PreInit's state
        ' becomes the phase result.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Prepares the working copy: copies the source workbook into the destination folder, opens
    ''' that copy in Excel, brings it to the front with comment markers hidden and the window
    ''' maximized, then runs the shared final tasks. Any failure ends up as an exception, never as a
    ''' non-Ok state.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loFileInfo As Client.Plugin.Base.Component.FileInfos
        Dim loFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oworkbook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' The FolderInfos/FileInfos pair describes one copy job: a single file whose source
            ' and destination names come from the resource file.
            loFolderInfos = New Client.Plugin.Base.Component.FolderInfos                     'Création de la class FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath                                'Ajout du folder source
            ' The destination folder is Paths.Item(Resources); PreTest looks up the workbook and
            ' TestComplete closes files in this same folder, so the three must change together.
            loFolderInfos.DestinationFolder = Paths.Item(Resources)                          'Ajout du folder destination
            ' The destination name File_DestinationName_1 is read here, again for Workbooks.Open
            ' below, and again in PreTest, so renaming the resource entry moves all three lookups
            ' at once.
            loFileInfo = New Client.Plugin.Base.Component.FileInfos(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1")) 'Ajout des fichiers
            loFolderInfos.FileInfosList.Add(loFileInfo)
            ' The copy must be complete before Workbooks.Open below, because Excel opens the copy
            ' in the destination folder and never the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            ' Open the file in Excel
            oworkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(loFolderInfos.DestinationFolder, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' Make it the active window and hide the comment indicators.
            oworkbook.Activate()
            ' DisplayCommentIndicator is an Application-level setting, so it hides the comment
            ' markers in every open workbook, not only in the exercise file.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator
            ' Maximize the Excel window.
            If Not oworkbook Is Nothing Then
                ' After Activate, ActiveWindow is the opened workbook's window, so only that
                ' window is maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the full path of the exercise folder under
            ' the user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_Init_Error

            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw loNewEx
        Finally
            ' Setting to nothing is unnecessary in most cases,
            ' but Microsoft recommends it and it is necessary in some cases.
            oworkbook = Nothing

            ' The Finally block runs on success and on both rethrow paths, so these references are
            ' dropped whichever way the method exits.
            loFileInfo = Nothing
            loFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Defines the workbook-level name "JALRALOR" over A5:E5 of the first sheet and saves the
    ''' workbook, so the name is stored in the file that checkRangeName inspects during Test. With
    ''' no workbook open, nothing is named and the base state is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim oRngToSave As ExcelInterop.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Sheets is 1-based, so Sheets(1) is the first sheet in tab order; the active
                ' workbook is taken to be the copy Init just activated.
                oSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet)
                oRngToSave = CType(oSheet.Range("A5:E5"), ExcelInterop.Range)
                ' The third argument of Names.Add makes the name visible. Because it is added
                ' through the workbook's Names collection, the name is workbook-scoped and its
                ' Name property reads exactly "JALRALOR".
                My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", oRngToSave, True)
                ' Saving writes the new name into the working copy on disk, so it is still there
                ' if the file is reopened before Test.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_InitComplete_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw loNewEx
        Finally
            oSheet = Nothing
            oRngToSave = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Confirms that the exercise can be graded. It runs the shared checks, edit mode, the lookup
    ''' of the working copy, visibility, activity, sheet count and sheet names, then the comment
    ''' checks, in that order. The first check that fails returns its own state, so later checks
    ''' never see a missing workbook. Only when everything passes does the base PreTest run.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs1 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs2 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs3 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs4 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs5 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs6 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs7 As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWorkbook As ExcelInterop.Workbook = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'Taches communes
            loRs = My.Component.PreTest.CommonTasks(Resources)
            ' A failed shared check returns its own state unchanged, so whatever dialog or retry
            ' it asks for reaches the caller as it is.
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If

            'Cette tâche est spécifique à la classe qui appelle la méthode
            'On active l'application
            My.Component.ApplicationManager.Activate()

            'Verification que l'utilisateur a activé le mode Edition
            loRs = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked before any workbook object is read.
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            'Tentative d'obtenir l'objet Document du fichier de production
            loRs = My.Component.PreTest.GetWorkBook(Resources, loWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The path is built the same way Init built the destination file (Paths.Item plus
            ' File_DestinationName_1), so it names the copy Init opened; the checks below read
            ' loWorkbook after this call.
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            'Verification que le fichier de production n'est pas masqué
            loRs = My.Component.PreTest.IsWorkBookHide(Resources, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            'Verification que le classeur est actif
            loRs = My.Component.PreTest.IsWorkBookActive(Resources, loWorkbook)
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            'On vérifie que le classeur n'est pas propriétaire de moin de 3 feuilles 
            loRs = My.Component.PreTest.IsSheetNumberOK(Resources, loWorkbook)
            ' Later steps name sheets in the workbook, so the sheet count is checked before the
            ' sheet names and comments are read.
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            'On vérifie les noms des feuilles de notre classeur
            loRs = My.Component.PreTest.IsSheetsNameOK(Resources, loWorkbook, 0)
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            'Tâches spécifiques à la classe
            'Vérification des commentaires
            loRs1 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "E13")
            loRs3 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "L11")
            loRs2 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "F5")
            loRs6 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "Z45")
            loRs = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "A45")
            loRs4 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "B45")
            loRs5 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "C45")
            loRs7 = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 1, "D45")
            ' Every clause is joined with And, so the warning appears only when all eight checks
            ' are non-Ok; a single Ok is enough to continue. For example, if only the F5 check
            ' (loRs2) is Ok, the condition is False and PreTest moves on to the D11 checks.
            If loRs1.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs3.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs6.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs4.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs5.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok And loRs7.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' The warning uses the General_Message_D text, the warning title, a single OK
                ' button and an exclamation icon.
                Dim MessageContent As New MessageBoxContent
                With MessageContent
                    .Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("General_Message_D")
                    .Title = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest", "ShowDialogAndStartAgain")
                ' ShowDialogAndStartAgain carries the message content, which lets the caller show
                ' it and start the phase over.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                    Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                    MessageContent _
                )
            End If
            ' Unlike the group above, each of these D11 checks, with second argument 2, 3 and then
            ' 4, must be Ok on its own; the first non-Ok state is returned at once.
            loRs = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 2, "D11")
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            loRs = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 3, "D11")
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
            loRs = My.Component.PreTest.IsCommentOK(Resources, loWorkbook, 4, "D11")
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loRs
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_PreTest_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw loNewEx
        Finally
            ' Only the local reference is cleared; the workbook stays open for Test.
            loWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Every check passed, so the base PreTest decides the final state.
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades the active workbook's first sheet. Six checks run in a fixed order, and the first one
    ''' that matches sets Score 0 with a response message and returns. If none matches, Score is
    ''' 100. Every grading outcome returns an Ok state, so Ok means grading finished and the verdict
    ''' lives in result.Score and result.Message. Only exceptions signal a failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oRng As ExcelInterop.Range = Nothing
        Dim oSheet As ExcelInterop.Worksheet = Nothing
        Dim oRng3 As ExcelInterop.Range = Nothing
        Dim oworkbook As ExcelInterop.Workbook = Nothing

        ' result is replaced before any check runs, so the caller's ByRef variable holds a fresh
        ' Result even if an exception escapes later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oworkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            oSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet)
            ' First check: all nine marked cells still carry the comment, so the sheet is treated
            ' as unchanged and response A is given.
            If noDeletedCells(oSheet) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Column Z rows 1 to 500 are searched in one pass; if the comment text appears nowhere
            ' in that column, response C is given.
            oRng3 = oSheet.Range("Z1:Z500")
            If hasNoComment(oRng3) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A comment found in row 5 outside F5 is reported with response D. This check comes
            ' after the column Z search and before the deletion checks below.
            If offsetCells(oSheet) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The first check has already ruled out all nine cells keeping the comment, so at
            ' least one has lost it; here any of E13 or A45:D45 still holding it also gives
            ' response A.
            If noDeletedAllCells(oSheet) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A missing "JALRALOR" name, or one whose reference lacks the Var_Ref text, also gives
            ' response A, the same message as the unchanged-cell cases.
            If Not checkRangeName(oworkbook) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Toutes les cellules ont ete supprimees 
            If Not onlyDeletedCells(oSheet) Then
                ' The comments did not end up one row higher at E12 and A44:D44, or F5 lost its
                ' comment, so response E is given.
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' All six checks passed, so full marks and the shared well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_Test_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw loNewEx
        Finally
            oworkbook = Nothing
            oSheet = Nothing
            oRng3 = Nothing
            oRng = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Grading finished normally; the score was set inside the Try.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cleans up after grading: shared tasks, edit mode check, closing the working file and any
    ''' other files, restoring the user parameters saved by PreInit, and closing every file left in
    ''' the exercise folders. The first non-Ok state is returned at once, and on success the base
    ''' TestComplete's state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loRs As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            'Tâches communes
            loRs = My.Component.TestComplete.CommonTasks(Resources)
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still closes every file in the destination
                ' and template folders before returning. If that cleanup fails its state wins;
                ' otherwise the original None state is returned.
                If loRs.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
                    loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return loReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loRs
            End If

            'Tâches spécifiques à la classe
            'Verification que l'utilisateur a activé le mode Edition
            loRs = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked again because the workbooks are closed next.
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loRs
            End If

            'On ferme le fichier de production
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres fichiers qui ne sont pas soumis à l'exercice
            loRs = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Stops before restoring parameters if other files could not be closed.
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loRs
            End If

            'Restaure les paramètres utilisateurs sauvegardés dans la tache PreInit
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Runs after RestoreParamUser, so the user's settings are already back in place while
            ' the last files in the destination and template folders are closed.
            loRs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If loRs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loRs
            End If

        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_TestComplete_Error

            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw loNewEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' The base TestComplete runs only after all class-specific cleanup succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region " Méthodes "

#Region " hasNoComment "

    ''' <summary>
    ''' Returns True when the Comment_General text appears in no comment inside oRange, and False as
    ''' soon as one match exists. Test uses it on Z1:Z500 and offsetCells on two row-5 ranges.
    ''' Exceptions other than WindowsApplicationException are wrapped with number 2004985.
    ''' </summary>
    Private Function hasNoComment(ByVal oRange As ExcelInterop.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "hasNoComment")
        Try
            ' LookIn xlComments makes Find search comment text rather than values. LookAt and
            ' MatchCase are not passed, so Excel reuses the settings left by the previous Find,
            ' whether made by code or by the user. Find returns Nothing when there is no match.
            If oRange.Find(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General"), LookIn:=ExcelInterop.Constants.xlComments, SearchDirection:=ExcelInterop.XlSearchDirection.xlNext) Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "hasNoComment", "True")
                Return True
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "hasNoComment")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasNoComment de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_hasNoComment_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "hasNoComment")
            Throw loNewEx
        End Try
        ' Reached only when Find returned a cell, meaning at least one comment in the range
        ' matched.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "hasNoComment", "False")
        Return False
    End Function

#End Region

#Region " noDeletedCells "

    ''' <summary>
    ''' Returns True only when every one of the nine cells E13, L11, F5, Z45, A45, B45, C45, D45 and
    ''' Z1 has note text equal to Comment_General. Test reads that as an untouched sheet.
    ''' </summary>
    Private Function noDeletedCells(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRng As ExcelInterop.Range = Nothing
        Dim oRng2 As ExcelInterop.Range = Nothing
        Dim oRng3 As ExcelInterop.Range = Nothing
        Dim oRng4 As ExcelInterop.Range = Nothing
        Dim Rng As ExcelInterop.Range = Nothing
        Dim Rng2 As ExcelInterop.Range = Nothing
        Dim Rng3 As ExcelInterop.Range = Nothing
        Dim Rng4 As ExcelInterop.Range = Nothing
        Dim Rng5 As ExcelInterop.Range = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "noDeletedCells")
        Try
            oRng = oSheet.Range("E13")
            oRng2 = oSheet.Range("L11")
            oRng3 = oSheet.Range("F5")
            oRng4 = oSheet.Range("Z45")
            Rng = oSheet.Range("A45")
            Rng2 = oSheet.Range("B45")
            Rng3 = oSheet.Range("C45")
            Rng4 = oSheet.Range("D45")
            Rng5 = oSheet.Range("Z1")
            ' VB's And does not short-circuit, so all nine NoteText values are read even after a
            ' mismatch. One cell whose text differs, for example an empty note at L11, makes the
            ' whole condition False and the function returns False.
            If oRng.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And oRng2.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And oRng3.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And oRng4.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng2.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng3.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng4.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng5.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedCells", "True")
                Return True
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedCells")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction noDeletedCells de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_noDeletedCells_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedCells")
            Throw loNewEx
        Finally
            oRng = Nothing
            oRng2 = Nothing
            oRng3 = Nothing
            oRng4 = Nothing
            Rng = Nothing
            Rng2 = Nothing
            Rng3 = Nothing
            Rng4 = Nothing
            Rng5 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedCells", "False")
        Return False
    End Function

#End Region

#Region " noDeletedAllCells "

    ''' <summary>
    ''' Returns True when any one of E13, A45, B45, C45 or D45 still has Comment_General as its note
    ''' text; the other four marked cells are not looked at.
    ''' </summary>
    Private Function noDeletedAllCells(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRng As ExcelInterop.Range = Nothing
        Dim Rng As ExcelInterop.Range = Nothing
        Dim Rng2 As ExcelInterop.Range = Nothing
        Dim Rng3 As ExcelInterop.Range = Nothing
        Dim Rng4 As ExcelInterop.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "noDeletedAllCells")
        Try
            oRng = oSheet.Range("E13")
            Rng = oSheet.Range("A45")
            Rng2 = oSheet.Range("B45")
            Rng3 = oSheet.Range("C45")
            Rng4 = oSheet.Range("D45")
            ' Or without short-circuit: all five notes are read, and a single match, for example
            ' at C45 alone, gives True.
            If oRng.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Or Rng.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Or Rng2.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Or Rng3.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Or Rng4.NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedAllCells", "True")
                Return True
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedAllCells")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction noDeletedAllCells de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_noDeletedAllCells_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedAllCells")
            Throw loNewEx
        Finally
            oRng = Nothing
            Rng = Nothing
            Rng2 = Nothing
            Rng3 = Nothing
            Rng4 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "noDeletedAllCells", "False")
        Return False
    End Function

#End Region

#Region " checkRangeName "

    ''' <summary>
    ''' Looks for a workbook name exactly equal to "JALRALOR" whose RefersTo formula contains the
    ''' Var_Ref resource text. It returns True on the first such name and False when there are no
    ''' names or none match.
    ''' </summary>
    Private Function checkRangeName(ByVal oworkbook As ExcelInterop.Workbook) As Boolean
        Dim Rng As ExcelInterop.Name = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "checkRangeName")

        Try
            ' An empty Names collection skips the loop and falls through to False.
            If oworkbook.Names.Count > 0 Then
                ' Every defined name is visited. A sheet-scoped name's Name property carries its
                ' sheet prefix, so only a workbook-level "JALRALOR", like the one InitComplete
                ' adds, can match.
                For Each Rng In oworkbook.Names
                    ' AndAlso skips the RefersTo read for other names. InStr returns the 1-based
                    ' position of Var_Ref in the formula or 0 when absent, and the position
                    ' converts to Boolean, so any nonzero position counts as found.
                    If Rng.Name = "JALRALOR" AndAlso InStr(1, Rng.RefersTo.ToString, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Ref")) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName", "True")
                        Return True
                    End If
                Next
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_checkRangeName_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName")
            Throw loNewEx
        Finally
            Rng = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName", "False")
        Return False
    End Function

#End Region

#Region " onlyDeletedCells "

    ''' <summary>
    ''' Returns True only when the comment sits one row above each of E13, A45, B45, C45 and D45 and
    ''' F5 still holds its own comment; any other combination gives False.
    ''' </summary>
    Private Function onlyDeletedCells(ByVal osheet As ExcelInterop.Worksheet) As Boolean
        Dim oRng As ExcelInterop.Range = Nothing
        Dim Rng As ExcelInterop.Range = Nothing
        Dim Rng2 As ExcelInterop.Range = Nothing
        Dim Rng3 As ExcelInterop.Range = Nothing
        Dim Rng4 As ExcelInterop.Range = Nothing
        Dim orng5 As ExcelInterop.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "onlyDeletedCells")
        Try
            oRng = osheet.Range("E13")
            Rng = osheet.Range("A45")
            Rng2 = osheet.Range("B45")
            Rng3 = osheet.Range("C45")
            Rng4 = osheet.Range("D45")
            orng5 = osheet.Range("F5")
            ' Offset(-1, 0) moves up one row and keeps the column, so the cells read are E12, A44,
            ' B44, C44 and D44; all five must carry Comment_General, otherwise the Else returns
            ' False.
            If oRng.Offset(-1, 0).NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng.Offset(-1, 0).NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng2.Offset(-1, 0).NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng3.Offset(-1, 0).NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") And Rng4.Offset(-1, 0).NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Then
                ' With all five found one row higher, F5 itself must still hold the comment; an F5
                ' note with any other text gives False.
                If orng5.NoteText <> CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "onlyDeletedCells", "False")
                    Return False
                End If
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "onlyDeletedCells", "False")
                Return False
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "onlyDeletedCells")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction onlyDeletedCells de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_onlyDeletedCells_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "onlyDeletedCells")
            Throw loNewEx
        Finally
            oRng = Nothing
            Rng = Nothing
            Rng2 = Nothing
            Rng3 = Nothing
            Rng4 = Nothing
            orng5 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "onlyDeletedCells", "True")
        ' Reached only when both conditions above held.
        Return True
    End Function

#End Region

#Region " offsetCells "

    ''' <summary>
    ''' Returns True when a comment sits in row 5 outside column F. That happens either when A5:E5
    ''' holds one while E13 still has its own comment, or when any cell in G5:Y5 holds one. The two
    ''' ranges skip F5, so F5's own comment never triggers this check.
    ''' </summary>
    Private Function offsetCells(ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        Dim oRng As ExcelInterop.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "offsetCells")
        Try
            oRng = oSheet.Range("A5:E5")
            ' And does not short-circuit, so both the range search and the E13 note read always
            ' run. For example, a comment found in C5 while E13 still has its comment gives True.
            If Not hasNoComment(oRng) And _
                oSheet.Range("E13").NoteText = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Comment_General") Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "offsetCells", "True")
                Return True
            End If
            ' oRng is reused for the second range; any comment match from G5 to Y5 gives True
            ' regardless of E13.
            oRng = oSheet.Range("G5:Y5")
            If Not hasNoComment(oRng) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "offsetCells", "True")
                Return True
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "offsetCells")
            Throw
        Catch loEx As Exception
            Dim loNewEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction offsetCells de la classe : " & Me.GetType.ToString, loEx)
            loNewEx.ErrorNumber = enuExceptionNumber.AU4x4203_offsetCells_Error
            Trace.TraceError("Error : " & loNewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "offsetCells")
            Throw loNewEx
        Finally
            oRng = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "offsetCells", "False")
        Return False
    End Function

#End Region

#End Region

End Class
