' Runs one graded Excel exercise through the lifecycle phases of an assigned-unit manager. PreInit
' checks the host application and saves the user's parameters. Init copies two exercise workbooks
' and opens the first, InitComplete saves it, and PreTest runs a chain of checks where any non-Ok
' state stops the flow. Test scores the answer, and TestComplete closes the files and restores the
' saved parameters. The field pioUserParameters is written in PreInit and read in TestComplete, so
' PreInit has to run first; every phase wraps unexpected exceptions in a
' WindowsApplicationException carrying its own number from enuExceptionNumber and writes an end
' trace on each return or throw.
Option Strict On
Option Explicit On

Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Overrides the lifecycle phases of V1.AssignedUnit.Manager. Except for Test, each phase returns
''' the base implementation's result only after its own steps have all succeeded.
''' </summary>
Friend Class AU4x4816
    Inherits V1.AssignedUnit.Manager

#Region " Member data "
    ''' <summary>
    ''' Correspond aux paramètres utilisateurs du plugin
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
#End Region


#Region " Public inherited method from Manager "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Shadows the inherited Paths so that code in this class, reached through Me.Paths or Paths,
    ''' gets the Excel component's Paths type with members such as SourceFilePath, PersonalFolder
    ''' and TemplateFolder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' CType on a reference type throws InvalidCastException if pioPaths holds an object of
            ' another type; a Nothing value passes through as Nothing.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            ' Writes into the inherited field, so base code reading pioPaths and this class see
            ' the same object.
            pioPaths = value
        End Set
    End Property


    ''' <summary>Pre-Initialization of the application or operating system</summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' If validation fails, the early return skips CommonTasks and SaveParamUser, leaving
        ' pioUserParameters as Nothing for TestComplete.
        Try
            'Démarrage de PreInit
            Dim oReadyState As AssignedUnit.ReadyState

            'Teste que l'application est valide
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok is returned as is and MyBase.PreInit is not called.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            'Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde la valeur des paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-wrapped exceptions are rethrown untouched so their error number and stack
            ' are kept and they are not wrapped a second time.
            Throw

        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' whose message names the runtime type of this class.
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The number identifies the phase that failed; each phase uses its own value from
            ' enuExceptionNumber.
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_PreInit_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsApplicationException
        End Try
        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when validation returned Ok and the parameters were saved.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Initialization of the (third-party) application, if the AU uses an application, or the operating system.</summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Starts as Nothing so the Finally block can clear it even when Open throws before
        ' assigning it.
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFoldersInfos As FolderInfos
        Try


            ' déclarations des FoldersInfos 
            oFoldersInfos = New FolderInfos
            'Dossier Source
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            'Dossier destination
            oFoldersInfos.DestinationFolder = Paths.Item(Resources)
            ' déclaration des FileInfos 
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Each FileInfos pairs a source name with a destination name read from resources;
            ' FileCopy then copies every pair from SourceFilePath into the folder given by
            ' Paths.Item(Resources).
            oFoldersInfos.FileInfosList.Add(oFileInfos)
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            ' The second pair is copied but not opened here; only the file named by
            ' File_DestinationName_1 is opened below.
            oFoldersInfos.FileInfosList.Add(oFileInfos)


            'Copie le ou les fichiers dans le dossier Windows 
            FileSystem.FileCopy(oFoldersInfos)


            'Ouvre le fichier professionnel1

            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' Activating first makes this workbook's window the ActiveWindow that is maximized
            ' below.
            oWorkbook.Activate()

            ' This is an application-wide Excel setting that hides the red comment markers in
            ' every open workbook, not only the one just opened.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkbook Is Nothing Then
                ' Maximizes the window of the workbook activated above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches communes
            My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_Init_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsApplicationException
        Finally
            ' Only the local references are dropped; the workbook stays open in Excel for the user
            ' to work in.
            oWorkbook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when the copy, open and final tasks all finished without throwing.
        Return MyBase.Init()
    End Function

    ''' <summary>Second phase of the initialization process.</summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Saves whichever workbook is active at this point, which right after Init is the one Init
        ' opened and activated.
        Try

            'Sauvegarde le classeur en cours
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count check avoids calling Save when no workbook is open, where
                ' ActiveWorkbook would be Nothing.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsApplicationException
        End Try
        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>First step of the test procedure.</summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Holds the state of the latest check; the first non-Ok value ends PreTest and is returned
        ' to the caller without calling MyBase.PreTest.
        Dim oReadyState As AssignedUnit.ReadyState
        ' Stays Nothing until GetWorkBook; the checks after that call receive whatever it leaves
        ' here, so GetWorkBook must stay ahead of them.
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Order matters: the general checks and edit-mode check run before the workbook is
        ' located, and the workbook-level checks run after it.
        Try

            ' VaCommonTasks
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Active l'application pour que l'utilisateur voit la correction
            My.Component.ApplicationManager.Activate()

            ' IsInEditMode runs after the application is activated above, so it tests the state of
            ' the Excel instance the user is looking at.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Builds the same full path Init used to open the first workbook, from
            ' Paths.Item(Resources) and File_DestinationName_1.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Checks by file name only, not by full path, unlike GetWorkBook above.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Sheet count and sheet names are checked before any cell-level check so the sheet
            ' indexes used below are meaningful.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' The 0 passed here is handed as is to IsSheetsNameOK.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' The sheet indexes and cell addresses (1 with L13, 2 with J16) are fixed for this
            ' exercise and must match the template workbook if it changes.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "L13")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "J16")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Last check in the chain; if it returns Ok, control falls through to MyBase.PreTest.
            oReadyState = My.Component.PreTest.IsShared(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_PreTest_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsApplicationException
        Finally
            oWorkBook = Nothing

        End Try
        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>Second phase of the test.</summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' The ByRef result is replaced before any other work, so the caller always gets a fresh
        ' Result, even when an exception follows.
        result = New Result

        ' Uses the active workbook instead of locating it by path; PreTest checks with
        ' IsWorkBookActive that the exercise workbook is active, and Test relies on that still
        ' holding.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try


            oWorksheet = CType(oWorkBook.Worksheets(2), Microsoft.Office.Interop.Excel.Worksheet)
            ' Sets up change highlighting for all changes and lists them on a separate sheet,
            ' without showing the highlights on screen.
            oWorkBook.HighlightChangesOptions(Microsoft.Office.Interop.Excel.XlHighlightChangesTime.xlAllChanges)
            oWorkBook.HighlightChangesOnScreen = False
            oWorkBook.ListChangesOnNewSheet = True

            'cible un onglet professionnel1
            oWorksheet = CType(oWorkBook.Sheets.Item(Resources.GetStringValue("Var_NameSheet3")), Microsoft.Office.Interop.Excel.Worksheet)
            ' D1:D30 gives CombineOK 30 rows to scan in column D.
            oRange = oWorksheet.Range("D1:D30")
            ' test si le contenu 
            If CombineOK(oRange) = False Then
                ' Turns off the change listing in the same way as the success path, so both
                ' outcomes leave the workbook with the same settings.
                oWorkBook.HighlightChangesOptions(Microsoft.Office.Interop.Excel.XlHighlightChangesTime.xlAllChanges)
                oWorkBook.HighlightChangesOnScreen = False
                oWorkBook.ListChangesOnNewSheet = False
                ' Scoring is all or nothing: 0 here and 100 on success, with no partial values.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            oWorkBook.HighlightChangesOptions(Microsoft.Office.Interop.Excel.XlHighlightChangesTime.xlAllChanges)
            oWorkBook.HighlightChangesOnScreen = False
            oWorkBook.ListChangesOnNewSheet = False
            ' Reached only when CombineOK found the expected value somewhere in D1:D30.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_Test_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsApplicationException
        Finally
            oWorkBook = Nothing
            oWorksheet = Nothing
            oRange = Nothing

        End Try
        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns its own Ok state rather than the base Test result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>Last phase of the test.</summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try


            Dim oReadyState As AssignedUnit.ReadyState
            ' CommonTasks decides first whether the closing sequence runs at all.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the state is None, every file in the destination and template folders is
                ' closed first; if that cleanup fails, its state replaces the original one.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState_temp As AssignedUnit.ReadyState
                    oReadyState_temp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState_temp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState_temp
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Otherwise the original non-Ok state from CommonTasks is returned and the rest of
                ' TestComplete is skipped.
                Return oReadyState
            End If

            ' Reuses the PreTest edit-mode check, so files are not closed while Excel is still in
            ' edit mode.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Tâche spécifique : Ferme les classeurs 
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            ' Runs after CloseWorkingFile; a non-Ok result stops the sequence before the user
            ' parameters are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' réinitialisation du pseudo 
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ' Runs after RestoreParamUser, which puts back the values saved by PreInit in
            ' pioUserParameters; a non-Ok result skips MyBase.TestComplete.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsApplicationException
        End Try
        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "PRIVATE PARTS"


    ''' <summary>
    ''' Verifie si la fonction Combine est OK 
    ''' </summary>
    Private Function CombineOK(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        ' Returns True as soon as any cell in the first column of the range has text equal to the
        ' Var_NameUser2 resource, and False if no cell matches.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CombineOK")
        Try
            Dim i As Integer
            ' Cells(i, 1) is relative to the range, so for D1:D30 with i = 5 it reads D5;
            ' Rows.Count is 30 here.
            For i = 1 To oRange.Rows.Count

                ' Empty cells give a Value2 of Nothing and are skipped before ToString is called.
                ' The match is an exact, case-sensitive string comparison, and a numeric cell is
                ' compared through the text of its Double value.
                If CType(oRange.Cells(i, 1), Microsoft.Office.Interop.Excel.Range).Value2 IsNot Nothing AndAlso CType(oRange.Cells(i, 1), Microsoft.Office.Interop.Excel.Range).Value2.ToString() = Resources.GetStringValue("Var_NameUser2") Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CombineOK", "True")
                    Return True
                End If
            Next
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CombineOK")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CombineOK du point : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = CType(enuExceptionNumber.AU4x4816_CombineOK_Error, Integer)
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CombineOK")
            Throw oWindowsApplicationException
        End Try

        ' Reached only when no row matched; the scan does not look past the first column or the
        ' end of the range.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CombineOK", "False")
        Return False

    End Function


#End Region

    ''' <summary>
    ''' Each phase and CombineOK has its own number, from 2005726 to 2005731 and then 2005733; new
    ''' values must not reuse these, so errors can still be traced to one phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4816_PreInit_Error = 2005726
        AU4x4816_Init_Error = 2005727
        AU4x4816_InitComplete_Error = 2005728
        AU4x4816_PreTest_Error = 2005729
        AU4x4816_Test_Error = 2005730
        AU4x4816_TestComplete_Error = 2005731
        AU4x4816_CombineOK_Error = 2005733
    End Enum

End Class
