' Grades a spreadsheet exercise in Excel through the lifecycle of the plugin base Manager:
' PreInit, Init, InitComplete, PreTest, Test, then TestComplete. PreInit checks the application
' and saves the user's settings into pioUserParameters, which TestComplete restores at the end.
' Init copies the exercise workbook into the working folder and opens it, and InitComplete saves
' it. PreTest runs a chain of checks that stops at the first non-Ok ReadyState, ending with
' CellSourceFormulaOK on the model row 5. Test then grades rows 6 to 10 and row 11 of the first
' sheet, using FormatFormulaD5 to compare the shape of each D formula with that of D5.
Option Explicit On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

Friend Class AU4x4113
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region ""

    ' Variables nécessaires au paramétrage de l'unité affectée
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error codes set on the WindowsApplicationException that each method raises when it wraps an
    ''' unexpected error. Each method has its own code, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4113_PreInit_Error = 2004887
        AU4x4113_Init_Error = 2004888
        AU4x4113_InitComplete_Error = 2004889
        AU4x4113_PreTest_Error = 2004890
        AU4x4113_Test_Error = 2004891
        AU4x4113_TestComplete_Error = 2004892
        AU4x4113_FormatFormulaD5_Error = 2004893
        AU4x4113_CellSourceFormulaOK_Error = 2004895
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Folder helper used by every phase. Indexing it with Resources, as Paths(Resources) or
    ''' Paths.Item(Resources), gives the working folder: Init copies the workbook there, and PreTest
    ''' and TestComplete look for it there.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Réaliser les preinit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each exit path below calls FinTrace before it leaves, so every DebutTrace is paired with
        ' exactly one FinTrace.
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérification validité application
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application returns its state at once, so CommonTasks and SaveParamUser
            ' are skipped and pioUserParameters is not filled on this call.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' enregistrement parametre utilisateur'
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
            ' Plugin exceptions are rethrown unchanged so they keep their own ErrorNumber. Any
            ' other exception is wrapped below with the PreInit code.
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_PreInit_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
            Throw progEx
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
        ' The base PreInit still runs after the specific work, and its state is the one returned.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Préparer l'unité affectée (copie fichiers, ouverture fichiers, paramétrage environnement).
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim myFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim myFoldersInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objectWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "Init")
        Try

            'En 1ere étape on copie les fichiers requis dans le répertoire de travail
            myFoldersInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            myFoldersInfo.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) calls the default indexer, the same one PreTest calls as
            ' Paths.Item(Resources). Because of this, PreTest finds the copy at the path written
            ' here.
            myFoldersInfo.DestinationFolder = Paths(Resources)
            ' The copied file gets the File_DestinationName_1 name. PreTest and IsWorkBookHide
            ' look the workbook up by this same resource, so renaming it must be done in the
            ' resources, not here.
            myFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFoldersInfo.FileInfosList.Add(myFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFoldersInfo)

            ' Opens the copy, not the source file, so the learner's work never touches the file in
            ' SourceFilePath.
            objectWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(myFoldersInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The workbook is activated because InitComplete saves whatever workbook is active,
            ' and Test grades the active workbook.
            objectWorkBook.Activate()


            ' Hides comment indicators for the whole Excel application, not just for this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator
            If Not objectWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Tâches communes
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_Init_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw progEx
        Finally
            ' The Finally block only drops the local references. It runs on success and on failure
            ' alike, after the Catch blocks have rethrown.
            objectWorkBook = Nothing
            myFileInfos = Nothing
            myFoldersInfo = Nothing
        End Try

        TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Réaliser les opérations suivant la fin de l'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "InitComplete")
        Try
            ' Save is called only when at least one workbook is open. With none open, the save is
            ' skipped and the base InitComplete still runs.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_InitComplete_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw progEx
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Vérifier si l'utilisateur est prêt à lancer l'autocorrection.
    ''' Si nécessaire, lui demander d'ouvrir un fichier.
    ''' Rechercher et ouvrir les fichiers utilisés par la correction.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objectWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreTest")
        Try
            ' Tâches communes
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'At the begining we active the application.
            My.Component.ApplicationManager.Activate()

            ' Vérifier si un fichier est ouvert
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifier la présence du classeur.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, objectWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifier si le classeur est actif.
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objectWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifier le nombre de feuilles.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objectWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifier les noms des feuilles.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objectWorkBook, 0)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifier les commentaires
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, objectWorkBook, 1, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, objectWorkBook, 2, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérfication présence des formules dans les cellules sources
            oReadyState = CellSourceFormulaOK(Resources, objectWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_PreTest_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
            Throw progEx
        Finally
            objectWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
        ' Only when every check returns Ok does the base PreTest decide the state returned.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Lancer l'autocorrection de l'exercice.
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function Test(ByRef result As Result) As ReadyState


        Dim objWorkBook As ExcelInterop.Workbook = Nothing

        Dim objWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim objRange As ExcelInterop.Range = Nothing
        Dim objRange2 As ExcelInterop.Range = Nothing
        Dim bTestD5 As Boolean = True
        Dim bTestD2 As Boolean = True
        ' result is ByRef, so it is created before any other work. The caller reads Score and
        ' Message from this object whichever branch returns.
        result = New Result 'Instanciation indispensable

        ' The active workbook is read before the Try. PreTest's IsWorkBookActive check is what
        ' makes it the exercise workbook.
        objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "Test")
        Try
            ' Test format ex "='1'!D6-'1'!E6" ou "=+'1'!D6-'1'!E6" ou "=-'1'!E6+'1'!D6"
            objWorkSheet = objWorkBook.Worksheets(1)

            ' On recupère le format de formule dans la cellule de la premiere ligne susceptible d'etre utilisé par l'apprenant.
            Dim formatFormule As String = Me.FormatFormulaD5(objWorkSheet.Range("D5").Formula.ToString, 5)


            ' The loop runs over all five rows without stopping early, and the flags can only go
            ' from True to False. One bad row is enough to fail the test.
            For iLigne As Integer = 6 To 10
                objRange = objWorkSheet.Range(String.Concat("D", iLigne))

                ' In VB, Or evaluates both sides, so FormatFormulaD5 runs even on a cell that has
                ' no formula. The HasFormula test is what fails such a cell. Example: if D5 is
                ' format1, D7 "= B7 - C7" becomes "=B7-C7" once spaces are removed, maps to
                ' format1 and passes, while D7 "=C7-B7" maps to "none" and sets bTestD5 to False.
                If (objRange.HasFormula.Equals(False)) Or (Me.FormatFormulaD5(Replace(objRange.Formula.ToString, " ", ""), iLigne) <> formatFormule) Then 'on compare format de formule avec format de formule en D5

                    bTestD5 = False
                End If
                objRange2 = objWorkSheet.Range(String.Concat("E", iLigne))
                ' Column E has a single accepted form once spaces are removed. For row 8 this is
                ' exactly "=D8/B8", so "=D8 / B8" passes but "=+D8/B8" fails.
                If (objRange2.HasFormula.Equals(False)) Or (Replace(objRange2.Formula.ToString, " ", "") <> String.Concat("=D", iLigne, "/", "B", iLigne)) Then

                    bTestD2 = False
                End If
            Next

            ' A wrong formula gives a score of 0 with Html_Response_A. The ReadyState is still Ok,
            ' because a failed grade is a result, not an error of the phase.
            If bTestD5 = False Or bTestD2 = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(MyClass.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A présent on test les cellules vides 'D11' 'E11'
            objRange = objWorkSheet.Range("D11")
            objRange2 = objWorkSheet.Range("E11")
            ' Row 11 must stay without formulas. A formula in D11 or in E11 gives Html_Response_B,
            ' which is checked only after rows 6 to 10 have passed.
            If objRange.HasFormula.Equals(True) Or objRange2.HasFormula.Equals(True) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(MyClass.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Vérification des ligne
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_Test_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Test")
            Throw progEx
        Finally
            objWorkBook = Nothing
            objWorkSheet = Nothing
            objRange = Nothing
            objRange2 = Nothing
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Attendre la fermeture du correcteur et réaliser les opérations suivant la fin de l'autocorrection.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "TestComplete")
        Try
            ' Tâches communes
            Dim oReadyState As ReadyState
            ' Apart from the cancel path described below, this follows the same early-return
            ' pattern as PreTest: the first state that is not Ok ends the phase.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' The steps below run in this order: close the working file, close other files,
            ' restore the user settings saved in PreInit, then close any files left in the
            ' Jalralor folders.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Le check d'une version antérieur renvoi un cancel
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' When the common tasks cancel, the Jalralor folders are still closed. If that
                    ' close is not Ok, its state is returned instead of the Cancel.
                    Dim check As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If check.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' Stopper le traitement car ouverture nouvelle version faite.
                        TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                        Return check
                    End If
                End If
                TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Vérifier si un fichier est ouvert
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Fermer le classeur.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer les autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Resoration des parametre utilisateurs'
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Fermeture fichiers Jalralor'
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_TestComplete_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
            Throw progEx
        End Try
        TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the specific steps all succeeded.
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Removes spaces, then maps the formula to one of nine labels, each an accepted way to write B
    ''' minus C for row iLigne. Any other text gives "none". Test compares labels, not text, so rows
    ''' 6 to 10 must use the same variant as D5. Example: with iLigne 8, "=-(C8-B8)" gives
    ''' "format4".
    ''' </summary>
    Private Function FormatFormulaD5(ByVal sFormula As String, ByVal iLigne As Integer) As String
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "FormatFormulaD5")
        Try
            sFormula = Replace(sFormula, " ", "")
            ' The Case strings are built with the row number, so "=B5-C5" matches only when iLigne
            ' is 5. The cases are all different, so at most one can match.
            Select Case sFormula
                Case "=B" & iLigne & "-C" & iLigne

                    Return "format1"

                Case "=+B" & iLigne & "-C" & iLigne

                    Return "format2"

                Case "=-C" & iLigne & "+B" & iLigne

                    Return "format3"

                Case "=-(C" & iLigne & "-B" & iLigne & ")"

                    Return "format4"

                Case "=-(-B" & iLigne & "+C" & iLigne & ")"

                    Return "format5"

                Case "=--B" & iLigne & "+-C" & iLigne

                    Return "format6"

                Case "=--B" & iLigne & "-+C" & iLigne

                    Return "format7"

                Case "=+-C" & iLigne & "--B" & iLigne

                    Return "format8"

                Case "=-+C" & iLigne & "--B" & iLigne

                    Return "format9"

                Case Else

                    Return "none"

            End Select

        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "FormatFormulaD5")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la formule en D5", ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_FormatFormulaD5_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "FormatFormulaD5")
            Throw progEx
        End Try

    End Function

    ''' <summary>
    ''' Inside this method the resources parameter hides the class's Resources member, since VB
    ''' names ignore case. PreTest passes that same member. All three failures show the same
    ''' General_Message_D warning and return ShowDialogAndStartAgain, so the learner gets the dialog
    ''' and can run the check again.
    ''' </summary>
    Private Function CellSourceFormulaOK(ByVal resources As ResourceManager, ByVal oWorkbook As ExcelInterop.Workbook) As ReadyState
        Dim moWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim moMessageBoxContent As New MessageBoxContent
        TraceHelp.DebutTrace(MyClass.GetType.ToString, "CellSourceFormulaOK")
        Try
            ' Both D5 and E5 must hold formulas before their text is checked. Otherwise a typed
            ' value would be compared as if it were a formula.
            moWorkSheet = oWorkbook.Sheets(1)
            If moWorkSheet.Range("D5").HasFormula.Equals(False) Or moWorkSheet.Range("E5").HasFormula.Equals(False) Then
                With moMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(MyClass.GetType.ToString, "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If

            ' A D5 that matches none of the nine variants is rejected here, so when PreTest has
            ' run first, Test never takes "none" as the model for the other rows.
            If MyClass.FormatFormulaD5(moWorkSheet.Range("D5").Formula.ToString, 5) = "none" Then
                With moMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(MyClass.GetType.ToString, "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If
            ' Unlike Test, this comparison does not remove spaces, so E5 must read exactly
            ' "=D5/B5".
            If moWorkSheet.Range("E5").Formula.ToString <> "=D5/B5" Then
                With moMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(MyClass.GetType.ToString, "CellSourceFormulaOK", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, moMessageBoxContent)
            End If
        Catch progEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "CellSourceFormulaOK")
            Throw
        Catch ex As Exception
            Dim progEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la formule des cellules sources", ex)
            progEx.ErrorNumber = enuExceptionNumber.AU4x4113_CellSourceFormulaOK_Error
            Trace.TraceError("Error : " & progEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "CellSourceFormulaOK")
            Throw progEx
        Finally
            moWorkSheet = Nothing
        End Try

        TraceHelp.FinTrace(MyClass.GetType.ToString, "CellSourceFormulaOK", "Ok")
        ' Reached only when D5 and E5 both hold formulas, D5 matches a known variant and E5 is
        ' exactly "=D5/B5".
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

End Class
