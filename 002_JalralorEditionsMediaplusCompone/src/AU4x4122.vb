' Implements one assigned exercise in a spreadsheet application driven through Excel interop, by
' overriding the lifecycle steps of the base AssignedUnit manager. PreInit checks the running
' application and the printer, then saves the user's parameters into pioUserParameters. Init
' copies the exercise workbook into the working folder and opens it, InitComplete saves it, and
' PreTest checks its state before grading. Test scores it on whether print preview is active, and
' TestComplete closes files and restores the saved parameters; each step stops at the first check
' that is not Ok and otherwise ends by returning the base implementation's result.
Imports System.Diagnostics
Imports Jalralor.Editions.Mediaplus.Components
Imports EO = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports C = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Resources, Paths and pioUserParameters are the state shared across the steps; the value
''' TestComplete hands to RestoreParamUser is only set by PreInit, so PreInit has to run first for
''' the restore to get real parameters.
''' </summary>
Class AU4x4122
    Inherits C.V1.AssignedUnit.Manager

#Region " Class Methods "
    ''' <summary>
    ''' Parameters captured by SaveParamUser during PreInit and handed back to RestoreParamUser in
    ''' TestComplete; it keeps its default Nothing until PreInit reaches its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region " Constructors "
#End Region

#Region " Destructors "
#End Region

#End Region

#Region " Properties "

#Region " Public ReadOnly Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'DO NOT USE
        End Get
    End Property

#End Region

#Region " Protected Properties "
    ''' <summary>
    ''' Gives the steps access to pioPaths: SourceFilePath is passed to the file copy, to
    ''' SaveParamUser and to RestoreParamUser, while indexing with Resources gives the folder the
    ''' exercise copy is written to and opened from.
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

#End Region

#Region " Methods "

