' Grades one Excel exercise for the host client, one lifecycle phase at a time. PreInit checks the
' application and saves the user's settings, and Init copies the exercise workbook into a working
' folder and opens it. InitComplete saves that workbook, and PreTest checks that the workbook, its
' sheets, the cells B4:B18 and the comment in N22 can be tested. Test scores the column, and
' TestComplete closes the files and restores the settings. The phases share pioUserParameters,
' which PreInit fills and TestComplete reads, and the destination folder from Paths(Resources),
' which Init, PreTest and TestComplete all use. Each phase returns at the first non-Ok ReadyState,
' passes WindowsApplicationException through unchanged, and wraps any other exception with one of
' this class's error numbers.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports ComponentTools = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports System.Runtime.InteropServices
'''<summary>
''' Class de gestion de l'unité assignée
''' </summary>
Friend Class AU4x4303
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Liste des Enumérations des différents numéros d'erreur de cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each value tags the exceptions wrapped by exactly one method of this class, so the
        ''' ErrorNumber of a caught WindowsApplicationException tells which phase or check failed;
        ''' the nine values must stay distinct.
        ''' </summary>
        AU4x4303_PreInit_Error = 2005102
        AU4x4303_Init_Error = 2005103
        AU4x4303_InitComplete_Error = 2005104
        AU4x4303_PreTest_Error = 2005105
        AU4x4303_Test_Error = 2005106
        AU4x4303_TestComplete_Error = 2005107
        AU4x4303_ContentCellSTA_Error = 2005108
        AU4x4303_FormatCellCorrect_Error = 2005109
        AU4x4303_CheckEmptyCell_Error = 2005110
    End Enum

    ''' <summary>
    ''' Holds the user settings captured by PreInit, which TestComplete hands back to
    ''' RestoreParamUser; it stays Nothing until PreInit reaches the save step, so TestComplete
    ''' depends on PreInit having run on this same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    '''<summary>
    ''' Guid de cette classe. Attribut obligatoire pour identifier une assigned unit
    '''</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' Narrows the base-class pioPaths field to the Excel component's Paths type so that
            ' SourceFilePath, PersonalFolder, TemplateFolder and the default indexer
            ' Paths(Resources) can be reached; if pioPaths holds an object of another type, CType
            ' throws.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            ' Writes back into the shared base field, so the base class and this property always
            ' work on the same Paths object.
            pioPaths = value
        End Set
    End Property

    '''<summary>
    ''' Operation de pré-initialisation, qui doit obligatoirement être appelée par le client Mediaplus avant
    ''' toutes les autres opérations de test et validation
    '''</summary>
    '''<returns>ReadyState : resultat de l'operation</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below makes exactly one FinTrace call to pair with this DebutTrace,
        ' including the early return and both catch branches.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            ' The application check comes first; when it is not Ok, its state goes straight back
            ' to the client and neither the common tasks, the settings save nor MyBase.PreInit
            ' run.
            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oState
            End If

            ' Appel des tâches communes 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch oEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already wrapped by the shared component code are rethrown unchanged, so
            ' their own error numbers reach the client intact.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this class's name and the PreInit error number,
            ' logged through Trace.TraceError, and then thrown with the original as its inner
            ' exception.
            Dim oNewEx As New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_PreInit_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oNewEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' This line runs only when the check and both tasks succeeded, and the phase result is
        ' then whatever the base class returns.
        Return MyBase.PreInit()

    End Function

    '''<summary>
    ''' Opération d'initialisation de l'environement obligatoirement implémentée
    ''' Elle doit obligatoirement être exécutée par le client Mediaplus suite à 
    ''' l'opération de pré-initialisation
    '''</summary>
    '''<returns>ReadyState : resultat de l'operation</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim poFolderInfos As FolderInfos
        Dim poFileInfos As FileInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            ' The source is the exercise's source path and the destination is the folder given by
            ' the default indexer Paths(Resources); PreTest and TestComplete use the same indexer,
            ' so they look for the working copy where it was copied.
            poFolderInfos = New FolderInfos
            poFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            poFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Builds a single file pair that copies the resource-named File_SourceName_1 under the
            ' name File_DestinationName_1.
            poFileInfos = New FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("File_SourceName_1"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("File_DestinationName_1"))
            poFolderInfos.FileInfosList.Add(poFileInfos)

            ' The copy must exist before the Open below, because that Open reads from the
            ' destination folder and not from the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(poFolderInfos)

            ' Opens the working copy by absolute path: Combine joins the destination folder with
            ' File_DestinationName_1, and GetFullPath resolves any relative parts of the result.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(poFolderInfos.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()

            ' Changes an application-wide Excel setting so that the small markers on commented
            ' cells are hidden.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            ' Maximizes the active Excel window once the workbook has been opened and activated.
            If Not oWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            ' Appel des tâches communes 
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_Init_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oNewEx
        Finally
            ' Clears only the local references, so the workbook stays open in Excel for the
            ' following phases.
            oWorkBook = Nothing
            poFileInfos = Nothing
            poFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Returns the base Init result, but only after every step above has finished without an
        ' exception.
        Return MyBase.Init()

    End Function

    '''<summary>
    ''' Opération de post-initialisation. Exécutée par le client Mediaplus suite à l'initialisation
    ''' de l'évironnement de l'AU
    '''</summary>
    '''<returns>ReadyState : resultat de l'operation</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            'Vérifie si Excel est démarré et que des classeurs sont ouverts
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saves whichever workbook is active, normally the copy that Init opened and
                ' activated; the Count test skips the save when Excel has no workbook open.
                CType(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).Save()
            End If


        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_InitComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oNewEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        ' The base InitComplete result is returned when the save succeeded or was skipped.
        Return MyBase.InitComplete()

    End Function

    '''<summary>
    ''' Opération de pré-test. Exécutée par le clientMediaplus avant le test de l'unité assignée
    '''</summary>
    '''<returns>ReadyState : resultat de l'operation</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Try
            Dim arrArray As Object(,)

            'Vérifie si l'environement Excel est OK pour continuer le test
            oState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The checks run in a fixed order, and the first non-Ok state is returned as it is, so
            ' each later check can rely on the earlier ones having passed.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            ' Brings Excel forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            'Vérifie si l'environement Office est OK pour continuer le test
            oState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            ' Builds the path the same way as Init, from the Paths(Resources) folder plus
            ' File_DestinationName_1; the workbook variable given here is the one every remaining
            ' check receives.
            oState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("File_DestinationName_1"))))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            'Vérifie que plusieurs fichiers sont chargés avec le même nom
            oState = My.Component.PreTest.IsWorkBookHide(Me.Resources, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("File_DestinationName_1"))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            ' Vérification si le classeur est bien actif 
            oState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            'Vérification si le nombre de feuilles est correct 
            oState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            ' Passes the 0 argument through unchanged to the shared sheet-name check.
            oState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            'Vérifie si les cellules sont vides
            arrArray = New Object(0, 1) {}
            ' New Object(0, 1) gives one row and two columns: column 0 holds sheet index 1 and
            ' column 1 holds the address B4:B18, the same range that Test grades.
            arrArray(0, 0) = 1
            arrArray(0, 1) = "B4:B18"
            oState = My.Component.PreTest.IsValidCell(Me.Resources, oWorkBook, arrArray)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

            'Vérification des commentaires de cellule
            oState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "N22")
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oState
            End If

        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_PreTest_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oNewEx
        Finally
            ' Clears only the local reference, so the workbook remains open and active for Test.
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()

    End Function

    '''<summary>
    ''' Opération de test de l'unité assignée effectuée par le client Mediaplus qui doit récupérer
    ''' le résultat (dans des classes Result, définis dans les interfaces du client Mediaplus)
    '''</summary>
    '''<returns>ReadyState : resultat de l'operation</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' A fresh Result is assigned before anything else, so the caller's ByRef variable is
        ' replaced even if an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Uses the active workbook instead of reopening the file by path; PreTest has already
        ' checked that the working copy is the active workbook.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Sheets(1) is the first sheet because Excel interop indexes from 1; the range B4:B18
            ' holds 15 cells.
            oWorkSheet = CType(oWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            oRange = oWorkSheet.Range("B4:B18")

            ' The order matters here: empty cells are rejected first, so ContentCellSTA never
            ' reads the Value of a blank cell, where Value is Nothing and calling ToString would
            ' throw.
            If CheckEmptyCell(oRange) = True Then
                ' Each failure case sets the score to 0 and a resource message, yet still returns
                ' an Ok ReadyState; the grade travels in result, not in the state.
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the second failure case, giving response B when any cell's text ends with
            ' the Var_Matricule string.
            If ContentCellSTA(oRange) = True Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the third failure case, giving response C when any cell's number format is
            ' neither of the two forms that FormatCellCorrect accepts.
            If FormatCellCorrect(oRange) = False Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The full score is given only when all 15 cells are filled, none ends with the
            ' Var_Matricule text, and every cell carries an accepted format.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_Test_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oNewEx
        Finally
            oWorkbook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' The grade has already been written to result, so the state returned here only tells the
        ' client that the test ran.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '''<summary>
    ''' Opération de post-test de l'unité assignée effectuée par le client Mediaplus après le test
    '''</summary>
    '''<returns>ReadyState : resultat de l'operation</returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' The shared common tasks decide first whether the restore work can go on.
            Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers closing all files in the working and template
                ' folders; if that close fails, its state replaces the original one, and otherwise
                ' the original state is returned. Any other non-Ok state returns without closing
                ' anything.
                If oState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If

            'Vérifie si l'environement Excel est OK pour continuer le travail de restoration
            oState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If

            ' Closes the working file, with argument 1, before CloseOtherFiles deals with any
            ' remaining workbooks.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If

            ' Hands back the settings saved in PreInit; if PreInit did not reach its save step on
            ' this instance, pioUserParameters is still Nothing at this point.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' A final sweep closes whatever is still open in the working and template folders
            ' before the base TestComplete runs.
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If


        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_TestComplete_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oNewEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

    '''<summary>
    ''' Verification que la valeur de la cellule contient 4 derniers chiffres du sta
    ''' </summary>
    '''<param name="oRange">Plage de cellules Excel</param>
    '''<returns>Boolean, True si la valeur de la cellule contient les 4 derniers chiffres du sta</returns>
    Private Function ContentCellSTA(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        ' Each helper below follows the same pattern as the phases: it traces in and out, rethrows
        ' wrapped exceptions unchanged, and wraps any other exception with its own error number.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "ContentCellSTA")
        Dim oCellule As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            ' For Each over a multi-cell Range yields one single-cell Range per cell, row by row.
            For Each oCellule In oRange
                ' Right takes the last four characters of the cell's text, for example "AB1234"
                ' gives "1234", and compares them with the whole Var_Matricule resource string;
                ' the first cell that matches ends the loop with True.
                If Right(oCellule.Value.ToString(), 4) = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("Var_Matricule") Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ContentCellSTA", "True")
                    Return True
                End If
            Next

        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ContentCellSTA")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentCellSTA du point : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_ContentCellSTA_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ContentCellSTA")
            Throw oNewEx
        Finally
            oCellule = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ContentCellSTA", "False")
        ' Returns False only after every cell was checked without a match; an empty range also
        ' ends up here.
        Return False

    End Function

    '''<summary>
    ''' Verification que le format de la cellule est de type chaine de caractère avec des 0 en première position
    ''' </summary>
    '''<param name="oRange">Plage de cellules Excel</param>
    '''<returns>Boolean, True si le format des cellules est correcte</returns>
    Private Function FormatCellCorrect(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "FormatCellCorrect")
        Dim oCellule As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            For Each oCellule In oRange
                ' A cell passes when its NumberFormat equals either "@" followed by the quoted
                ' matricule, or "@-" followed by the quoted matricule without its first character;
                ' with a matricule of "1234", the accepted formats are @"1234" and @-"234". Both
                ' comparisons must be False for the cell to fail, so matching either form is
                ' enough.
                If (oCellule.NumberFormat.ToString = "@" & Chr(34) & CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("Var_Matricule") & Chr(34)) = False And (oCellule.NumberFormat.ToString = "@-" & Chr(34) & Mid(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).getStringValue("Var_Matricule"), 2) & Chr(34)) = False Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormatCellCorrect", "False")
                    ' The first cell that matches neither form ends the check with False.
                    Return False
                End If
            Next

        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormatCellCorrect")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FormatCellCorrect du point : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_FormatCellCorrect_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormatCellCorrect")
            Throw oNewEx
        Finally
            oCellule = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormatCellCorrect", "True")
        ' Returns True when every cell matched one of the two forms, or when the range had no
        ' cells.
        Return True
    End Function

    '''<summary>
    ''' Verification des cellules vides
    ''' </summary>
    '''<param name="oRange">Plage de cellules Excel</param>
    '''<returns>Boolean, True si les cellules sont vides</returns>
    Private Function CheckEmptyCell(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckEmptyCell")
        Dim oCellule As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            For Each oCellule In oRange
                ' Through interop, the Value of a blank cell comes back as Nothing, while a cell
                ' that holds an empty string or a zero is not Nothing and does not count as empty.
                If oCellule.Value Is Nothing Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckEmptyCell", "True")
                    ' The first blank cell is enough to make the whole range count as incomplete.
                    Return True
                End If
            Next
        Catch oWAEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckEmptyCell")
            Throw
        Catch ex As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckEmptyCell du point : " & Me.GetType().ToString(), ex)
            oNewEx.ErrorNumber = enuExceptionNumber.AU4x4303_CheckEmptyCell_Error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckEmptyCell")
            Throw oNewEx
        Finally
            oCellule = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "CheckEmptyCell", "False")
        ' Returns False when every cell in the range holds some value.
        Return False

    End Function

End Class
