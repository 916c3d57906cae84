' Grades one Excel exercise by overriding the assigned-unit lifecycle of AssignedUnit.Manager.
' PreInit validates the application and saves the user's settings into pioUserParameters. Init
' copies the exercise file from the source folder to the destination folder and opens the copy in
' Excel, and InitComplete saves it. PreTest runs a chain of checks on that workbook and stops at
' the first state that is not Ok; Test then scores the font name and size of several ranges on the
' first sheet. TestComplete closes files and restores the settings saved in PreInit, and every
' phase traces its entry and each exit.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Excel

Friend Class AU4x4117
    Inherits AssignedUnit.Manager
    ''' <summary>
    ''' Settings captured by PreInit and handed back to RestoreParamUser in TestComplete; it stays
    ''' Nothing when PreInit returns early because validation was not Ok.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
#Region "Inner degree managment"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase plus CheckFontSize, running
    ''' consecutively from 2004919 to 2004925, so a logged number identifies which method failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4117_PreInit_Error = 2004919
        AU4x4117_Init_Error = 2004920
        AU4x4117_InitComplete_Error = 2004921
        AU4x4117_PreTest_Error = 2004922
        AU4x4117_Test_Error = 2004923
        AU4x4117_TestComplete_Error = 2004924
        AU4x4117_CheckFontSize_Error = 2004925
    End Enum
#End Region

