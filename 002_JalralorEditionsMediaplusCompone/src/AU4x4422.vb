' Runs one graded Excel exercise through the base manager's lifecycle: environment checks and
' saving the user's settings, copying and opening a workbook, validating it, scoring it and
' cleaning up. PreInit stores the user parameters in pioUserParameters, and TestComplete hands
' them back to RestoreParamUser, so PreInit must run before TestComplete. Init copies a source
' file into the folder given by Paths(Resources) and opens the copy; PreTest and TestComplete find
' that same file by the same folder and resource name. Test scores the exercise only from the
' rotation of one named shape on the first sheet. Each phase traces its entry and every exit, and
' wraps unexpected exceptions with its own error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component

Friend Class AU4x4422
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each lifecycle phase has its own error number, set on the WindowsApplicationException built
    ''' in that phase's generic catch block, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>AU4x4422_PreInit_Error</summary>
        AU4x4422_PreInit_Error = 2005348
        ''' <summary>AU4x4422_Init_Error</summary>
        AU4x4422_Init_Error = 2005349
        ''' <summary>AU4x4422_InitComplete_Error</summary>
        AU4x4422_InitComplete_Error = 2005350
        ''' <summary>AU4x4422_PreTest_Error</summary>
        AU4x4422_PreTest_Error = 2005351
        ''' <summary>AU4x4422_Test_Error</summary>
        AU4x4422_Test_Error = 2005352
        ''' <summary>AU4x4422_TestComplete_Error</summary>
        AU4x4422_TestComplete_Error = 2005353
    End Enum

    'Informations user à sauvegarder dans la méthode PreInit()
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' Unit.Guid - (4x4422)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim leGuid As System.Guid

            Return leGuid
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths; the rest of the class uses both its named members and its
    ''' Resources-indexed form Paths(Resources), which Init uses as the destination folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property


    ''' <summary>
    ''' Runs the environment checks, then the common tasks, then saves the user parameters, stopping
    ''' at the first step that does not succeed; returns the base result only when every step
    ''' passes.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifications de base: OS, Office, version du client Mediaplus, ...
            Dim leReadyStateTestEnvironnement As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the environment check is returned as is, so CommonTasks and
            ' SaveParamUser do not run and pioUserParameters stays unset.
            If leReadyStateTestEnvironnement.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return leReadyStateTestEnvironnement
            End If

            'Vérifications de base: Clôture du fichier JalralorTask, fermeture de l'application excel, ...
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch appliExcept As WindowsApplicationException
            ' A WindowsApplicationException is already wrapped and numbered, so it is rethrown
            ' with a bare Throw, which keeps its stack trace and error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which carries the PreInit error number and is logged
            ' before it is thrown.
            Dim lExceptionAppliWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                      + Me.GetType().ToString(), e)
            lExceptionAppliWindows.ErrorNumber = enuExceptionNumber.AU4x4422_PreInit_Error
            Trace.TraceError("Error : " + lExceptionAppliWindows.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lExceptionAppliWindows
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file and opens the copy in Excel, then runs the shared final tasks;
    ''' PreTest later looks for this copy under the same folder and destination name.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lFileCopy As FileInfos
        Dim lFoldersInfos As FolderInfos
        Dim lWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            lFoldersInfos = New FolderInfos
            lFoldersInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder set here is Paths(Resources), the same location PreTest
            ' searches and TestComplete clears.
            lFoldersInfos.DestinationFolder = Paths(Resources)

            ' The source and destination names come from resources, so the copy can be renamed
            ' without changing the name the user's workbook is later checked against.
            lFileCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            lFoldersInfos.FileInfosList.Add(lFileCopy)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lFoldersInfos)

            'Ouverture du Workbook cible.
            lWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' Opened by the full path of the copy, the workbook is then activated so that the
            ' later window settings apply to its window and InitComplete saves this workbook as
            ' the active one.
            DirectCast(lWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If lWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' The last argument is the full path of the exercise folder under the user's personal
            ' folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim lExceptionAppliWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                      + Me.GetType().ToString(), e)
            lExceptionAppliWindows.ErrorNumber = enuExceptionNumber.AU4x4422_Init_Error
            Trace.TraceError("Error : " + lExceptionAppliWindows.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lExceptionAppliWindows
        Finally
            ' These assignments run on both the success and the failure path, and on success they
            ' run before the final trace and the base call.
            lWorkbook = Nothing
            lFileCopy = Nothing
            lFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whichever workbook is active, expected to be the copy activated in Init; when no
    ''' workbook is open there is nothing to save and the step is skipped.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Sauvegarde du classeur cible et l'activer pour la saisie
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim lExceptionAppliWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                      + Me.GetType().ToString(), e)
            lExceptionAppliWindows.ErrorNumber = enuExceptionNumber.AU4x4422_InitComplete_Error
            Trace.TraceError("Error : " + lExceptionAppliWindows.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lExceptionAppliWindows
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks on the user's workbook and returns the first non-Ok state, so
    ''' later checks never run on a workbook that failed an earlier one; the base PreTest result is
    ''' returned only when all checks pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lReadyState As AssignedUnit.ReadyState
        Dim lWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Vérifications de base: OS, Office, version du client Mediaplus, ...
            lReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'On active l'application
            My.Component.ApplicationManager.Activate()

            lReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérifier que c'est bien le classeur qui a été créé (et modifié) par l'utilisateur
            lReadyState = My.Component.PreTest.GetWorkBook(Resources, lWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérifications de base: Classeur visible
            lReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'valider que classeur est actif
            lReadyState = My.Component.PreTest.IsWorkBookActive(Resources, lWorkbook)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérifier le nombre de feuilles dans le classeur
            lReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, lWorkbook)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            'Vérifier le nom des feuilles dans le classeur
            lReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, lWorkbook, 0)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If
            'Vérifier le commentaire dans le classeur
            lReadyState = My.Component.PreTest.IsCommentOK(Resources, lWorkbook, 1, "I9")
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérifier la textBox
            lReadyState = My.Component.PreTest.IsTextBoxOK(Resources, lWorkbook, 1)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérifier l'image
            lReadyState = My.Component.PreTest.IsPictureOK(Resources, lWorkbook, 1)
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim lExceptionAppliWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                      & Me.GetType().ToString(), e)
            lExceptionAppliWindows.ErrorNumber = enuExceptionNumber.AU4x4422_PreTest_Error
            Trace.TraceError("Error : " & lExceptionAppliWindows.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lExceptionAppliWindows
        Finally
            lWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the exercise only by the rotation of the shape named by the Var_PictureName resource
    ''' on the first sheet of the active workbook; both outcomes return an Ok state, and the score
    ''' and message in result carry the grade.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        ' result is replaced with a new object before any check, so the caller never sees a value
        ' passed in.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        lWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            lWorksheet = lWorkbook.Sheets.Item(1)
            lShape = lWorksheet.Shapes.Item(Resources.GetStringValue("Var_PictureName"))

            ' Rotation must equal exactly 270: a picture turned three quarter-turns clockwise from
            ' 0 gives 270 and scores 100, while 90, 180, 0 or a value such as 269.5 scores 0 with
            ' the Html_Response_A message.
            If lShape.Rotation <> 270 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' The failing branch returns here, so the final Ok trace below is logged only for
                ' a passing answer.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim lExceptionAppliWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                      & Me.GetType().ToString(), e)
            lExceptionAppliWindows.ErrorNumber = enuExceptionNumber.AU4x4422_Test_Error
            Trace.TraceError("Error : " & lExceptionAppliWindows.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lExceptionAppliWindows
        Finally
            lWorkbook = Nothing
            lWorksheet = Nothing
            lShape = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common end checks, then edit mode, closes the working file and any other files,
    ''' restores the saved user parameters, and finally closes all files in the exercise folders,
    ''' stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Vérifications de base: OS, Office, version du client Mediaplus, ...
            Dim leReadyStateTestComplete As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If leReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Permet de cloturer tous les documents dans le cas ou l'on a récupéré un fichier TELECHARGER
                If leReadyStateTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim leReadyStateTestCompleteClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If leReadyStateTestCompleteClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return leReadyStateTestCompleteClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok state from CommonTasks ends the phase here, so the user parameters
                ' are not restored on this path.
                Return leReadyStateTestComplete

            End If

            'Fermer les classeurs ouverts par l'utilisateur dans l'application.
            leReadyStateTestComplete = My.Component.PreTest.IsInEditMode(Resources)
            If leReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return leReadyStateTestComplete
            End If

            'Fermer le classeur
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer l'application Solutions
            leReadyStateTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If leReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return leReadyStateTestComplete
            End If

            'Restoration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Suppression des fichiers dans les dossiers JALRALOR
            leReadyStateTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If leReadyStateTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return leReadyStateTestComplete
            End If

        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim lExceptionAppliWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                      & Me.GetType().ToString(), e)
            lExceptionAppliWindows.ErrorNumber = enuExceptionNumber.AU4x4422_TestComplete_Error
            Trace.TraceError("Error : " & lExceptionAppliWindows.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lExceptionAppliWindows
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


End Class
