' Drives one Excel exercise through the plugin's assigned-unit lifecycle: each phase method runs
' its checks through the shared My.Component helpers and, when every check reports Ok, returns the
' base class's result. PreInit validates the client application and saves the user's Excel
' settings into a field that TestComplete later restores, so both must run on the same instance
' and in that order. Init copies the exercise file to the destination folder and opens that copy,
' and InitComplete saves it. PreTest checks that the copy is still present, visible, active and
' structurally unchanged, and Test grades the table found on the first sheet. TestComplete closes
' the exercise files and restores the saved settings, and every phase wraps unexpected exceptions
' in a WindowsApplicationException carrying its own error number.
Imports JALRALOR.Editions.Common.Exceptions
Imports JALRALOR.Editions.Mediaplus.Client.Plugin.Base
Imports JALRALOR.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

''' <summary>
''' Each overriding phase brackets its work with DebutTrace and FinTrace. Every exit path emits its
''' own FinTrace: an early return, a rethrow and the normal end each do, so the traces stay paired,
''' and any new return path needs one too.
''' </summary>
Friend Class AU4x4601
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    '' Enumération des numéros d'erreur pouvant être utilisés par le manager
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is assigned to ErrorNumber on the exception built in the general Catch of the
        ''' matching method, so a logged number identifies the phase that failed.
        ''' </summary>
        AU4x4601_PreInit_Error = 2005425
        AU4x4601_Init_Error = 2005426
        AU4x4601_InitComplete_Error = 2005427
        AU4x4601_PreTest_Error = 2005428
        AU4x4601_Test_Error = 2005429
        AU4x4601_TestComplete_Error = 2005430
        AU4x4601_getListObject_Error = 2005431
        AU4x4601_setActiveApplication_Error = 2005835
    End Enum


#Region "Private Members"
    ''' <summary>
    ''' PreInit fills this with the settings captured by SaveParamUser, and TestComplete hands it
    ''' back to RestoreParamUser. It stays Nothing if PreInit returned early or threw before the
    ''' save, and TestComplete passes it on as it is.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
    Private pioProcessInfo As ProcessStartInfo

#End Region

    ' ---
    ' <summary>
    ' Retourne le GUID du manager.
    ' </summary>
    '
    ' <returns>Guid</returns>
    ' ---
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ' ---
    ' <summary>
    ' Chemins utilisés par l'exercice.
    ' </summary>
    ' ---
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' Casts the base field to the Excel-specific Paths type so SourceFilePath,
            ' PersonalFolder, TemplateFolder and the indexer taking Resources can be reached. The
            ' setter writes to that same field, so both views share one object.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "Initialisation methods"

    ' ---
    ' <summary>
    ' Initialise des éléments avant l'affichage de l'exercice.
    ' </summary>
    ' ---
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '' Debut des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' Stays Nothing until IsValidApplication returns. Only a non-Ok state is returned from
        ' here; an Ok one is discarded in favour of the base result.
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = Nothing
        Try
            '' Vérifier si l'application du client est la bonne
            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A mismatched application stops PreInit before the common tasks and before the
            ' settings are saved, so pioUserParameters is left unset in that case.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

            '' Les taches communes pour le pre-init
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '' Sauvegarde des informations par défaut de l'utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

        Catch Exc As WindowsApplicationException
            '' fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException from a helper is rethrown with a bare Throw, which
            ' keeps its stack trace and error number instead of wrapping it a second time.
            Throw
        Catch objINNException As Exception
            ' Any other exception is wrapped with the PreInit error number, written to the trace
            ' listeners through Trace.TraceError, and thrown with the original as inner exception.
            Dim objException As WindowsApplicationException
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objINNException)
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objException
        End Try

        '' fin des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every check was Ok; the base PreInit then decides the final ready
        ' state.
        Return MyBase.PreInit()

    End Function

    ' ---
    ' <summary>
    ' Initialise des éléments pendant l'affichage de l'exercice.
    ' </summary>
    ' ---
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '' Debut des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' objFolders describes one copy job, a source folder, a destination folder and a list of
        ' file name pairs, which is handed as a whole to FileSystem.FileCopy.
        Dim objFolders As FolderInfos
        Dim objFiles As FileInfos
        Dim objExcel As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            objFolders = New FolderInfos
            '' Création des fichiers sources
            objFolders.SourceFolder = Me.Paths.SourceFilePath
            ' The destination comes from the Paths indexer keyed by Resources. PreTest and
            ' TestComplete locate the working copy with the same expression, so all three must
            ' stay in step.
            objFolders.DestinationFolder = Me.Paths(Me.Resources)

            ' The source and destination names are read from the resources. File_DestinationName_1
            ' is looked up again for Open below and in PreTest, so the opened file and the checked
            ' file share one name.
            objFiles = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolders.FileInfosList.Add(objFiles)
            ' The copy has to finish before the Open call below, which opens the file in the
            ' destination folder, not the one in the source folder.
            FileSystem.FileCopy(objFolders)

            '' Ouvrir les fichiers dans excel
            objExcel = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(objFolders.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            '' Affiche la feuille de calcul
            objExcel.Activate()

            '' Cacher les indicateurs de commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            ' Activate above already dereferences objExcel, so by this point Open has produced a
            ' workbook. The block maximizes the active window, which belongs to the workbook just
            ' activated.
            If Not objExcel Is Nothing Then

                '' Maximiser la fenetre Excel
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            End If

            '' Les taches communes pour le Init
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch objExc As WindowsApplicationException
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch objINNException As Exception
            Dim objException As WindowsApplicationException
            ' Wrapped with the Init number; the Finally block below still clears the locals after
            ' this throw.
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objINNException)
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_Init_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw objException
        Finally

            ' Only local references are cleared. The opened workbook stays open in Excel;
            ' InitComplete saves the active workbook and TestComplete closes the working file.
            objExcel = Nothing
            objFiles = Nothing
            objFolders = Nothing

        End Try

        '' Fin des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ' ---
    ' <summary>
    ' Les taches à exécuter juste après la phase d'initialisation
    ' </summary>
    ' ---
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '' Debut des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            '' Enregistrer le fichier actif s'il est ouvert
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' ActiveWorkbook is read only when at least one workbook is open; with none open
                ' it gives Nothing and Save would fail. Whichever workbook is active gets saved,
                ' which after Init is the copied exercise file unless focus has moved.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch Exc As WindowsApplicationException
            '' fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch objINNException As Exception
            Dim objException As WindowsApplicationException
            ' Reuses the initialization message text but with the InitComplete number, so only the
            ' number tells these two phases apart in a log.
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objINNException)
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw objException
        End Try

        '' fin des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Test methods"

    ' ---
    ' <summary>
    ' Vérifications avant le test
    ' </summary>
    ' ---
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '' Debut des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Each check in turn reassigns this. The first non-Ok state is returned as it is, and the
        ' checks after it do not run.
        Dim objReadyState As ReadyState
        ' Starts as Nothing and is passed to GetWorkBook. IsWorkBookActive, IsSheetNumberOK,
        ' IsSheetsNameOK and IsCommentOK all receive it afterwards, so GetWorkBook must stay ahead
        ' of them.
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            '' Tâches communes à tout les pretests
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Redonner le focus à l'application excel
            My.Component.ApplicationManager.Activate()

            '' Vérifier si le client est en mode Edition
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Vérifier si le fichier de travail existe
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built exactly as in Init, from the Paths indexer plus
            ' File_DestinationName_1, made absolute with GetFullPath. Any difference would make
            ' this check look for a file Init never opened.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Vérifier si le fichier de travail est masqué
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Looks the workbook up by its destination file name rather than through objWorkbook.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Vérifier si le fichier de travail est aussi le fichier actif
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Vérifier que le nombre de feuille n'a pas changé
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Vérifier que le nom des feuilles n'a pas changé
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkbook, 0)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            '' Vérifier que le commentaire n'a pas été modifié
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, 1, "D90")
            ' Passes 1 and the address D90, the cell just below D89, which is the bottom-right
            ' corner of the table body that getListObject expects.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

        Catch objExc As WindowsApplicationException
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch objINNException As Exception
            Dim objException As WindowsApplicationException
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objINNException)
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw objException
        Finally
            ' Clears the local reference whether the checks passed, returned early or threw; the
            ' workbook itself stays open.
            objWorkbook = Nothing
        End Try

        '' Fin des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check returned Ok, so the base PreTest supplies the final state.
        Return MyBase.PreTest()
    End Function

    ' ---
    ' <summary>
    ' Effectuer le Test
    ' </summary>
    ' ---
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' These locals are cleared in the Finally block below; clearing them closes nothing in
        ' Excel.
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objListObject As Microsoft.Office.Interop.Excel.ListObject = Nothing

        '' Initialisation des variables
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        '' Charger l'objet workbook
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        '' Charger l'objet worksheet
        objWorksheet = objWorkbook.Sheets(1)

        '' Début des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Only code from here on is covered by the Catch blocks. Exceptions from reading the
        ' active workbook and its first sheet above reach the caller unwrapped.
        Try
            '' Vérifier s'il n'y a pas de ListObject
            If objWorksheet.ListObjects.Count = 0 Then
                ' Every grading outcome returns an Ok ready state. Pass or fail is carried only by
                ' result.Score, 0 or 100, and by result.Message, a resource string.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '' Rechercher le ListObject attedndu par l'exercice
            objListObject = getListObject(objWorksheet)

            ' Tables exist, but none has the expected data body. For example, a table over A1:D90
            ' with a header row has body $A$2:$D$90 and lands here with the same message as having
            ' no table at all.
            If objListObject Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '' Test du style de ListObject
            If CType(objListObject.TableStyle, Microsoft.Office.Interop.Excel.TableStyle).Name <> Resources.GetStringValue("Var_TableStyle") Then
                ' The style name must equal the Var_TableStyle resource exactly, so a table in the
                ' right place with any other style scores 0 with Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '' Bravo !
            result.Score = 100
            ' Reached only when a table with body $A$2:$D$89 exists and has the expected style. A
            ' sheet holding an unrelated table plus the matching one still scores 100, because
            ' getListObject skips the first.
            result.Message = Resources.HtmlWellDone

        Catch objExc As WindowsApplicationException
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch objINNException As Exception
            Dim objException As WindowsApplicationException
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objINNException)
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_Test_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objException

        Finally
            objWorkbook = Nothing
            objWorksheet = Nothing
            objListObject = Nothing
        End Try

        '' Fin des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' The success path leaves the Try normally, so Finally has already cleared the locals
        ' before this trace and return.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ' ---
    ' <summary>
    ' Les taches à exécuter juste après la phase du test
    ' </summary>
    ' ---
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '' Début des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            '' Tâches communes à tout les testsComplete
            Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from CommonTasks ends TestComplete early. Only when that state is
            ' None are the Jalralor folders closed first.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '' Fermer tous les fichiers dans les dossiers Jalralor
                If objReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If closing fails, its state replaces None. If closing succeeds, the original
                    ' None state is still returned below, so the remaining cleanup is skipped
                    ' either way.
                    Dim objReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    objReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If objReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        '' Fin des traces
                        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objReadyState2

                    End If
                End If
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            '' Vérifier si le client est en mode Edition
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Reuses the PreTest edit-mode check. While it is not Ok, nothing is closed or
            ' restored.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            '' Fermer le fichier de travail de l'exercice en cours
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '' Fermer tous les autres fichiers de JalralorExercice
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' CloseWorkingFile runs before this and its return value is not inspected, so at this
            ' point only CloseOtherFiles can stop the sequence.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '' Fin des traces
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            '' Restaurer les informations initiales de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '' Fermer tous les fichiers dans les dossiers Jalralor
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' RestoreParamUser has already run with the settings saved by PreInit, so a failure of
            ' this final close returns with the settings already restored.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch objExc As WindowsApplicationException
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch objINNException As Exception
            Dim objException As WindowsApplicationException
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objINNException)
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw objException
        End Try

        '' Fin des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The cleanup order is working file, other exercise files, user settings, then every file
        ' in the Jalralor folders. Base TestComplete runs only after all of these succeed.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private procedures"

    ' ---
    ' <summary>
    ' Retourne un objet ListObject
    ' </summary>
    ' <param name="oSheet"></param>
    ' <returns></returns>
    ' ---
    Private Function getListObject(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.ListObject
        ' Also serves as the For Each loop variable. It is cleared in Finally, which does not
        ' affect a reference already handed to Return.
        Dim objListObject As Microsoft.Office.Interop.Excel.ListObject = Nothing

        '' Début des traces
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "getListObject")

        Try
            ' Tables are visited in collection order, and the first match is returned. AndAlso
            ' skips tables without a data body before Address is read. Address with no arguments
            ' gives an absolute A1 string, so the test is text equality: a header in row 1 and
            ' data in A2 to D89 yields $A$2:$D$89, while a body of A2:E89 does not match.
            For Each objListObject In oSheet.ListObjects()
                '' L'exercice attend le range $A$2:$D$89
                If objListObject.DataBodyRange IsNot Nothing AndAlso objListObject.DataBodyRange.Address() = "$A$2:$D$89" Then
                    '' Fin des traces
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "getListObject", "oListObject")
                    ' Return captures the reference before Finally sets the loop variable to
                    ' Nothing, so the caller still receives the table.
                    Return objListObject
                End If
            Next

        Catch objExc As WindowsApplicationException
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "getListObject")
            Throw
        Catch objINNException As Exception
            Dim objException As WindowsApplicationException
            objException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objINNException)
            ' Wrapped with the getListObject number. Test's own catch then sees a
            ' WindowsApplicationException and rethrows this wrapper unchanged.
            objException.ErrorNumber = enuExceptionNumber.AU4x4601_getListObject_Error
            Trace.TraceError("Error : " & objException.ToString())
            '' Fin des traces
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "getListObject")
            Throw objException
        Finally
            objListObject = Nothing
        End Try

        '' Si l'objet attendu n'est pas trouvé, retourne Nothing
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "getListObject", "Nothing")
        ' Reached when no table has the expected body, including when the sheet has none; Test
        ' treats Nothing as a failure and answers with Html_Response_A.
        Return Nothing
    End Function

#End Region

End Class
