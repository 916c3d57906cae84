' Runs one spreadsheet exercise through the base manager's lifecycle. PreInit checks the host
' application and saves the user's settings. Init copies the exercise workbook into the
' destination folder and opens it, and InitComplete tints cell A4 and saves. PreTest runs a chain
' of environment and content checks that stops at the first non-Ok state. Test then grades row 11
' of the first sheet with three private range checks and a tint check on F11, giving score 0 with
' a specific message or 100. TestComplete closes files and restores the settings saved in PreInit,
' so PreInit must have run first.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Shares two pieces of state across phases: the user parameters captured in PreInit and consumed
''' in TestComplete, and the lTint constant that links the colouring written in InitComplete to the
''' colour comparisons made while grading.
''' </summary>
Friend Class AU4x4206
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    'Contient les paramétre utilisateur
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' TintAndShade value the grader compares against after rounding the cell's value to three
    ''' decimals; for example 0.0503 rounds to 0.05 and matches, while 0.051 stays 0.051 and does
    ''' not.
    ''' </summary>
    Private Const lTint As Double = 0.05

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per phase and one per private check, running
    ''' consecutively from 2005013 to 2005021; each Catch block that builds a new
    ''' WindowsApplicationException picks the member named after its own method.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4206_PreInit_Error = 2005013
        AU4x4206_Init_Error = 2005014
        AU4x4206_InitComplete_Error = 2005015
        AU4x4206_PreTest_Error = 2005016
        AU4x4206_Test_Error = 2005017
        AU4x4206_TestComplete_Error = 2005018
        AU4x4206_checkFirstRange_Error = 2005019
        AU4x4206_checkSecondRange_Error = 2005020
        AU4x4206_checkGlobalRange_Error = 2005021
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Folder helper used in every phase: it supplies the source file path, the personal folder,
    ''' the template folder and, when indexed with Me.Resources, the destination folder.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region


#Region "Overrides"

#Region "Initialisation/Pré-Initialisation"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est Appelée lors de la phase de préinitialisation.
    ''' Elle vérifie que les prérequis sont installés afin de démarrer l'exercice.
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' Stops at the first non-Ok state from the application validity check, so the common tasks
        ' and the settings snapshot run only when the application is valid.
        Try
            'Tache commune à tous les modules
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            'Paramétre commun pour toutes les AU
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' Snapshot of the user's settings kept in pioUserParameters until TestComplete passes
            ' it back to RestoreParamUser; if PreInit returns early or throws, the field keeps
            ' whatever it held before.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' An exception already of the application's type is rethrown unchanged, so its own
            ' ErrorNumber and stack trace are kept; only other exceptions are wrapped below.
            Throw
        Catch oException As Exception
            ' Wraps any other exception with the original as inner exception, tags it with the
            ' PreInit number, logs it through Trace.TraceError and closes the trace before
            ' throwing; every later phase repeats this pattern with its own number.
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oExcept
        End Try
        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the returned state then comes from the base
        ' class, not from oReadyState.
        Return MyBase.PreInit()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est Appelée lors de la phase d'initialisation.
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Copies the exercise file from the source folder to the destination folder, then opens
        ' the copy, so the learner works on the file in the destination folder.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Début de trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            oFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest and TestComplete resolve the destination folder the same way, which is how
            ' PreTest later finds this workbook by its destination name.
            oFoldersInfos.DestinationFolder = Paths(Me.Resources)

            'Paramétre commun pour toutes les AU
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' A single source/destination name pair from resources; the destination name
            ' File_DestinationName_1 is reused to open the file here and to locate it again in
            ' PreTest.
            oFoldersInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the open below, which looks for the file only in the
            ' destination folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            ' GetFullPath turns the combined folder and file name into an absolute path before
            ' Excel opens it.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes this workbook the ActiveWorkbook, which InitComplete and Test read
            ' later instead of keeping a reference to it.
            oWorkBook.Activate()

            'On masque les indicateurs
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Si un fichier est ouvert on ouvre le fichier est maximiser
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tache final commune à tous les modules
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_Init_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oExcept
        Finally
            ' Only the local references are cleared; the opened workbook stays open in Excel for
            ' the learner.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est Appelée lors de la fin de la phase d'initialisation
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Works on whichever workbook is active; with no workbook open it skips the colouring and
        ' the save and still returns the base state.
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        'Début de trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'Si un classeur est ouvert
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Writes the same constant that the grading compares against, then saves the
                ' active workbook so the value is stored in the file.
                oSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.ActiveSheet
                'On remet la couleur à la cellule
                oSheet.Range("A4").Interior.TintAndShade = lTint
                'On sauvegarde le classeur
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oExcept
        Finally
            'Libére les ressources
            oSheet = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "test"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de vérifier avant de lancer le test si les tâches demandées à l’apprenant sont 
    ''' effectuées. Si l’exercice prend plusieurs formes, la méthode devra verifier dans 
    ''' quel état se trouve l’environnement de l’apprenant.
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each check returns a ReadyState, and the method returns the first one that is not Ok, so
        ' order matters: the application is activated and checked for edit mode before the
        ' workbook is located, and oWB, filled by GetWorkBook, is needed by every later check.
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lBalise(,) As Object
        Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState

        'Début de trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Tache commune à tous les modules
            oReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On s'assure que l'application est active
            My.Component.ApplicationManager.Activate()

            'L'application doit etre en mode edition
            oReturn = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On vérifie la présence du classeur
            oReturn = My.Component.PreTest.GetWorkBook(Me.Resources, oWB, IO.Path.GetFullPath(IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On vérifie que le classeur est affiché
            oReturn = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On s'assure que le classeur est actif
            oReturn = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWB)
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On verifie le nombre de feuille
            oReturn = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWB)
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On verifie le nom de la feuille
            oReturn = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWB, 0)

            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'On verifie le contenu de la feuille
            ReDim lBalise(1, 1)
            ' lBalise is a 2-by-2 array: row 0 pairs the value 1 with D11:E11 and row 1 pairs 1
            ' with J11:L11, the same two value blocks that checkFirstRange and checkSecondRange
            ' grade later.
            lBalise(0, 0) = 1 : lBalise(0, 1) = "D11:E11"
            lBalise(1, 0) = 1 : lBalise(1, 1) = "J11:L11"
            oReturn = My.Component.PreTest.IsValidCell(Me.Resources, oWB, lBalise)
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            'Verification des commentaires
            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWB, 1, "E12")
            ' Comments are checked in a fixed order, E12 and L11 with argument 1, then D11 with 2,
            ' 3 and 4; the first non-Ok result is returned and the remaining checks are skipped.
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWB, 1, "L11")
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWB, 2, "D11")
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWB, 3, "D11")
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsCommentOK(Me.Resources, oWB, 4, "D11")
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReturn
            End If
        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oExcept
        Finally
            'Libére les ressources
            oWB = Nothing
        End Try


        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' With every check Ok, the returned state comes from the base PreTest.
        Return MyBase.PreTest()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode doit être appelée lors du test de l’assigned unit.
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Grading runs in order and stops at the first failure: checkFirstRange gives
        ' Html_Response_A, checkSecondRange Html_Response_D, checkGlobalRange Html_Response_B and
        ' a tinted F11 Html_Response_E, each with Score 0. A failed grade still returns an Ok
        ' ReadyState, so only result carries the outcome.
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        'Initialise les valeurs par defaut
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Reads ActiveWorkbook outside the Try and relies on the workbook that PreTest confirmed
        ' as active; Sheets(1) below is the first sheet, since Excel collections start at 1.
        oWB = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            oSheet = oWB.Sheets(1)

            If Not checkFirstRange(oSheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not checkSecondRange(oSheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not checkGlobalRange(oSheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oRange = oSheet.Range("F11")

            ' F11 is the one cell in A11:L11 that must not carry lTint: checkGlobalRange skips it,
            ' and here a rounded tint equal to 0.05 fails the grade.
            If Math.Round(Convert.ToDouble(oRange.Interior.TintAndShade), 3) = lTint Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when all four checks above passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_Test_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oExcept
        Finally
            'Libére les ressources
            oWB = Nothing
            oSheet = Nothing
            oRange = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode est lancée lorsque l’utilisateur est sur le point de quitter l’assigned 
    ''' unit, c’est ici qu’il faudra imposer à l’utilisateur de sauvegarder les fichiers avant de fermé 
    ''' l’exercice
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Closing runs in a fixed sequence: edit-mode check, close the working file, close other
        ' files, restore the settings saved in PreInit, then close everything in the exercise and
        ' template folders. A non-Ok state from any checked step ends the method with that state.
        Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState

        'Début de trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Tache commune à tous les modules
            oReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks report None, files in the exercise and template folders are
            ' still closed before returning, and a failure of that close is returned instead of
            ' None; any other non-Ok state is returned directly.
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On ferme tous les fichiers situés dans les dossiers de l'exercice et dans tous les dossiers
                'L'Appel se fait avant la désactvation de appel PreTest
                If oReturn.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReturnClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReturnClose.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReturnClose
                    End If
                End If

                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReturn
            End If

            oReturn = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReturn
            End If

            'On ferme le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'On ferme les autres fichiers ouverts
            oReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Unlike the working-file close above, this result is checked, and a non-Ok state ends
            ' the method before the user settings are restored.
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReturn
            End If

            'restaure la configuration d'origine
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'On ferme tous les fichiers situés dans les dossiers de l'exercice et dans tous les dossiers
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Last step; on success the returned state comes from the base TestComplete.
            If oReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then : Return oReturn : End If

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oExcept
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de vérifier les données de la première série de calcul 
    ''' </summary>
    ''' -----------------------------------------------------------------------------

    Private Function checkFirstRange(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        ' Returns True only when the first block of row 11 matches: A11 and C11 display nothing,
        ' B11's displayed text, trimmed, equals Var_CellTotal, and the values of D11 and E11
        ' convert to strings equal to their own resources. The labels are read through Text, the
        ' displayed string, while D11 and E11 use Value, so cell formatting affects the label
        ' checks but not the value checks.
        Dim oRangeA11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeB11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeC11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeD11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeE11 As Microsoft.Office.Interop.Excel.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "checkFirstRange")

        Try

            oRangeA11 = oSheet.Range("A11") : oRangeB11 = oSheet.Range("B11") : oRangeC11 = oSheet.Range("C11")
            oRangeD11 = oSheet.Range("D11") : oRangeE11 = oSheet.Range("E11")

            ' Uses Or rather than OrElse, so all three cells are read even when the first
            ' comparison already fails; A11 and C11 are not trimmed, so a cell showing only spaces
            ' counts as not empty.
            If oRangeA11.Text.ToString() <> "" Or oRangeB11.Text.ToString().Trim() <> Me.Resources.GetStringValue("Var_CellTotal") Or oRangeC11.Text.ToString() <> "" Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                Return False
            End If

            ' An empty D11 or E11 has a Value of Nothing and is rejected before ToString is called
            ' on it; for example D11 holding the number 12 passes only if Var_CellD11Value is
            ' exactly "12".
            If Not oRangeD11.Value Is Nothing Then
                If oRangeD11.Value.ToString() = Me.Resources.GetStringValue("Var_CellD11Value") Then
                    If Not oRangeE11.Value Is Nothing Then
                        ' The empty Then branch is the success path: a match falls through to the
                        ' True return at the end.
                        If oRangeE11.Value.ToString() = Me.Resources.GetStringValue("Var_CellE11Value") Then
                        Else
                            'Fin de trace
                            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                            Return False
                        End If
                    Else
                        'Fin de trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                        Return False
                    End If
                Else
                    'Fin de trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                    Return False
                End If
            Else
                Return False
            End If

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction checkFirstRange de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_checkFirstRange_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange")
            Throw oExcept
        Finally
            'Libération des ressources
            oRangeA11 = Nothing : oRangeB11 = Nothing : oRangeC11 = Nothing : oRangeD11 = Nothing : oRangeE11 = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "True")
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as checkFirstRange for the second block: G11's trimmed text must equal
    ''' Var_CellTotal, H11 and I11 must display nothing, and the values of J11, K11 and L11 must
    ''' each equal their own resource string, each tested for Nothing before ToString.
    ''' </summary>
    Private Function checkSecondRange(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim oRangeG11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeH11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeI11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeJ11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeK11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRangeL11 As Microsoft.Office.Interop.Excel.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "checkSecondRange")

        Try

            oRangeG11 = oSheet.Range("G11") : oRangeH11 = oSheet.Range("H11") : oRangeI11 = oSheet.Range("I11")
            oRangeJ11 = oSheet.Range("J11") : oRangeK11 = oSheet.Range("K11") : oRangeL11 = oSheet.Range("L11")

            ' Here the label sits in the first cell of the block with the two empty cells after
            ' it, whereas checkFirstRange expects the label in B11 between the empty A11 and C11.
            If oRangeG11.Text.ToString().Trim() <> Me.Resources.GetStringValue("Var_CellTotal") Or oRangeH11.Text.ToString() <> "" Or oRangeI11.Text.ToString() <> "" Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                Return False
            End If

            If Not oRangeJ11.Value Is Nothing Then
                If oRangeJ11.Value.ToString() = Me.Resources.GetStringValue("Var_CellJ11Value") Then
                    If Not oRangeK11.Value Is Nothing Then
                        If oRangeK11.Value.ToString() = Me.Resources.GetStringValue("Var_CellK11Value") Then
                            If Not oRangeL11.Value Is Nothing Then
                                ' Only when all three values match does control leave the nested
                                ' Ifs and reach the True return.
                                If oRangeL11.Value.ToString() = Me.Resources.GetStringValue("Var_CellL11Value") Then
                                Else
                                    'Fin de trace
                                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                                    Return False
                                End If
                            Else
                                'Fin de trace
                                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                                Return False
                            End If
                        Else
                            'Fin de trace
                            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                            Return False
                        End If
                    Else
                        'Fin de trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                        Return False
                    End If
                Else
                    'Fin de trace
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                Return False
            End If

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction checkSecondRange de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_checkSecondRange_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange")
            Throw oExcept
        Finally
            'Libération des ressources
            oRangeG11 = Nothing : oRangeH11 = Nothing : oRangeI11 = Nothing
            oRangeJ11 = Nothing : oRangeK11 = Nothing : oRangeL11 = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "True")
        Return True
    End Function

    ''' <summary>
    ''' Walks every cell of A11:L11 except F11 and returns False at the first one whose tint,
    ''' rounded to three decimals, differs from lTint; for example a cell with no tint reads 0 and
    ''' fails, while 0.0498 rounds to 0.05 and passes.
    ''' </summary>
    Private Function checkGlobalRange(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim oGlobalRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "checkGlobalRange")

        Try

            oGlobalRange = oSheet.Range("A11:L11")

            For Each oRange In oGlobalRange
                ' Address() with no arguments returns the absolute form, so the cell to skip is
                ' written as $F$11.
                If oRange.Address() <> "$F$11" Then
                    If Math.Round(Convert.ToDouble(oRange.Interior.TintAndShade), 3) <> lTint Then
                        'Fin de trace
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkGlobalRange", "False")
                        Return False
                    End If
                End If
            Next

        Catch oExcept As Common.Exceptions.WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkGlobalRange")
            Throw
        Catch oException As Exception
            Dim oExcept As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction checkGlobalRange de la classe : ", Me.GetType().ToString()), oException)
            'Evite la gestion du nombre
            oExcept.ErrorNumber = enuExceptionNumber.AU4x4206_checkGlobalRange_Error
            Trace.TraceError(String.Concat("Error : ", oExcept.ToString()))
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkGlobalRange")
            Throw oExcept
        Finally
            'Libération des ressources
            oGlobalRange = Nothing
            oRange = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkGlobalRange", "True")
        Return True
    End Function

End Class
