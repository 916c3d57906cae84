' Runs a spreadsheet exercise through a fixed lifecycle, driving Excel through interop. PreInit
' checks the application and saves the user's settings into pioUserParameters. Init copies a
' template workbook into the exercise folder and opens it maximized. InitComplete records the
' starting size and position of a named shape. PreTest checks the workbook is in a testable state,
' and Test scores whether the shape was moved on both axes without being resized. TestComplete
' closes the files and restores the saved settings, so state set in earlier phases is read by
' later ones and the phases must run in order.
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Each lifecycle override follows the same pattern: open a trace, do its work, close the trace on
''' every exit path, and finally defer to the base class's implementation of the same phase for the
''' return value.
''' </summary>
Friend Class AU4x4415
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumeration"
    ''' <summary>
    ''' One error number per lifecycle phase. When a phase wraps an unexpected exception in a
    ''' WindowsApplicationException, it writes the matching value to ErrorNumber, so a logged error
    ''' can be traced back to the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4415_PreInit_Error = 2005305
        AU4x4415_Init_Error = 2005306
        AU4x4415_InitComplete_Error = 2005307
        AU4x4415_PreTest_Error = 2005308
        AU4x4415_Test_Error = 2005309
        AU4x4415_TestComplete_Error = 2005310
    End Enum
#End Region

#Region "Private member"
    'objet de paramètrage utilisateur
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline geometry of the text box shape, captured by InitComplete and compared exactly by
    ''' Test. If InitComplete found no open workbook, these keep their default of zero, and Test
    ''' then compares against zeros.
    ''' </summary>
    Private lWidth As Single
    Private lHeight As Single
    Private lLeft As Single
    Private lTop As Single
#End Region

