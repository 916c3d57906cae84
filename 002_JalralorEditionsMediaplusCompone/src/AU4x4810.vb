' Prepares an Excel exercise workbook, imports a delimited text file into its second sheet, checks
' that the user kept the workbook and that import intact, grades four cells, and then closes and
' restores everything. The host calls PreInit, Init, InitComplete, PreTest, Test and TestComplete
' in turn on one instance. PreInit saves the user parameters into a field that TestComplete later
' restores. Init opens the copied workbook that InitComplete then fills and saves. Test reads the
' four cells that InitComplete seeded, and the private checks at the end are used only by PreTest.
' Every public step wraps unknown errors in a numbered WindowsApplicationException.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports XL = Microsoft.Office.Interop.Excel

''' <summary>
''' Assigned-unit manager for one Excel exercise. Each lifecycle override returns a non-Ok
''' ReadyState as soon as a check fails, so the base-class method is reached only when every step of
''' that phase succeeded.
''' </summary>
Friend Class AU4x4810

    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Non overridable properties"

    ''' <summary>
    ''' Holds the user parameters captured in PreInit until TestComplete restores them. It stays
    ''' unset if PreInit returned early on an invalid application.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions. Only the first two have explicit values, so
    ''' the rest count up by one: InitComplete is 2005688, PreTest 2005689, Test 2005690,
    ''' TestComplete 2005691, IsConnectionTxtOK 2005692 and RefNameOK 2005693.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4810_PreInit_Error = 2005686
        AU4x4810_Init_Error = 2005687
        AU4x4810_InitComplete_Error
        AU4x4810_PreTest_Error
        AU4x4810_Test_Error
        AU4x4810_TestComplete_Error
        AU4x4810_IsConnectionTxtOK_Error
        AU4x4810_RefNameOK_Error
    End Enum

#End Region

