' Grades one Excel exercise for a player that drives each assigned unit through fixed phases:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the environment and
' saves user settings. Init copies the exercise workbook to the destination folder and opens the
' copy. PreTest checks that the copy is still in place before Test grades cell A5 of its first
' sheet. TestComplete closes the files and restores the saved settings. Every phase wraps
' unexpected exceptions in a WindowsApplicationException that carries a phase-specific number, and
' pairs its DebutTrace with a FinTrace on every exit path.
Option Strict Off
Option Explicit On
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Each override ends by returning the matching MyBase result, so the base manager has the last
''' word when a phase passes. Early returns hand back the failing ReadyState from a helper instead.
''' </summary>
Friend Class AU4x4209
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables privées"

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and handed to RestoreParamUser in TestComplete, so both
    ''' phases must run on the same instance and PreInit must run first.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enumerations privées"


    ' Liste the Exception Number
    Friend Enum enuExceptionNumber As Int32
        ''' <summary>
        ''' One number per method, set as ErrorNumber when that method wraps a foreign exception;
        ''' WindowsApplicationException thrown by helpers passes through with its own number. The
        ''' values run consecutively from 2005034 to 2005041 and should stay distinct so a logged
        ''' number points to one method.
        ''' </summary>
        AU4x4209_PreInit_Error = 2005034
        AU4x4209_Init_Error = 2005035
        AU4x4209_InitComplete_Error = 2005036
        AU4x4209_PreTest_Error = 2005037
        AU4x4209_Test_Error = 2005038
        AU4x4209_TestComplete_Error = 2005039
        AU4x4209_oCellValueCorrect_Error = 2005040
        AU4x4209_newLinePositionCorrect_Error = 2005041
    End Enum

#End Region


#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ' On the AssignedUnit manager we need the Path object
    ' --------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member of the same name, so code in this class reads pioPaths
            ' as Component.Paths. It uses SourceFilePath, PersonalFolder, TemplateFolder and the
            ' indexer that takes Resources.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region


    ' ****************************************************************************************************
    ' Membre 		: PreInit
    ' Description : Méthode permettant de faire des actions avant l'exécution de la Microaction.
    '               Cette méthode est automatiquement appelée par le Player avant l'appel de Me.Init
    '               Elle est appelée pour chaque AssignedUnit
    ' Paramètres	: Aucun
    ' Retour		: ReadyState : Etat d'exécution de l'Assigned Unit.
    '               *  "ok" si la pré initialisation est OK
    '               *  "error" si la pré initialisation affiche un message d'erreur
    ' ****************************************************************************************************
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each DebutTrace is matched by a FinTrace before every Return or Throw below, so traces
        ' stay balanced whichever branch leaves the method.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order is: validity check, then common tasks for the application process, then the
        ' snapshot of user parameters kept in pioUserParameters. A failed validity check returns
        ' before anything is saved.
        Try

            ' Vérifie que l'application excel est déjà ouvert et est sur l'écran d'accueil
            '-------------------------------------------------------------------------------------------
            Dim AE As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Any state other than Ok is returned to the player unchanged, which stops PreInit
            ' before CommonTasks or SaveParamUser run.
            AE = My.Component.PreInit.IsValidApplication(Me.Resources)

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde des caractéristiques de l'utilisateur
            '-------------------------------------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch Ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with a bare Throw, keeping its stack and
            ' ErrorNumber. Only other exceptions get wrapped with this method's number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            ' The original exception becomes the inner exception and the full text goes to
            ' Trace.TraceError before the throw, so the cause is logged even if the caller
            ' swallows it.
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_PreInit_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Wex
           
        End Try

        ' Reached only when no early return fired. The returned state is whatever the base PreInit
        ' decides.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Return OK
        '-------------------------------------------------------------------------------------------   
        Return MyBase.PreInit()
    End Function

    ' ****************************************************************************************************
    ' Membre 		: Init
    ' Description : Méthode permettant d'initialiser l'environnement de l'unité assignée avant 
    '               l'exécution de la Micro-Activitée
    ' Paramètres	: Aucun
    ' Retour		: ReadyState : Etat d'exécution de l'Assigned Unit.
    '               ReadyState.ok si la pré initialisation est OK, si erreur ReadyState.Error
    ' ****************************************************************************************************
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState


        ' Set inside the Try, so they are still Nothing in Finally if an exception comes first; VB
        ' initializes locals to Nothing.
        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Creation des exercices
            '-------------------------------------------------------------------------------------------
            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source is the shared source folder and the destination comes from the Paths
            ' indexer keyed by Resources. That same indexer gives the folder PreTest and
            ' TestComplete look in.
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One source/destination name pair from resources. The destination name
            ' File_DestinationName_1 is reused below to open the copy and in PreTest to find it,
            ' so the three uses must keep the same key.
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' The copy must complete before Workbooks.Open, which opens the file in the
            ' destination folder rather than the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)
            ' -------------------------------------------------------------------------------------------


            ' Ouverture excel
            '-------------------------------------------------------------------------------------------
            xlWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(FileName:=IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The workbook opened above is made active; InitComplete saves ActiveWorkbook and Test
            ' reads ActiveWorkbook, so both depend on this copy keeping focus.
            xlWorkBook.Activate()
            ' Switching the indicator to xlNoIndicator hides the comment markers for the whole
            ' Excel application, not only this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not xlWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            '-------------------------------------------------------------------------------------------

            ' Realisation des taches finales
            '-------------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
            ' -------------------------------------------------------------------------------------------


        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_Init_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Wex
        Finally
            ' Libérer les ressources
            '------------------------------------------------------------------------------------------- 
            If Not xlWorkBook Is Nothing Then
                ' Only the .NET references are cleared; the workbook itself stays open in Excel
                ' for the learner to edit.
                xlWorkBook = Nothing
            End If

            If Not pioFileInfos Is Nothing Then
                pioFileInfos = Nothing
            End If

            If Not pioFolderInfos Is Nothing Then
                pioFolderInfos = Nothing
            End If

            ' -------------------------------------------------------------------------------------------   
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Return OK
        '-------------------------------------------------------------------------------------------   
        Return MyBase.Init()
    End Function


    ' ****************************************************************************************************
    ' Membre 		: InitComplete
    ' Description : Méthode permettant d'initialiser l'environnement de l'unité assignée après 
    '               l'exécution de la Micro-Activité
    ' Paramètres	: Aucun
    ' Retour		: ReadyState : Etat d'exécution de l'Assigned Unit.
    '               ReadyState.ok si la pré initialisation est OK, si erreur ReadyState.Error
    ' ****************************************************************************************************
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Saves whatever workbook is active when at least one is open; with zero workbooks the
        ' Count guard skips the save so ActiveWorkbook is not touched.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try

            ' Enregistrement du classeur si il est ouvert
            '-------------------------------------------------------------------------------------------   

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            ' -------------------------------------------------------------------------------------------  


        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_InitComplete_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Return OK
        '-------------------------------------------------------------------------------------------   
        Return MyBase.InitComplete()
    End Function

    ' ****************************************************************************************************
    ' Membre 		: PreTest
    ' Description : Méthode permettant de tester l'environnement de l'unité assignée avant la validation
    '               de la Micro-Activité 
    ' Paramètres	: Aucun
    ' Retour		: ReadyState : Etat d'exécution de l'Assigned Unit.
    '               ReadyState.ok si la pré initialisation est OK, si erreur ReadyState.Error
    ' ****************************************************************************************************
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' AE is overwritten by each check in turn, and the first state that is not Ok is returned,
        ' so later checks run only when every earlier one passed.
        Dim AE As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Tâche(s) commune(s) au(x) classe(s)
            '-------------------------------------------------------------------------------------------
            AE = My.Component.PreTest.CommonTasks(Me.Resources)

            ' CommonTasks gates everything else, including activating Excel.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------  

            ' Activer Excel
            '-------------------------------------------------------------------------------------------   
            My.Component.ApplicationManager.Activate()
            ' -------------------------------------------------------------------------------------------  

            ' Vérifier si l'application excel est en mode edition
            '-------------------------------------------------------------------------------------------   
            AE = My.Component.PreTest.IsInEditMode(Me.Resources)

            ' Runs after ApplicationManager.Activate, so the edit-mode check sees Excel in the
            ' foreground.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------   

            ' Verifier si le classeur excel est désigné (attribué à la variable xlWorkBook)
            '-------------------------------------------------------------------------------------------   
            AE = My.Component.PreTest.GetWorkBook(Me.Resources, xlWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' xlWorkBook enters GetWorkBook as Nothing, and every later check receives whatever
            ' this call leaves in it. The path is built the same way as in Init, so the two must
            ' change together.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------   

            ' Verifie si le classeur A est ouvert
            '------------------------------------------------------------------------------------------- 
            AE = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------

            ' Verifie si le classeur A est le classeur actif
            '-------------------------------------------------------------------------------------------
            AE = My.Component.PreTest.IsWorkBookActive(Me.Resources, xlWorkBook)

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------

            ' Verifier que le classeur a le nombre de feuille d'origine
            '-------------------------------------------------------------------------------------------   
            AE = My.Component.PreTest.IsSheetNumberOK(Me.Resources, xlWorkBook)

            ' The sheet count is checked before the sheet names and comments, so the per-sheet
            ' checks below run only when the count check passed.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------  

            ' Vérifier que toutes les feuilles ont leur nom d'origine
            '-------------------------------------------------------------------------------------------   
            AE = My.Component.PreTest.IsSheetsNameOK(Me.Resources, xlWorkBook, 0)

            ' The trailing 0 is passed as given; its meaning is decided by IsSheetsNameOK.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------   

            ' Vérifier que les cellules ne sont pas vides
            '------------------------------------------------------------------------------------------
            Dim coordonees(,) As Object
            ' A two-dimensional array with one row per cell: ReDim (0, 1) gives one row and two
            ' columns, holding sheet number 1 and address A5, the same cell Test grades. Checking
            ' a second cell means ReDim (1, 1) and filling row 1.
            ReDim coordonees(0, 1)
            coordonees(0, 0) = 1
            coordonees(0, 1) = "A5"

            ' This check runs before Test reads A5 from sheet 1 of the active workbook.
            AE = My.Component.PreTest.IsValidCell(Me.Resources, xlWorkBook, coordonees)

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------

            ' Vérifier que le commentaire de la cellule E12 de la feuille 1 du classeur A est ok
            '------------------------------------------------------------------------------------------
            AE = My.Component.PreTest.IsCommentOK(Me.Resources, xlWorkBook, 1, "E12")

            ' The comment checks cover E12 and L11 on sheet 1 and D11 on sheets 2, 3 and 4. Sheet
            ' numbers are Excel's 1-based indexes, and each check returns on the first failure
            ' like the ones above.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------  

            ' Vérifier que le commentaire de la cellule L11 de la feuille 1 du classeur A est ok
            '------------------------------------------------------------------------------------------
            AE = My.Component.PreTest.IsCommentOK(Me.Resources, xlWorkBook, 1, "L11")

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------  

            ' Vérifier que le commentaire de la cellule D11 de la feuille 2 du classeur A est ok
            '------------------------------------------------------------------------------------------ 
            AE = My.Component.PreTest.IsCommentOK(Me.Resources, xlWorkBook, 2, "D11")

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------

            ' Vérifier que le commentaire de la cellule D11 de la feuille 3 du classeur A est ok
            '------------------------------------------------------------------------------------------ 
            AE = My.Component.PreTest.IsCommentOK(Me.Resources, xlWorkBook, 3, "D11")

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------

            ' Vérifier que le commentaire de la cellule D11 de la feuille 4 du classeur A est ok
            '------------------------------------------------------------------------------------------ 
            AE = My.Component.PreTest.IsCommentOK(Me.Resources, xlWorkBook, 4, "D11")

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return AE
            End If
            '-------------------------------------------------------------------------------------------


        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_PreTest_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Wex
        Finally

            ' Only the local reference is dropped; the workbook stays open for Test.
            If Not xlWorkBook Is Nothing Then
                xlWorkBook = Nothing
            End If

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Return OK
        '-------------------------------------------------------------------------------------------   
        Return MyBase.PreTest
    End Function

    ' ****************************************************************************************************
    ' Membre 		: Test
    ' Description : Méthode permettant de tester l'environnement de l'unité assignée avant la validation
    '               de la Micro-Activité 
    ' Paramètres	: Aucun
    ' Retour		: ReadyState : Etat d'exécution de l'Assigned Unit.
    '               ReadyState.ok si la pré initialisation est OK, si erreur ReadyState.Error
    ' ****************************************************************************************************
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim xlCell As Microsoft.Office.Interop.Excel.Range = Nothing


        Dim oAttributes As String = ""

        ' A fresh Result is assigned first so the ByRef caller gets a new object even when a later
        ' line throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This line sits before the Try, so an exception here is not wrapped with the Test error
        ' number and is not preceded by DebutTrace.
        xlWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Option Strict Off lets the Object returned by Sheets(1) be assigned to a Worksheet,
            ' and lets Value and WrapText be read late bound below.
            xlWorkSheet = xlWorkBook.Sheets(1)

            ' -------------------------------------------------------------------------------------------    
            xlCell = xlWorkSheet.Range("A5")

            ' An empty A5 scores 0 with Html_Response_A. Every graded outcome still returns
            ' ReadyState Ok: the verdict travels in result.Score and result.Message, not in the
            ' state.
            If xlCell.Value Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' -------------------------------------------------------------------------------------------     
            If Not xlCell.Value.ToString.Contains(Chr(10)) Then
                ' Reached when A5 holds text with no line feed (Chr(10)). The message then depends
                ' on wrap: wrapping off gives Html_Response_B and wrapping on gives
                ' Html_Response_F, and both score 0.
                If Not Convert.ToBoolean(xlCell.WrapText) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_F")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' At least one line feed is known to exist here, so IndexOf is 0 or more and the
            ' Substring start stays in range. Example: "ab" LF "cd" LF "ef" has its first line
            ' feed at 2, the rest "cd" LF "ef" still contains one, and the result is
            ' Html_Response_D. A single trailing line feed leaves an empty rest and passes this
            ' check.
            If xlCell.Value.ToString.Substring(xlCell.Value.ToString.IndexOf(Chr(10)) + 1).Contains(Chr(10)) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '-------------------------------------------------------------------------------------------  
            If Not oCellValueCorrect(xlCell) Then
                result.Score = 0
                ' The #1 placeholder receives the raw cell text, line feed included, not the
                ' normalized string compared in oCellValueCorrect.
                result.Message = Me.Resources.GetStringValue("Html_Response_C").Replace("#1", xlCell.Value.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The text check comes before the position check, so a wrong text is reported as C
            ' even if the break is also misplaced.
            If Not newLinePositionCorrect(xlCell) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the cell is non-empty, has exactly one line feed, matches an
            ' accepted text and breaks at an allowed position.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
            '-------------------------------------------------------------------------------------------  

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_Test_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Wex

        Finally
            ' Clears the local references to the active workbook, sheet and cell; nothing is
            ' closed.
            xlWorkBook = Nothing
            xlWorkSheet = Nothing
            xlCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Return OK
        '-------------------------------------------------------------------------------------------   
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ' ****************************************************************************************************
    ' Membre 		: TestComplete
    ' Description : Méthode permettant de tester l'environnement de l'unité assignée après la validation
    '               de la Micro-Activité 
    ' Paramètres	: Aucun
    ' Retour		: ReadyState : Etat d'exécution de l'Assigned Unit.
    '               ReadyState.ok si la pré initialisation est OK, si erreur ReadyState.Error
    ' ****************************************************************************************************
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Tâche(s) commune(s) au(x) classe(s)
            '-------------------------------------------------------------------------------------------
            Dim AE As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When CommonTasks fails, none of the closing and restoring steps below run; a None
            ' state gets the extra folder sweep just below first.
            AE = My.Component.TestComplete.CommonTasks(Me.Resources)

            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                ' Si le classeur du bon dossier ou pas ouvert est à 0 fermer les classeurs
                '-------------------------------------------------------------------------------------------
                If AE.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim AEI As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' For the None state only, files open from the destination folder and the
                    ' template folder are closed. A failed sweep returns its own state; a
                    ' successful one still returns the original None.
                    AEI = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If AEI.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return AEI
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any other state that is not Ok is returned as is, with no cleanup.
                Return AE
            End If
            ' -------------------------------------------------------------------------------------------       

            ' Verification du mode edition
            '------------------------------------------------------------------------------------------
            AE = My.Component.PreTest.IsInEditMode(Me.Resources)

            ' The edit-mode check reuses the PreTest helper and comes before any file is closed.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return AE
            End If
            '------------------------------------------------------------------------------------------

            ' Fermeture du document contenant l'exemple
            '------------------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            '------------------------------------------------------------------------------------------

            ' Fermeture des autres fichiers
            '------------------------------------------------------------------------------------------
            AE = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Only CloseOtherFiles is gated; the CloseWorkingFile call above it has no state
            ' check.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return AE
            End If
            '------------------------------------------------------------------------------------------

            ' Restauration des parametres (liste Classeurs Récemment Ouverts)
            '-------------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            '------------------------------------------------------------------------------------------
            AE = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            ' The same folder sweep as the None branch runs again, after the user parameters saved
            ' in PreInit were restored, so this is the last step before the base TestComplete.
            If AE.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return AE
            End If
            '------------------------------------------------------------------------------------------

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_TestComplete_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Wex

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every gated step returned Ok.
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Returns True when the cell text, once normalized, equals one of four accepted strings from
    ''' resources, and False otherwise. Test calls it only after making sure the value is non-empty
    ''' and has exactly one line feed.
    ''' </summary>
    Private Function oCellValueCorrect(ByVal ocell As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "oCellValueCorrect")

        Try
            ' All line feeds are removed first and then trailing white space is trimmed; an empty
            ' Char array makes TrimEnd trim white space. Example: "Total" LF "net " becomes
            ' "Totalnet".
            Dim sCheckString As String = ocell.Value.ToString.Replace(Chr(10), "").TrimEnd(New Char() {})
            ' The lowered text is compared with each resource value exactly as stored, so an
            ' accepted value only matches if its resource string is lower case. With And rather
            ' than AndAlso, all four resources are looked up even after a match.
            If sCheckString.ToLower() <> Me.Resources.GetStringValue("Var_CellA5Value1") And sCheckString.ToLower() <> Me.Resources.GetStringValue("Var_CellA5Value2") And sCheckString.ToLower() <> Me.Resources.GetStringValue("Var_CellA5Value3") And sCheckString.ToLower() <> Me.Resources.GetStringValue("Var_CellA5Value4") Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oCellValueCorrect", "False")
                Return False
            End If
        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oCellValueCorrect")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction oCellValueCorrect de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_oCellValueCorrect_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oCellValueCorrect")
            Throw Wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oCellValueCorrect", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the first line feed in the cell sits at the index given by Var_PosString
    ''' or one past it. Test calls it last, after the text has matched.
    ''' </summary>
    Private Function newLinePositionCorrect(ByVal oCell As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "newLinePositionCorrect")

        Try
            ' Trailing white space, line feeds included, is trimmed before the search. A value
            ' whose only line feed is at the very end ends up with no line feed, so IndexOf gives
            ' -1.
            Dim sCheckString As String = oCell.Value.ToString.TrimEnd(New Char() {})
            ' A Var_PosString that is not an integer makes Convert.ToInt32 throw, and that is
            ' reported under the newLinePositionCorrect error number.
            Dim iAutorisedPos As Integer = Convert.ToInt32(Me.Resources.GetStringValue("Var_PosString"))

            ' Two positions are accepted. With Var_PosString = 3, "abc" LF "def" (line feed at 3)
            ' and "abc " LF "def" (line feed at 4) pass, while "ab" LF "cdef" (line feed at 2)
            ' returns False.
            If sCheckString.IndexOf(Chr(10)) <> iAutorisedPos And sCheckString.IndexOf(Chr(10)) <> iAutorisedPos + 1 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect", "False")
                Return False
            End If
        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect")
            Throw
        Catch exp As Exception
            Dim Wex As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction newLinePositionCorrect de la classe : " & Me.GetType.ToString(), exp)
            Wex.ErrorNumber = enuExceptionNumber.AU4x4209_newLinePositionCorrect_Error
            Trace.TraceError("Error : " & Wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect")
            Throw Wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "newLinePositionCorrect", "True")

        Return True
    End Function
End Class