#Region "Public property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Protected Property"

    ''' <summary>
    ''' Shadows the base property so this class reads and writes the base's pioPaths field directly.
    ''' Source, destination, personal and template folders are all resolved through it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
        Get
            Return MyBase.pioPaths
        End Get
    End Property

#End Region
#Region "Protected Methods"

#Region "PreInit"
    ''' <summary>
    ''' Overridable PreInit method
    ''' Used to create documents that will be copy in the studient folder
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Any non-OK state from validation is returned to the caller as-is, before the common
        ' tasks or the settings save run, so pioUserParameters stays unset in that case.
        Dim roReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' Checked first so that nothing is changed on the machine when the target application
            ' is not usable.
            roReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Quid de la valeur de retour?
                Return roReadyState
            End If
            'Appel des tâches courantes de PreInit
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The returned object is kept in a field because TestComplete hands it back to
            ' RestoreParamUser. Skipping this step leaves nothing to restore.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch AppExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw rethrows an exception that is already a WindowsApplicationException
            ' with its stack and error number intact, so it is not wrapped a second time.
            Throw
        Catch ex As System.Exception
            Dim errWe As WindowsApplicationException
            ' Any other exception is wrapped with a phase-specific message and error number,
            ' logged through Trace, and the trace is closed before rethrowing, so callers only
            ' ever see WindowsApplicationException.
            errWe = New WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), _
               ex)
            errWe.ErrorNumber = enuExceptionNumber.AU4x4415_PreInit_Error
            Trace.TraceError("Error : " & errWe.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw errWe
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        'Quid de la valeur de retour?
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Overridable Init method
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim robjFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim robjFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim excWorkBook As ExcelInterop.Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            '##################################################################################################
            '##################################################################################################
            'Copie des fichiers dans Documents
            'Créer une instance de FolderInfo
            robjFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            'Attribuer la valeur du dossier source dans le propriété SourceFolder
            'Suivant cas : BTS, ADD, ADM=> temp/<UUID>...Template/<ApplicationCodeName>
            '                          => temp/<UUID>...Template/<ApplicationCodeName>/<Référence de l'ouvrage sans tiret>
            robjFolderInfos.SourceFolder = Paths.SourceFilePath

            'Attribuer la valeur du dossier destination dans la propriété DestinationFolder
            '-->ici le nom du dossier sera affecté par l'activité pédagogique
            'Suivant cas : BTS, ADD, ADM=> Documents/JalralorBookApplications/Exercices/<ApplicationCodeName
            '                          => Documents/JalralorBookApplications/Exercices/<ApplicationCodeName
            robjFolderInfos.DestinationFolder = Paths.Item(Me.Resources)

            'Attribuer le nom d'un fichier à la propriété Name de la propaiété FilesCollection
            'Structure FileInfos
            'Ajouter cet objet dans la propriété FilesColelctions de FolderInfos
            'cas d'un fichier courant--> FileCopy(opbjet type FolderInfos)
            '                             Indiquer le nom du fichier source et le nom du fichier avec extension 

            robjFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                        Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is registered. Its destination name is the same resource that
            ' Init opens just below and that PreTest looks up, so the three uses must stay in
            ' step.
            robjFolderInfos.FileInfosList.Add(robjFileInfos)

            'Appeler la méthode FileCopy de la class FileSystem
            'exception en cas d'erreur avec un fichier ou dossier
            Client.Plugin.Base.Component.FileSystem.FileCopy(robjFolderInfos)

            ' The opened path is the copied file in the destination folder, built from
            ' DestinationFolder plus File_DestinationName_1, not the source template.
            excWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(IO.Path.Combine(robjFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            CType(excWorkBook, ExcelInterop._Workbook).Activate()
            ' Hides the red comment markers application-wide. PreTest later requires a comment on
            ' cell I9 of the first sheet, which the learner then does not see flagged on the grid.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            'Affiche la feuille à l'ouverture en taille maximale
            If Not excWorkBook Is Nothing Then
                ' Operates on ActiveWindow, so it depends on the Activate call above having made
                ' the new workbook the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            '##################################################################################################
            '##################################################################################################

            'Appel des tâches finales de l'Init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch AppExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim errWe As WindowsApplicationException
            errWe = New WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
               ex)
            errWe.ErrorNumber = enuExceptionNumber.AU4x4415_Init_Error
            Trace.TraceError("Error : " & errWe.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw errWe
        Finally
            'nettoyer
            excWorkBook = Nothing
            ' Dropping the local references to the Excel objects, and leaving the workbook open in
            ' Excel for the learner.
            robjFileInfos = Nothing
            robjFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        'Quid de la valeur de retour?
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Overridable InitComplete method
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Runs once the exercise is open. It snapshots the text box so that Test can tell what the
        ' learner changed.
        Dim excWorksheet As ExcelInterop.Worksheet = Nothing
        Dim excShape As ExcelInterop.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'Enregistrer les valeurs par défaut du controle
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Assumes the active workbook is the one opened by Init and that its first sheet
                ' holds a shape named by the Var_NameTextBox resource. A missing shape throws and
                ' is wrapped as an InitComplete error.
                excWorksheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1)
                excShape = excWorksheet.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))
                ' Width and height become the "must stay unchanged" reference, and left and top
                ' become the "must change" reference used in Test.
                lWidth = excShape.Width
                lHeight = excShape.Height
                lLeft = excShape.Left
                lTop = excShape.Top
                ' Saving right after the snapshot makes the saved copy of the file hold the same
                ' geometry as the recorded baseline.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch AppExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim errWe As WindowsApplicationException
            errWe = New WindowsApplicationException( _
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
               ex)
            errWe.ErrorNumber = enuExceptionNumber.AU4x4415_InitComplete_Error
            Trace.TraceError("Error : " & errWe.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw errWe
        Finally

            'nettoyer
            excWorksheet = Nothing
            excShape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        'Quid de la valeur de retour?
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' The PreTest method is overridable
    ''' Do the pre test action
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Each check below returns its non-OK state at once. Their order matters: later checks are
        ' given excWorkBook as it stands after GetWorkBook, and the first failing check decides
        ' the state returned.
        Dim roREadyState As AssignedUnit.ReadyState
        Dim excWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Runs before the application is brought to the front, so a failure here returns
            ' without activating Excel.
            roREadyState = My.Component.PreTest.CommonTasks(Resources)
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            ' Brings Excel forward before the edit-mode check, which needs the application rather
            ' than the workbook.
            My.Component.ApplicationManager.Activate()

            roREadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test si la feuille existe bien
            roREadyState = My.Component.PreTest.GetWorkBook(Me.Resources, excWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test si la feuille n'est pas masqué(hide)
            roREadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test si la feuille est active
            roREadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, excWorkBook)
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test du nombre de feuile
            roREadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, excWorkBook)
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test le nom de la 1er feuille
            roREadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, excWorkBook, 0)
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test si le commentaire existe bien dans la feuille
            roREadyState = My.Component.PreTest.IsCommentOK(Me.Resources, excWorkBook, 1, "I9")
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If

            'Test si le controle existe sur la feuille
            roREadyState = My.Component.PreTest.IsTextBoxOK(Me.Resources, excWorkBook, 1)
            If roREadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return roREadyState
            End If



        Catch AppExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim errWe As WindowsApplicationException
            errWe = New WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), _
               ex)
            errWe.ErrorNumber = enuExceptionNumber.AU4x4415_PreTest_Error
            Trace.TraceError("Error : " & errWe.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw errWe
        Finally
            'Nettoyer
            excWorkBook = Nothing
        End Try

        ' Reached only when every check returned OK. The final state then comes from the base
        ' class.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        'Quid de la valeur de retour?
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' The Test method is overridable
    ''' Do a test action and return the result
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim excWorkBook As ExcelInterop.Workbook = Nothing
        Dim excWorksheet As ExcelInterop.Worksheet = Nothing
        Dim excShape As ExcelInterop.Shape = Nothing
        ' The result is created before anything else, so the ByRef parameter is never left unset
        ' even when a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        'Récupération de l'instance active du classeur
        excWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' Reads the same first-sheet shape that InitComplete measured, through whichever
            ' workbook is active at the time of the test.
            excWorksheet = excWorkBook.Sheets.Item(1)
            excShape = excWorksheet.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))

            ' Both comparisons are exact Single equality. For example, a baseline of 120 by 40 and
            ' a current size of 120 by 41 gives score 0 with response A, however small the change.
            If (excShape.Width <> lWidth) Or (excShape.Height <> lHeight) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Uses Or, so staying put on either axis fails. With a baseline of left 10 and top 20,
            ' moving to (10, 80) fails on left and gives response B, while (30, 80) passes.
            ' Because the size check comes first, a box that was both resized and moved gets
            ' response A.
            If (excShape.Left = lLeft) Or (excShape.Top = lTop) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Reached only when the size is unchanged and both left and top differ from the
            ' baseline.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch AppExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim errWe As WindowsApplicationException
            errWe = New WindowsApplicationException( _
               "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), _
               ex)
            errWe.ErrorNumber = enuExceptionNumber.AU4x4415_Test_Error
            Trace.TraceError("Error : " & errWe.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw errWe
        Finally
            'Nettoyage
            excWorkBook = Nothing
            excWorksheet = Nothing
            excShape = Nothing
        End Try

        ' Every scored outcome, pass or fail, returns an OK ready state. The mark travels only
        ' through result.Score and result.Message.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        'Quid de la valeur de retour?
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' The TestComplete method is overridable
    ''' Do a test Complete the action and return a ReadyState
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Cleanup order: common tasks, edit-mode check, closing the working file, closing other
        ' files, restoring the user's settings, then closing everything in the exercise and
        ' template folders.
        Dim roReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Appel des tâches courantes de TestComplete
            roReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-OK state from the common tasks stops the sequence here, so the working file is
            ' not closed and the user settings are not restored on this path.
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' For the None state alone, the folder files are still closed first. A failure of
                ' that close replaces the original state as the return value; otherwise the
                ' original None is returned.
                If roReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim roCloseReadyState As AssignedUnit.ReadyState
                    roCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If roCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return roCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If

            ' Reuses the PreTest edit-mode check, because closing files while Excel is in edit
            ' mode is not attempted.
            roReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If

            ' Its return value is not checked, so the sequence continues to CloseOtherFiles
            ' whatever this call does.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            roReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If

            ' Hands back the settings object saved in PreInit. If PreInit returned early,
            ' pioUserParameters is still Nothing when it gets here.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'redémarre l'application associée
            roReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If roReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If
        Catch AppExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim errWe As WindowsApplicationException
            errWe = New WindowsApplicationException( _
               "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), _
               ex)
            errWe.ErrorNumber = enuExceptionNumber.AU4x4415_TestComplete_Error
            Trace.TraceError("Error : " & errWe.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw errWe
        End Try

        ' Reached after every close and the restore reported OK. The base class supplies the final
        ' state.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        'Quid de la valeur de retour?
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region


End Class
