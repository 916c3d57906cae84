' Runs one Excel exercise through the plugin lifecycle: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit validates Excel and stores the user's settings in pioUserParameters,
' and TestComplete restores them, so PreInit must succeed first for that restore to get real
' values. Init copies the exercise workbook to a destination folder and opens it. PreTest checks
' that this workbook is open, visible and active, and Test scores the layout of cell A5 as 0 or
' 100. Each phase brackets its work with DebutTrace/FinTrace, passes WindowsApplicationException
' through unchanged and wraps any other exception with that phase's error number.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x4208
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from 2005028 to 2005033. It is set on the
    ''' wrapping exception, so callers can tell which phase failed even where two phases share the
    ''' same message text.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4208_PreInit_Error = 2005028
        AU4x4208_Init_Error = 2005029
        AU4x4208_InitComplete_Error = 2005030
        AU4x4208_PreTest_Error = 2005031
        AU4x4208_Test_Error = 2005032
        AU4x4208_TestComplete_Error = 2005033
    End Enum

    ' Attribut local
    Private pioUserParameters As Tools.UserParameters


    ''' <summary>
    ''' Returns Guid.Empty rather than an identifier of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            Return System.Guid.Empty
        End Get

    End Property


    ''' <summary>
    ''' Shadows the base member and reads and writes pioPaths, a field not declared in this class.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace before leaving, including early returns and both
        ' catch blocks, so each DebutTrace is matched exactly once.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Vérifie si l'application excel est une application valide
            Dim Result As AssignedUnit.ReadyState
            ' A non-Ok result goes straight back to the caller. CommonTasks does not run, no user
            ' parameters are saved, and MyBase.PreInit is not called.
            Result = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Result
            End If

            ' Exécute les conditions initiales communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde dans la bdd des paramètres par défaut
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch LocalException As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as is with its stack trace kept.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch LocalException As System.Exception
            ' Any other failure is wrapped and the original is kept as the inner exception, then
            ' logged through Trace before being thrown.
            Dim ResultException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, LocalException)
            ResultException.ErrorNumber = enuExceptionNumber.AU4x4208_PreInit_Error
            Trace.TraceError("Error : " & ResultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ResultException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after validation, common tasks and the parameter save
        ' have all succeeded.
        Return MyBase.PreInit

    End Function



    ''' <summary>
    ''' Actions à effectuer avant l'Init
    ''' </summary>
    ''' <returns>Un code de réponse</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Starts as Nothing so the Finally block can clear it even when the copy or Open fails.
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim FileToCopy As FileInfos
        Dim FolderToCopy As FolderInfos
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Builds a single-file copy request. The source folder is SourceFilePath and the
        ' destination is Paths(Resources). One FileInfos pairs the File_SourceName_1 and
        ' File_DestinationName_1 resource names.
        Try
            ' Création d'une nouvelle classe FolderCopy
            FolderToCopy = New FolderInfos
            ' ajout 1ère info : fichier source
            FolderToCopy.SourceFolder = Me.Paths.SourceFilePath
            ' ajout 2ème info : dossier destination
            FolderToCopy.DestinationFolder = Me.Paths(Me.Resources)

            ' File_DestinationName_1 is reused below to open the copied file and again in PreTest
            ' to find it, so all three uses must name the same file.
            FileToCopy = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                       Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderToCopy.FileInfosList.Add(FileToCopy)

            ' Copie du fichier dans le dossier personnel
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderToCopy)

            ' ouvre le 1er document

            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(FolderToCopy.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' Activer le classeur
            workbook.Activate()

            ' Turns off comment indicators for the whole Excel application, not just this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not workbook Is Nothing Then
                ' Maximizes whatever window is active. After workbook.Activate that is the copied
                ' exercise file.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Exécute  les conditions communes finales de l'init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch LocalException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch LocalException As System.Exception
            Dim ResultException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, LocalException)
            ResultException.ErrorNumber = enuExceptionNumber.AU4x4208_Init_Error
            Trace.TraceError("Error : " & ResultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ResultException

        Finally
            ' Runs on success and on failure, dropping the local references before the final trace
            ' and the base call.
            workbook = Nothing
            FileToCopy = Nothing
            FolderToCopy = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Returned only when the copy, open and FinalTasks all completed without throwing.
        Return MyBase.Init

    End Function


    ''' <summary>
    ''' Actions à effectuer lorsque que les liens sont à l'état prêt et cliquables
    ''' </summary>
    ''' <returns>Un code de réponse</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The save is skipped when no workbook is open, because there would be no
            ' ActiveWorkbook to save. It saves whichever workbook is active at that moment.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch LocalException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch LocalException As System.Exception
            ' Reuses the Init wording. Only the error number marks this as an InitComplete
            ' failure.
            Dim ResultException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, LocalException)
            ResultException.ErrorNumber = enuExceptionNumber.AU4x4208_InitComplete_Error
            Trace.TraceError("Error : " & ResultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ResultException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function


    ''' <summary>
    ''' Actions à effectuer avant le Test
    ''' </summary>
    ''' <returns>Un code de réponse</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Holds the result of each check in turn. The first non-Ok result is returned at once, so
        ' later checks run only when all earlier ones passed.
        Dim Result As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


            '================================
            '=========Tests communs==========
            '================================
            Result = My.Component.PreTest.CommonTasks(Me.Resources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Brings Excel forward after the common checks and before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            Result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            '================================
            '======Tests spécifiques=========
            '================================

            'On recherche si le fichier est ouvert
            Result = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' workbook starts as Nothing and is passed to GetWorkBook along with the full expected
            ' path. The active, sheet-count, sheet-name, cell and comment checks after it all
            ' receive whatever workbook holds after this call.
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            'On test si il n'est pas masqué
            Result = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            'On verifie que c'est le bon fichier 
            Result = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If


            'On teste le nombre d'onglet 
            Result = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If


            'on test si c'est le bon fichier 
            Result = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, 0)
            ' A failure on the sheet names stops here, before any cell content is examined.
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            'on test si les cellule sont saisie
            Dim aoSheetNameSources(,) As Object = New Object(0, 1) {}
            ' A two-dimensional array with one row and two columns, pairing 1 with "A5". A5 on
            ' Sheets(1) is the same cell that Test later inspects.
            aoSheetNameSources(0, 0) = 1
            aoSheetNameSources(0, 1) = "A5"

            Result = My.Component.PreTest.IsValidCell(Me.Resources, workbook, aoSheetNameSources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            'cellule avec comment
            Result = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, 1, "E12")
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Both E12 and L11 go through IsCommentOK with 1, and E12 is checked first.
            Result = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, 1, "L11")
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            'cellule qui n'ont pas de commentaire
            Result = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, 2, "D11")
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' D11 is checked with 2, then 3, then 4, and the first non-Ok result among them is
            ' returned.
            Result = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, 3, "D11")
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            Result = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, 4, "D11")
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If
            

        Catch LocalException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch LocalException As System.Exception
            Dim ResultException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, LocalException)
            ResultException.ErrorNumber = enuExceptionNumber.AU4x4208_PreTest_Error
            Trace.TraceError("Error : " & ResultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ResultException
        Finally
            ' Also runs on the early Return paths inside the Try, so workbook is cleared on every
            ' exit.
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every common and specific check returned Ok.
        Return MyBase.PreTest

    End Function


    ''' <summary>
    ''' Test de l'exercice
    ''' </summary>
    ''' <param name="result">score et résultat</param>
    ''' <returns>Un code de réponse</returns>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
        ' The ByRef result is replaced before anything can fail, so the caller always receives a
        ' fresh object, even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read before the Try and before DebutTrace, so an exception here is neither wrapped with
        ' the Test error number nor traced. Test reads the active workbook and relies on PreTest
        ' having checked that it is the exercise file.
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try


            worksheet = workbook.Sheets(1)
            ' The branches below are tested in this order, and the first match sets the score and
            ' message. First, the merge area must be exactly A5 through A10, and an unmerged A5
            ' reports $A$5 and gets response D. Next, an empty A5 gets A. Then an orientation
            ' matching Var_NoOrientation gets C, and any other orientation than Var_OrientationC5
            ' gets B.
            range = worksheet.Range("A5")

            'first of all test if the cell is a merged cell and if the merging is correct
            'on vérifie si elle est fusionnée
            If range.MergeArea.Address() <> "$A$5:$A$10" Then
                ' A wrong answer is a normal outcome, not an error. The score is 0, and the state
                ' is still Ok, with the response key passed to the trace.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf range.Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf range.Orientation.ToString = Resources.GetStringValue("Var_NoOrientation") Then
                ' The no-orientation case comes before the general mismatch so it gets its own
                ' message C instead of B. Orientation is compared through ToString, so both
                ' resource values must match that text form.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf range.Orientation.ToString <> Resources.GetStringValue("Var_OrientationC5") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when A5 is merged over A5:A10, holds a value and has the orientation
            ' named by Var_OrientationC5.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch LocalException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch LocalException As System.Exception
            Dim ResultException As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, LocalException)
            ResultException.ErrorNumber = enuExceptionNumber.AU4x4208_Test_Error
            Trace.TraceError("Error : " & ResultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ResultException
        Finally
            ' Clears the Excel references whether the test scored, returned early or threw.
            workbook = Nothing
            worksheet = Nothing
            range = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Also the state returned after a full score. Every branch that does not throw reports Ok
        ' and puts the verdict in result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Actions à effectuer après le test
    ''' </summary>
    ''' <returns>Un code de réponse</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim Result As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A None state is handled apart from other non-Ok states. With None, the exercise
            ' folders are closed first and a failure there is returned instead. For example,
            ' CommonTasks gives None and CloseAllFilesInJalralorFolders gives Ok, so TestComplete
            ' returns None. Any other non-Ok state is returned directly.
            Result = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim Result2 As AssignedUnit.ReadyState
                    Result2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Result2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Result2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            ' Runs the same edit-mode check as PreTest before any file is closed.
            Result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            '================================
            '======Tests spécifiques=========
            '================================

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des autres fichiers
            Result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The CloseWorkingFile result above is not checked, but a non-Ok CloseOtherFiles stops
            ' here, before user settings are restored.
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            ' Puts back the settings saved by PreInit, after the working and other files are
            ' closed and before the folders are cleaned up. If PreInit never saved them,
            ' pioUserParameters is Nothing here.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Closes files under the destination folder and the template folder. A non-Ok result
            ' is returned in place of the base result.
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

        Catch LocalException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch LocalException As System.Exception
            Dim ResultException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, LocalException)
            ResultException.ErrorNumber = enuExceptionNumber.AU4x4208_TestComplete_Error
            Trace.TraceError("Error : " & ResultException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ResultException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after the common tasks, file closing, settings restore and folder cleanup
        ' all succeeded.
        Return MyBase.TestComplete

    End Function


End Class