#Region " Public Methods "

    ''' <summary>
    ''' Runs its checks in order, each assigning its ReadyState to the function result; the first
    ''' that is not Ok is returned as is, after closing the trace, without saving user parameters or
    ''' calling the base.
    ''' </summary>
    Public Overrides Function PreInit() As C.AssignedUnit.ReadyState
        ' DebutTrace opens a trace that every exit path closes with FinTrace, including each early
        ' exit and both catch branches, so a new exit path needs its own FinTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' permet de tester si la bonne application est lancée
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' Exit Function returns the current value of PreInit, so the caller receives the
            ' failing ReadyState itself rather than a generic error.
            If PreInit.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If
            ' si oui effectue les contróles, sinon sort en erreur. Suivant la cas avec ou sansr sauvegarde des parametres utilisateurs. 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Reuses the PreInit result variable, so a missing printer replaces the Ok left by the
            ' application check.
            PreInit = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If PreInit.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Only reached when both checks pass; this is the single place pioUserParameters is
            ' filled.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the framework's own type keep their error number and are
            ' rethrown unchanged; only the trace is closed.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the inner exception, given
            ' the PreInit code 2004952, logged through Trace and thrown, so callers only ever see
            ' WindowsApplicationException from this step.
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_PreInit_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw thrownException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' When all checks pass, the caller gets the base PreInit result instead of the last Ok
        ' computed here.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As C.AssignedUnit.ReadyState
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objWorkbook As EO.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Copie du fichier d'exercice
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The exercise file named by File_SourceName_1 is copied from SourceFilePath into the
            ' working folder under File_DestinationName_1; one FileInfos entry in the list means
            ' one file copied.
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths(Resources)
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' Opens the copy rather than the source, by combining the destination folder with the
            ' destination name and resolving it to a full path, so changes made in this workbook
            ' are saved to the copy.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkbook.Activate()
            ' Hides comment indicators for the whole application, so cells carrying comments show
            ' no marker while the exercise is worked on.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = EO.XlCommentDisplayMode.xlNoIndicator
            If Not objWorkbook Is Nothing Then
                'ouvre la fenetre en mode agrandi
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = EO.XlWindowState.xlMaximized
            End If
            'Changement du répertoire de travail vers le répertoire personnel de l'utilisateur
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_Init_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            ' FinTrace : Sortie de le méthode Init avec erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw thrownException
        Finally
            ' Only the local references are cleared; the workbook stays open in the application
            ' for the later steps.
            objWorkbook = Nothing
            objFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whichever workbook is active, normally the copy Init opened; the Count check means
    ''' that with no workbook open the save is skipped and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As C.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_InitComplete_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            ' FinTrace : Sortie de le méthode Init avec erreur
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw thrownException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Checks the application and the opened copy in a fixed order before grading: common mode,
    ''' activation and edit mode, locating the workbook, visibility, being active, sheet count and
    ''' names, then comments at D11. Each ReadyState is kept in PreTest and the first that is not Ok
    ''' is returned through Exit Function; the Finally block still runs on those exits.
    ''' </summary>
    Public Overrides Function PreTest() As C.AssignedUnit.ReadyState
        Dim objWorkbook As EO.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' S’assurer que l’application soit dans le bon mode
            PreTest = My.Component.PreTest.CommonTasks(Resources)
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Activates the application through ApplicationManager before the edit-mode check.
            My.Component.ApplicationManager.Activate()
            PreTest = My.Component.PreTest.IsInEditMode(Resources)
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' objWorkbook is Nothing before this call; the checks below use whatever GetWorkBook
            ' leaves in it for the copy's full path, so this call has to stay ahead of them.
            PreTest = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Visibility is checked by the destination file name rather than through objWorkbook.
            PreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' IsSheetsNameOK receives 0, and the two IsCommentOK calls below receive 1 and 2 with
            ' the same cell D11; both comment checks must pass for PreTest to reach the base.
            PreTest = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, 0)
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 1, "D11")
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 2, "D11")
            If PreTest.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_PreTest_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw thrownException
        Finally
            objWorkbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced by a new Result before the Try, so the caller's object is discarded even
    ''' if grading throws. The score is all or nothing: with print preview inactive, Score is 0 and
    ''' the message is the Html_Response_A resource; with it active, Score is 100 with HtmlWellDone.
    ''' Both paths return an Ok ReadyState, so a wrong answer is reported through result, not
    ''' through the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As C.AssignedUnit.ReadyState
        Dim objWorkbook As EO.Workbook = Nothing
        Dim objCommun As New Tools.Common
        Test = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Grades the active workbook, read before tracing starts; if another workbook has been
        ' made active, that one is checked instead of the copy.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Affichage en aperçu avant impression : 
            ' 0 point sinon
            If Not objCommun.isPrintViewActive(objWorkbook) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Early return for the zero score: the Finally block still clears the references,
                ' and the trace closes with the resource key as its outcome.
                Return New C.AssignedUnit.ReadyState(C.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_Test_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw thrownException
        Finally
            objWorkbook = Nothing
            objCommun = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New C.AssignedUnit.ReadyState(C.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: closes the working file and other files, restores the user's
    ''' parameters, then closes every file under the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As C.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' S’assurer que l’application soit dans le bon mode
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok and its state is None, CloseAllFilesInJalralorFolders
            ' runs before leaving; if that cleanup fails its state is returned, otherwise the
            ' CommonTasks state is. Any other non-Ok state leaves at once with no cleanup.
            If TestComplete.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Teste si record source n'est pas bien lancé
                If TestComplete.ReadyState = C.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Exécute la fermeture des fichiers JALRALOR 
                    Dim objReadyState As C.AssignedUnit.ReadyState
                    objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objReadyState.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Reuses the edit-mode check from PreTest; leaving here skips closing files and
            ' restoring parameters.
            TestComplete = My.Component.PreTest.IsInEditMode(Resources)
            If TestComplete.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Cloture des différents fichiers
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' CloseWorkingFile, called just above with 1, does not decide the flow; only
            ' CloseOtherFiles' state does, and parameters are restored only when it is Ok.
            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, Me.pioUserParameters)

            ' Exécute la fermeture des fichiers JALRALOR 
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' RestoreParamUser, just above, gets the pioUserParameters saved in PreInit; this
            ' final close covers both the working folder and the template folder before the base
            ' result is returned.
            If TestComplete.ReadyState <> C.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_TestComplete_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw thrownException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Friend Methods "
#End Region

#Region " Protected Methods "
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Writes the name of each built-in document property of the active workbook into column A of
    ''' its first sheet, property i going to cell Ai; with 30 properties, cells A1 to A30 are
    ''' overwritten. The collection is indexed from 1, so the loop runs from 1 to Count, and nothing
    ''' is written when the collection is Nothing.
    ''' </summary>
    Private Sub DisplayBuiltinDocumentProperties()
        Dim objWorksheet As EO.Worksheet = Nothing
        Dim objWorkbook As EO.Workbook = Nothing
        Dim objBuiltinDocumentProperties As Microsoft.Office.Core.DocumentProperties = Nothing
        Dim objDocProperty As Microsoft.Office.Core.DocumentProperty
        Dim i As Int32

        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "DisplayBuiltinDocumentProperties")
        Try
            objBuiltinDocumentProperties = objWorkbook.BuiltinDocumentProperties
            objWorksheet = objWorkbook.Sheets(1)
            ' Cette procédure utilise une collection de propriétés
            If Not objBuiltinDocumentProperties Is Nothing Then
                For i = 1 To objBuiltinDocumentProperties.Count
                    objDocProperty = objBuiltinDocumentProperties(i)
                    ' Value2 receives the property's name only, not its value.
                    objWorksheet.Range("A" + i.ToString).Value2 = objDocProperty.Name
                Next i
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DisplayBuiltinDocumentProperties")
            Throw
        Catch ex As Exception
            Dim thrownException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la procédure " + _
                       "DisplayBuiltinDocumentProperties de la classe : " + Me.GetType.ToString, ex)
            thrownException.ErrorNumber = enuExceptionNumber.AU4x4122_DisplayBuiltinDocumentProperties_Error
            Trace.TraceError("Error : " + thrownException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "DisplayBuiltinDocumentProperties")
            Throw thrownException
        Finally
            ' Only the references are released; nothing is saved here, so the written names remain
            ' unsaved in the workbook.
            objWorkbook = Nothing
            objWorksheet = Nothing
            objBuiltinDocumentProperties = Nothing

        End Try

    End Sub
#End Region

#End Region

#Region " Events "
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per method's catch-all branch, running
    ''' consecutively from 2004952 for PreInit to 2004958 for DisplayBuiltinDocumentProperties; a
    ''' newly wrapped method needs its own value.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU4x4122_PreInit_Error = 2004952
        AU4x4122_Init_Error = 2004953
        AU4x4122_InitComplete_Error = 2004954
        AU4x4122_PreTest_Error = 2004955
        AU4x4122_Test_Error = 2004956
        AU4x4122_TestComplete_Error = 2004957
        AU4x4122_DisplayBuiltinDocumentProperties_Error = 2004958
    End Enum
#End Region
End Class