#Region "Implementation of Masters Properties and Methods"

    ''' <summary>
    ''' Reports System.Guid.Empty as this unit's identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Guid = System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths as Component.Paths; Shadows hides any base member of
    ''' the same name, and the setter writes to that same base field, so reads and writes here share
    ''' one object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the validation state as soon as it is not Ok, skipping the common tasks and the
    ''' settings snapshot; when every step succeeds, the value assigned to PreInit is replaced by
    ''' the base class result.
    ''' </summary>
    Public Overrides Function PreInit() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'PreInit spécifique du composant
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            If PreInit.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Exit Function
            End If

            'On deffectue toutes les taches de PreInit communes a tous les AU
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'On save les paramétres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type carry their own error number and are passed up
            ' unchanged, while the next handler wraps anything else with PreInit_Error; every
            ' method below uses the same two-handler pattern and calls FinTrace on each exit path.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_PreInit_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oApplicationException
        End Try
        ' Reached only when validation was Ok and the common tasks and settings snapshot did not
        ' throw, so the base PreInit decides the final state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        'Appel du contractant
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the destination
    ''' folder under File_DestinationName_1, opens and activates that copy, turns off comment
    ''' indicators, maximizes the window, then runs FinalTasks with the source path and the exercise
    ''' folder under the personal folder.
    ''' </summary>
    Public Overrides Function Init() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFiles As Client.Plugin.Base.Component.FileInfos
        Dim oFolders As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            'Init spécifique du composant

            'On Initisialise les variables
            oFolders = New Client.Plugin.Base.Component.FolderInfos()
            oFolders.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the destination folder; PreTest and TestComplete derive the
            ' folder with the same expression, and PreTest rebuilds the file path from the same
            ' File_DestinationName_1 key, so these must stay in step for the opened copy to be
            ' found again.
            oFolders.DestinationFolder = Paths(Resources)

            ' Only one source and destination pair is registered in FileInfosList, so FileCopy
            ' handles a single file.
            oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolders.FileInfosList.Add(oFiles)

            'On copy les fichiers

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)

            'On ouvre le fichiers
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()

            'DESACTIVE ACTIVATION DES COMMENTAIRES SI SURVOL
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            'On deffectue toutes les taches de Init communes a tous les AU
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)

            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_Init_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oApplicationException
        Finally
            ' Clearing the local references in Finally covers both the normal path and the rethrow
            ' paths.
            oWorkBook = Nothing
            oFiles = Nothing
            oFolders = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        'Appel du contractant
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Saves whichever workbook is active once initialisation is done; with no workbook open the
    ''' save is skipped and the base result is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'InitComplete spécifique du composant

            'Ajout des actions à réaliser après l'initialisation de l'exercice
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_InitComplete_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        'Appel du contractant
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok without calling
    ''' the base PreTest; the sheet, comment and theme checks all work on the workbook variable
    ''' passed to GetWorkBook, so they must come after it.
    ''' </summary>
    Public Overrides Function PreTest() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'On deffectue toutes les taches de PreTest communes a tous les AU
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            'PreTest spécifique du composant

            My.Component.ApplicationManager.Activate()

            ' Excel has been brought to the front by the line above before the edit-mode check
            ' runs.
            PreTest = My.Component.PreTest.IsInEditMode(Resources)
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            'Activation du classeur éléments de réponse
            PreTest = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' oWorkBook was handed to GetWorkBook along with the full path of the destination
            ' copy; every check below reads that same variable.
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            'Verification que le classeur ne soit pas masqué
            PreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)

            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            'Vérification que le classeurs contient bien 1 feuille
            PreTest = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)

            ' The sheet-name check below passes index 0, while the two comment checks after it
            ' pass 1 and 2, each with cell D11.
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            'Verification que la feuille appelée porte bien le nom correspondant au nom attendu
            PreTest = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)

            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

            'Vérification de la présence de commentaire
            PreTest = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D11")
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            PreTest = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If
            ' The theme is read from the same workbook, and a failing theme check returns its own
            ' state like the checks before it.
            PreTest = My.Component.PreTest.isMedianTheme(Resources, (oWorkBook.Theme))
            If PreTest.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Exit Function
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_PreTest_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oApplicationException
        Finally
            ' Finally clears the reference on every exit, including the early Exit Function
            ' returns inside the Try.
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        'Appel du contractant
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Returns an Ok state whenever grading finishes; the verdict travels in result, with Score 0
    ''' and the message of the first failing check, or 100 with HtmlWellDone. The checks run in
    ''' order and the first failure returns, so the learner gets a single message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' result is replaced by a fresh object before anything else, so a score from an earlier
        ' run cannot leak into this one.
        result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'Affectation du classeur Actif
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' The workbook was read from ActiveWorkbook above, outside the Try, so Test grades
        ' whichever workbook is active (the one PreTest required to be active), and a failure
        ' while reading it is not wrapped with Test_Error.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            'Test spécifique du composant
            oSheet = CType(oWorkBook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Excel returns DBNull for Font.Name or Font.Size when the cells of a range do not
            ' share one value; CheckFontSize lets such mixed ranges pass and fails only a range
            ' whose single shared name or size differs from Var_Font or Var_Size.
            oRange = oSheet.Range("A1")

            '-------------------------------Exercice 4X4117--------------------------'
            'A1() : Sélectionnez la cellule A1'
            If oRange.Text.ToString = "" Then
                ' A1 displaying no text fails with Html_Response_B before any font is read.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la police des cellules A1:Z100
            If Not CheckFontSize(result, oSheet, "A1:Z100", "Html_Response_C") Then Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            'A2() : Sélectionnez la plage A1:Z100'
            If IsDBNull(oRange.Font.Name) Or oRange.Font.Name.ToString = Resources.GetStringValue("Var_Font") Then
                ' This test on A1 alone is the reverse of CheckFontSize: A1 fails when its font
                ' name is undetermined or equals Var_Font. With Var_Font set to F, A1:Z100 got
                ' here because it is either all F or mixed; A1 in F fails now, so passing needs A1
                ' in another font, which makes A1:Z100 mixed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la police des cellules A2:A100
            If Not CheckFontSize(result, oSheet, "A2:A100", "Html_Response_E") Then Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            'Vérification de la police des cellules B1:Z1
            If Not CheckFontSize(result, oSheet, "B1:Z1", "Html_Response_D") Then Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            'Vérification de la police des cellules A1:B1
            If Not CheckFontSize(result, oSheet, "A1:B1", "Html_Response_F") Then Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            'Vérification de la police des cellules A1:A2
            If Not CheckFontSize(result, oSheet, "A1:A2", "Html_Response_F") Then Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ' Runs after A2:A100, B1:Z1, A1:B1 and A1:A2 were checked and fails A1 when its size
            ' equals Var_Size. Because A1's name differs from Var_Font, A1:B1 and A1:A2 pass only
            ' as mixed ranges; for a score of 100, B1 and A2 therefore need a name different from
            ' A1's, and since A1's size must not be Var_Size, a size different from A1's as well.
            If IsDBNull(oRange.Font.Size) Or oRange.Font.Size.ToString = Resources.GetStringValue("Var_Size") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si on arrive ici, alors l'exercice est juste
            result.Score = 100
            ' Reached only when no check returned early.
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString(), ex)
            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_Test_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oApplicationException
        Finally
            oWorkBook = Nothing
            oSheet = Nothing
            oRange = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes working file 1 after the common tasks and the edit-mode check, then runs
    ''' CloseOtherFiles, restores the settings kept in pioUserParameters and closes everything in
    ''' the Jalralor folders. The first state that is not Ok stops the sequence and is returned
    ''' instead of the base result.
    ''' </summary>
    Public Overrides Function TestComplete() As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'On deffectue toutes les taches de TestComplete communes a tous les AU
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)

            If TestComplete.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On a fatal state, the files in the Jalralor folders are closed first. If
                ' that closing fails, its own state is returned instead of the common-tasks
                ' state.
                If TestComplete.ReadyState = Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme les fichiers ouverts dans les ePrima
                    Dim ReadyState As Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return ReadyState
                    End If
                End If

                ' Unless the closing step failed, the caller receives the common-tasks state still
                ' held in TestComplete, for None as for any other non-Ok state.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'TestComplete spécifique du composant
            TestComplete = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check from PreTest is reused here, so no file is closed while it
            ' reports a state other than Ok.
            If TestComplete.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Insert here Test Complete Actions
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des fichiers ouverts hors ePrima (windows7 oblige)

            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Restore les parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'On ferme les activités jalralor ouvertes
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Settings were restored just above, before this final close; if the close fails its
            ' state is returned, otherwise the base TestComplete decides.
            If TestComplete.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_TestComplete_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Appel du contractant
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Pre-Test"

    ''' <summary>
    ''' Compares the font name, then the size, of the range at sRange with Var_Font and Var_Size. It
    ''' returns True when both match or when a property is DBNull because it is mixed across the
    ''' range; on the first uniform mismatch it sets Score 0 with the message under key sResponse
    ''' and returns False. Example: A1:B1 with both cells in one font other than Var_Font returns
    ''' False at the name test, while two different fonts skip that test.
    ''' </summary>
    Private Function CheckFontSize(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal sRange As String, ByVal sResponse As String) As Boolean
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckFontSize")
        Try
            oRange = oSheet.Range(sRange)

            If Not IsDBNull(oRange.Font.Name) Then
                If oRange.Font.Name.ToString <> Resources.GetStringValue("Var_Font") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue(sResponse)
                    Trace.TraceInformation("Retour : False")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize", "sResponse : " & sResponse)
                    Return False
                End If
            End If

            If Not IsDBNull(oRange.Font.Size) Then
                ' Size is compared as text, so Var_Size must match the value exactly as
                ' Double.ToString formats it in the current culture; a size of 11 gives "11".
                If oRange.Font.Size.ToString <> Resources.GetStringValue("Var_Size") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue(sResponse)
                    Trace.TraceInformation("Retour : False")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize", "sResponse : " & sResponse)
                    Return False
                End If
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize")
            Throw
        Catch ex As Exception
            Dim oApplicationException As Common.Exceptions.WindowsApplicationException
            ' Other exceptions, such as one raised by an invalid address in sRange, are wrapped
            ' with CheckFontSize_Error; Test then rethrows the wrapped exception unchanged because
            ' it is already a WindowsApplicationException.
            oApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la police et taille de la plage de cellules" & sRange & Me.GetType.ToString(), ex)
            oApplicationException.ErrorNumber = AU4x4117.enuExceptionNumber.AU4x4117_CheckFontSize_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize")
            Throw oApplicationException
        Finally
            oRange = Nothing
        End Try
        ' Reached when neither comparison found a uniform mismatch, including when both properties
        ' are DBNull.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckFontSize", "True")
        Return True
    End Function

#End Region

End Class