#Region " Overridable properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region " Overridden methods"

    ''' <summary>
    ''' Shadows the base Paths so callers get the stored pioPaths cast to Component.Paths.
    ''' Paths(Resources) then gives the exercise folder that Init copies into and that the later
    ''' phases read from.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks the application first and returns its ReadyState unchanged if it is not Ok. Only
    ''' after that does it close the running software and save the user parameters, so nothing is
    ''' closed or saved for an invalid setup.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' --- Contrôle si l'UAA est d'un module de version 4 et si des
            ' --- applications sont présentes et est une version Français
            lioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioReadyState
            End If

            '  --- Fermeture des logiciels
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '  --- Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch loEx As WindowsApplicationException
            ' A WindowsApplicationException is already numbered, so it is rethrown as is after
            ' closing the trace. Any other exception is wrapped below with this phase's error
            ' number. The same pattern is repeated in every method of the class.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch loEx As Exception
            Dim lowappexept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), loEx)
            lowappexept.ErrorNumber = enuExceptionNumber.AU4x4810_PreInit_Error
            Trace.TraceError("Error : " & lowappexept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lowappexept
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit runs only after all local steps have succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the two resource-named files from the source folder into the exercise folder, opens
    ''' the first one in Excel, activates and maximizes it, and then runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim loFileInfos As FileInfos
        Dim loFolderInfos As FolderInfos
        Dim oWorkbook As XL.Workbook = Nothing

        Try
            loFolderInfos = New FolderInfos()

            'Copie du fichier dans le dossier Jalralor
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is the exercise folder from Paths(Resources). PreTest, InitComplete
            ' and TestComplete build their file paths from this same folder.
            loFolderInfos.DestinationFolder = Paths(Resources)

            ' Each FileInfos pairs a source name with a destination name. The first pair is the
            ' workbook opened below, and the second is the text file that InitComplete imports.
            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            loFolderInfos.FileInfosList.Add(loFileInfos)

            ' --- Copie des fichiers 
            Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            'ouverture du classeur
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(IO.Path.Combine(loFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the workbook makes it the ActiveWorkbook, which InitComplete and Test
            ' read without opening it again.
            oWorkbook.Activate()
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = 0

            '  --- Maximization des applications
            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' The last argument is the full path of the personal folder combined with the exercise
            ' folder name.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch loEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch loEx As Exception
            Dim lowappexept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), loEx)
            lowappexept.ErrorNumber = enuExceptionNumber.AU4x4810_Init_Error
            Trace.TraceError("Error : " & lowappexept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw lowappexept
        Finally
            ' Only the local references are cleared. This runs on success and on failure alike.
            oWorkbook = Nothing
            loFileInfos = Nothing
            loFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Adds a text-file query table to the second sheet of the active workbook and refreshes it. It
    ''' then writes the starting values of the four graded cells and saves the workbook. If no
    ''' workbook is open, everything is skipped and only the base call runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim owsh As XL.Worksheet = Nothing
        Dim oQuery As XL.QueryTable = Nothing

        Dim strName As String
        Dim oeniexcept As WindowsApplicationException
        Dim oBugException As Exception
        Dim owappexcept As WindowsApplicationException

        ' FField has seven elements, indexes 0 to 6, one for each imported column A to G. The
        ' value 1 is Excel's general column format, so no column is forced to text or to a date.
        Dim FField(6)
        FField(0) = 1
        FField(1) = 1
        FField(2) = 1
        FField(3) = 1
        FField(4) = 1
        FField(5) = 1
        FField(6) = 1


        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")


        Try


            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Sheets is 1-based, so index 2 is the second sheet. PreTest, Test and
                ' IsConnectionTxtOK all read that same sheet.
                owsh = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2), XL.Worksheet)

                strName = Resources.GetStringValue("Name_Sheet_2") & "!$A$3"

                ' The "TEXT;" prefix makes the connection a text-file import of the second copied
                ' file. Its top-left cell is A3 of the sheet named by Name_Sheet_2, and
                ' IsConnectionTxtOK later expects a name covering A3:G14 from this anchor.
                oQuery = owsh.QueryTables.Add("TEXT;" + System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))), owsh.Range(strName))

                With oQuery
                    ' The query name comes from Var_NameTxt. IsConnectionTxtOK compares both the
                    ' query name and its connection name with this same resource, so the two must
                    ' stay in sync.
                    .Name = Resources.GetStringValue("Var_NameTxt")
                    ' With FieldNames set, the first line of the file becomes the header row at
                    ' A3. A header plus eleven data lines would fill rows 3 to 14.
                    .FieldNames = True
                    .RowNumbers = False
                    .FillAdjacentFormulas = False
                    .PreserveFormatting = True
                    .RefreshOnFileOpen = False
                    ' With this mode, a later refresh inserts or deletes cells instead of
                    ' overwriting the cells next to the table.
                    .RefreshStyle = XL.XlCellInsertionMode.xlInsertDeleteCells
                    .SavePassword = False
                    .SaveData = True
                    .AdjustColumnWidth = True
                    .RefreshPeriod = 0
                    .TextFilePromptOnRefresh = False
                    .TextFilePlatform = 850
                    .TextFileStartRow = 1
                    .TextFileParseType = XL.XlTextParsingType.xlDelimited
                    .TextFileTextQualifier = XL.XlTextQualifier.xlTextQualifierDoubleQuote
                    .TextFileConsecutiveDelimiter = False
                    .TextFileTabDelimiter = True
                    .TextFileSemicolonDelimiter = True
                    .TextFileCommaDelimiter = False
                    .TextFileSpaceDelimiter = False
                    ' Column types are taken from FField, so a file with more than seven columns
                    ' has no format given for its extra columns.
                    .TextFileColumnDataTypes = FField
                    .TextFileTrailingMinusNumbers = True
                    ' A foreground refresh finishes loading the data before the cell values are
                    ' written and the workbook is saved.
                    .Refresh(BackgroundQuery:=False)
                End With

                oQuery.TextFilePromptOnRefresh = False
                ' These four cells get their Init values here. Test compares them with the End
                ' values, and PreTest passes the same four addresses to IsValidCell.
                owsh.Range("C11").Value = Resources.GetStringValue("Var_ValueC11Init")
                owsh.Range("C4").Value = Resources.GetStringValue("Var_ValueC4Init")
                owsh.Range("A9").Value = Resources.GetStringValue("Var_ValueA9Init")
                owsh.Range("B8").Value = Resources.GetStringValue("Var_ValueB8Init")

                owsh.Activate()
                owsh.Range("A3").Select()
                ' Saving here stores the query and the seeded values in the copied workbook before
                ' the user starts working.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch oeniexcept
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oBugException
            owappexcept = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oBugException)
            owappexcept.ErrorNumber = enuExceptionNumber.AU4x4810_InitComplete_Error
            Trace.TraceError("Error : " & owappexcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw owappexcept
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first ReadyState that is not Ok.
    ''' Later checks assume the earlier ones passed; for example, the workbook reference from
    ''' GetWorkBook is passed to all the checks after it.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As XL.Workbook = Nothing
        Dim arrCellValues(,) As Object

        Try

            ' --- Exécution des tâches communes aux modules et aux simulations
            lioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' --- Contrôle si l'utilisateur est en mode édition
            lioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Obtention d'une référence sur le document de correction
            lioReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Contrôle si le classeur est caché par la macro
            lioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Contrôle si le classeur est actif
            lioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Contrôle si le nombre de feuilles de calcul est valide
            lioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Contrôle si le nom de la feuille de calcul du test final est valide
            lioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Contrôle si la cellule active est valide
            ReDim arrCellValues(3, 1)
            ' ReDim(3, 1) gives four rows of two entries. Each row pairs the value 2 with one of
            ' the four cells that InitComplete seeds and Test grades.
            arrCellValues(0, 0) = 2 : arrCellValues(0, 1) = "C11"
            arrCellValues(1, 0) = 2 : arrCellValues(1, 1) = "C4"
            arrCellValues(2, 0) = 2 : arrCellValues(2, 1) = "A9"
            arrCellValues(3, 0) = 2 : arrCellValues(3, 1) = "B8"
            ' --- Contrôle si la cellule active est valide
            lioReadyState = My.Component.PreTest.IsValidCell(Resources, oWorkbook, arrCellValues)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Vérification si le commentaire est toujours présent
            lioReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "L13")
            ' Three separate comment checks run, with the pairs 1 and L13, 2 and E4, and 3 and
            ' J10. Each stops at its first failure.
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Vérification si le commentaire est toujours présent
            lioReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "E4")
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' --- Vérification si le commentaire est toujours présent
            lioReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 3, "J10")
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            ' This last check is local to the class: it verifies that the text import set up in
            ' InitComplete still exists with its expected names and range.
            lioReadyState = IsConnectionTxtOK(Resources, oWorkbook)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

        Catch loEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch loEx As Exception
            Dim lowappexcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), loEx)
            lowappexcept.ErrorNumber = enuExceptionNumber.AU4x4810_PreTest_Error
            Trace.TraceError("Error : " & lowappexcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lowappexcept
        Finally
            oWorkbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' The base PreTest runs only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the second sheet of the active workbook. The score is 0 if any of C11, C4, A9 or B8
    ''' is empty or differs from its End resource, and 100 otherwise. Every grading outcome returns
    ''' Ok; only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oActiveWorksheet As XL.Worksheet = Nothing
        Dim oWorkbook As XL.Workbook = Nothing


        ' result is replaced before the Try, so the caller gets a fresh Result even if reading the
        ' workbook throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Takes the active workbook rather than a path. PreTest is what checks that the copied
        ' workbook is the active one.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            oActiveWorksheet = DirectCast(oWorkbook.Sheets(2), XL.Worksheet)


            ' Or evaluates all four tests without short-circuiting. An empty cell gives score 0
            ' with response A before any ToString call is made.
            If oActiveWorksheet.Range("C11").Value Is Nothing _
                Or oActiveWorksheet.Range("C4").Value Is Nothing _
                Or oActiveWorksheet.Range("A9").Value Is Nothing _
                Or oActiveWorksheet.Range("B8").Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Values are compared as strings with exact, case-sensitive matching. A cell holding
            ' the number 5 becomes "5", so it matches an End resource of "5" but not "5.0".
            If (oActiveWorksheet.Range("C11").Value.ToString() <> Resources.GetStringValue("Var_ValueC11End")) _
                Or (oActiveWorksheet.Range("C4").Value.ToString() <> Resources.GetStringValue("Var_ValueC4End")) _
                Or (oActiveWorksheet.Range("A9").Value.ToString() <> Resources.GetStringValue("Var_ValueA9End")) _
                Or (oActiveWorksheet.Range("B8").Value.ToString() <> Resources.GetStringValue("Var_ValueB8End")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This point is reached only when all four cells match their End values.
            result.Score = 100
            result.Message = Resources.HtmlWellDone()

        Catch loEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch loEx As Exception
            Dim lowappexcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), loEx)
            lowappexcept.ErrorNumber = enuExceptionNumber.AU4x4810_Test_Error
            Trace.TraceError("Error : " & lowappexcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw lowappexcept
        Finally
            oWorkbook = Nothing
            oActiveWorksheet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Also reached after a score of 100. The two early returns above give Ok as well, with a
        ' score of 0.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the shared completion tasks, checks for edit mode, closes the working file and the
    ''' other files, restores the user parameters saved in PreInit, and finally closes Excel files
    ''' left in the exercise folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            '--- Exécution des tâches communes aux modules et aux simulations
            lioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the shared tasks report None, open files in the exercise and template
                ' folders are still closed. If that close fails, its state is returned instead;
                ' otherwise the original None state is returned.
                If lioReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lioTmpReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lioTmpReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lioTmpReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

            ' --- Contrôle si l'utilisateur est en mode édition
            lioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Closing files while a cell is still being edited is not attempted; the edit-mode
            ' state goes back to the host.
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

            ' --- Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            '  --- Fermeture des autres fichiers
            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

            '  --- Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' --- Fermeture des fichiers Excel dans le dossier Jalralor
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A failure here is returned after the user parameters have already been restored.
            If lioReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

        Catch loEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch loEx As Exception
            Dim lowappexcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), loEx)
            lowappexcept.ErrorNumber = enuExceptionNumber.AU4x4810_TestComplete_Error
            Trace.TraceError("Error : " & lowappexcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lowappexcept
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' The base TestComplete runs only after every close step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Non Overridden methods"

    ''' <summary>
    ''' Validates the import on the second sheet. There must be exactly one query table, and both
    ''' the table and its workbook connection must be named Var_NameTxt. A workbook name must match
    ''' the query, and that name must refer to A3:G14 of the Name_Sheet_2 sheet. Every failure
    ''' returns the same General_Message_D warning with ShowDialogAndStartAgain.
    ''' </summary>
    Private Function IsConnectionTxtOK(ByVal oResources As Base.V1.ResourceManager, ByVal oWorkbook As XL.Workbook) As Base.AssignedUnit.ReadyState

        ' --- Récupération de la feuille de travail de l'utilisateur
        Dim owsh As XL.Worksheet = Nothing
        Dim oelvLO As XL.QueryTable = Nothing
        Dim oreference As XL.Name = Nothing


        Dim oBugException As Exception
        Dim oeniException As WindowsApplicationException

        Dim loMsgContent As New Base.V1.Forms.MessageBoxContent
        Dim i As Integer


        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "IsConnectionTxtOK")

        Try

            owsh = DirectCast(oWorkbook.Sheets.Item(2), XL.Worksheet)

            ' Zero tables and two or more tables are treated alike, so a second import added by
            ' the user fails this check.
            If owsh.QueryTables.Count <> 1 Then

                With loMsgContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMsgContent)

            End If

            ' Item(1) is safe to read only because the count check above required exactly one
            ' table.
            oelvLO = DirectCast(owsh.QueryTables.Item(1), XL.QueryTable)

            If oelvLO.Name <> Resources.GetStringValue("Var_NameTxt") Then

                With loMsgContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMsgContent)

            End If


            ' The connection is tested for Nothing before its Name is read in the next check.
            If oelvLO.WorkbookConnection Is Nothing Then

                With loMsgContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMsgContent)

            End If


            ' The connection name is compared with the same resource as the query name, matching
            ' the single name InitComplete set.
            If oelvLO.WorkbookConnection.Name <> Resources.GetStringValue("Var_NameTxt") Then

                With loMsgContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMsgContent)

            End If

            ' RefNameOK confirms that at least one workbook name matches the query. This
            ' guarantees the loop below assigns oreference before RefersTo is read.
            If Not RefNameOK(oWorkbook, oelvLO) Then

                With loMsgContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMsgContent)

            End If


            ' The loop has no early exit, so when several names match, the last one in the Names
            ' collection is the one checked.
            For i = 1 To oWorkbook.Names.Count
                ' Matching is case-insensitive and drops the sheet prefix. If Name_Sheet_2 were
                ' "Data", a name "Data!Import" becomes "import" and matches a query named
                ' "Import".
                If oWorkbook.Names.Item(i).Name.ToLower().Replace(Resources.GetStringValue("Name_Sheet_2").ToLower() & "!", "") = oelvLO.Name.ToLower() Then
                    oreference = oWorkbook.Names.Item(i)
                End If

            Next

            ' The lower-cased RefersTo must equal "=" plus the lower-cased sheet name and
            ' "!$a$3:$g$14". This covers 7 columns and 12 rows from the A3 anchor, so a table that
            ' grew or shrank fails.
            If oreference.RefersTo().ToString().ToLower() <> "=" & Resources.GetStringValue("Name_Sheet_2").ToLower() & "!$a$3:$g$14" Then

                With loMsgContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMsgContent)

            End If

        Catch oeniException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK")
            Throw
        Catch oBugException
            ' Any unexpected error is wrapped with the IsConnectionTxtOK error number.
            oeniException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence du commentaire dans la cellule", oBugException)
            oeniException.ErrorNumber = enuExceptionNumber.AU4x4810_IsConnectionTxtOK_Error
            Trace.TraceError("Error : " & oeniException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK")
            Throw oeniException
        Finally
            owsh = Nothing
            oelvLO = Nothing
            oreference = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsConnectionTxtOK", "Ok")
        ' Ok is returned only after all five checks have passed.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Returns True as soon as a workbook name, lower-cased and stripped of the Name_Sheet_2
    ''' prefix, equals the lower-cased query name. It returns False when Names is empty or nothing
    ''' matches.
    ''' </summary>
    Private Function RefNameOK(ByVal oWorkbook As XL.Workbook, ByVal oQuery As XL.QueryTable) As Boolean

        Dim i As Integer
        Dim strName As String
        Dim oRef As XL.Name = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "RefNameOK")

        Try
            ' Names is 1-based, so an empty collection skips the loop and falls through to False.
            For i = 1 To oWorkbook.Names.Count
                oRef = CType(oWorkbook.Names.Item(i), XL.Name)


                ' Names are compared case-insensitively with the sheet prefix removed, so a
                ' sheet-level and a workbook-level name can both match.
                strName = oRef.Name.ToLower().Replace(Resources.GetStringValue("Name_Sheet_2").ToLower() & "!", "")

                If strName = oQuery.Name.ToLower() Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "RefNameOK", "True")
                    Return True
                End If
            Next

        Catch oeniexc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "RefNameOK")
            Throw
        Catch oBugException As Exception
            Dim lowappexcept As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RefNameOK du point : " & Me.GetType().ToString(), oBugException)
            lowappexcept.ErrorNumber = enuExceptionNumber.AU4x4810_RefNameOK_Error
            Trace.TraceError("Error : " & lowappexcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "RefNameOK")
            Throw lowappexcept

        Finally
            ' Runs on the early True return as well as after the loop ends.
            oRef = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "RefNameOK", "False")

        ' Reached only when no name matched, which makes IsConnectionTxtOK show its warning.
        Return False

    End Function

#End Region

End Class
