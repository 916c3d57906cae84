' Grades an Excel exercise through the plugin lifecycle: PreInit, Init and InitComplete prepare
' the exercise, and PreTest, Test and TestComplete check it and close it. PreInit validates the
' application and stores the user's settings in a field that TestComplete restores later, so both
' must run in that order on the same instance. Init copies the exercise workbook into the working
' folder and opens it. PreTest then finds that same path again and checks the workbook's structure
' before Test grades cell B2 of the first sheet. Each phase closes its trace on every exit and
' wraps unexpected exceptions in a WindowsApplicationException that carries a phase-specific
' number.
#Region " - Options -"

Option Explicit On
Option Strict On

#End Region

#Region " - Imports -"

Imports Resources = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Resources.Resources
Imports Jalralor.Editions.Common.Exceptions

#End Region

#Region " - AU4x4503 -"

''' <summary>
''' Each lifecycle override returns the first ReadyState that is not Ok from its own checks and
''' otherwise defers to the base implementation. Test is the exception: it builds its own Ok state.
''' </summary>
Friend Class AU4x4503
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
 
#Region " - Enumerations -"

    '''<summary>
    '''Enumération des codes erreurs exceptionnels du composant.
    '''</summary>
    '''<remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The numbers run consecutively, one per method. A number is stored in ErrorNumber only
        ''' when some other exception is wrapped; an exception that is already a
        ''' WindowsApplicationException keeps its own number.
        ''' </summary>
        AU4x4503_PreInit_Error = 2005373        '2005373 : Erreur inattendue dans la méthode PreInit()
        AU4x4503_Init_Error = 2005374           '2005374 : Erreur inattendue dans la méthode Init()
        AU4x4503_InitComplete_Error = 2005375   '2005375 : Erreur inattendue dans la méthode InitComplete()
        AU4x4503_PreTest_Error = 2005376        '2005376 : Erreur inattendue dans la méthode PreTest()
        AU4x4503_Test_Error = 2005377           '2005377 : Erreur inattendue dans la méthode Test()
        AU4x4503_TestComplete_Error = 2005378   '2005378 : Erreur inattendue dans la méthode TestComplete()
        AU4x4503_isEmptyCell_Error = 2005379    '2005379 : Erreur inattendue dans la méthode isEmptyCell()
    End Enum

#End Region

#Region " - Propriétés -"

    '''<summary>
    '''Retourne le Guid de l'unité.
    '''</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            Return Nothing

        End Get

    End Property

#End Region

#Region " - Variables -"

    '''<summary>
    '''Chemins de travail de l'unité.
    '''</summary>
    '''<remarks></remarks>
    Protected Shadows Property Paths() As Office.V2007.Excel.Component.Paths
        Get
            ' Reads the shared base field through a CType cast, so that field must hold an Excel
            ' Paths instance or the getter throws InvalidCastException.
            Return CType(MyBase.pioPaths, Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Office.V2007.Excel.Component.Paths)
            ' Writes straight to the base field, so base code reading pioPaths sees the same
            ' object.
            MyBase.pioPaths = value
        End Set
    End Property

    'Déclaration des paramètres utilisateur
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " - Méthodes -"

#Region "Unités"

    ''' <summary>
    ''' Returns the failed ReadyState early when the application check fails, before any common task
    ''' runs and before the user settings are saved. On success it stores the settings in
    ''' pioUserParameters for TestComplete and returns the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try


            'Vérifie que la version du SE supporte l'unité
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok stops the phase here; the trace is closed at this point
            ' because the early return skips the final FinTrace.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            'Réalisation des tâches d'initialisation communes à toutes les unités d'exo
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramétres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch error_Component As WindowsApplicationException

            ' A WindowsApplicationException already carries its own number, so it is rethrown
            ' unchanged, with its stack intact, once the trace is closed.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch error_System As Exception

            ' Every other exception is wrapped so callers only ever see
            ' WindowsApplicationException, with the original kept as the inner exception.
            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_PreInit_Error
            ' The error is written to the trace listeners before the trace block is closed and the
            ' wrapper is thrown.
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw error_generique

        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Fin de la procédure
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Copies the source exercise file into the destination folder under its destination name and
    ''' opens that copy in Excel. It then runs the shared final tasks with the source path and with
    ''' the exercise folder under the user's personal folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Classes de manipulation de fichiers et de dossiers
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        'Classe de manipulation de document Excel
        Dim oExcelFile As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            'On instancie nos classes utilitaires
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The destination folder comes from the default Paths indexer with Resources. PreTest
            ' and TestComplete use the same expression, so the opened copy and the later lookups
            ' agree on its location.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' Only one file pair is registered, so FileCopy copies just this file.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copie
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du document
            oExcelFile = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes the copy the ActiveWorkbook that InitComplete saves and Test reads.
            oExcelFile.Activate()

            'Pour le 3, on désactive le tooltip des cellules
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not (oExcelFile Is Nothing) Then

                'Pour le 4 : Pour n'avoir qu'une seules feuille Excel à l'écran
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Réalisation des tâches d'initialisation finale communes à toutes les unités d'exo
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch error_Component As WindowsApplicationException

            ' The Finally block below still runs after this rethrow and clears the local
            ' references.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch error_System As Exception

            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_Init_Error
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw error_generique

        Finally

            'Libère la mémoire utilisée par nos ojets
            oExcelFile = Nothing
            ' Only the local references are cleared; the workbook stays open in Excel for the
            ' later phases.
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Fin de la procédure
        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Saves whichever workbook is active, normally the copy opened by Init. The count check avoids
    ''' touching ActiveWorkbook when no workbook is open, and in that case nothing is saved.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Pour la version FR du poste, sauvegarde du document à l'ouverture de l'unité
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch error_Component As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch error_System As Exception

            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_InitComplete_Error
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw error_generique

        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Fin de la procédure
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Tests"

    ''' <summary>
    ''' Runs the structural checks in a fixed order and returns the first state that is not Ok, so
    ''' each later check can assume the earlier ones passed. For example, the cell and comment
    ''' checks use the workbook that GetWorkBook filled in.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        'Classe de manipulation de document Excel
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try

            'Test de routine
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            ' Excel is brought to the front after the routine check and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            'Vérifie que l'application est en mode Saisie
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Récupère l'objet "Document" correspondant au classeur de travail
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook fills oWorkBook by reference from the same path Init opened. If it
            ' fails, every remaining check is skipped, since each one needs that workbook.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Test si le document est masqué
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Test si le document est actif ( visible à l'écran )
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérifie que le nombre de feuilles de calcul est correct
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Test si les noms de feuilles de calcul
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérifie que la cellule [1, B2] n'est pas vide
            Dim aoCell As System.Object(,) = New System.Object(0, 1) {}
            ' The array is one row by two columns: column 0 holds the sheet index 1 and column 1
            ' holds the address, which is the same cell Test grades later.
            aoCell(0, 0) = 1
            aoCell(0, 1) = "B2"
            oReadyState = My.Component.PreTest.IsValidCell(Me.Resources, oWorkBook, aoCell)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérifie que les commentaires sont ajoutés
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "H24")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReadyState
            End If

        Catch error_Component As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch error_System As Exception

            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_PreTest_Error
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw error_generique

        Finally

            'Libère la mémoire utilisée par nos objets
            oWorkBook = Nothing

        End Try

        'Fin de la procédure
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function
    '-------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Grades cell B2 of the first sheet of the active workbook and writes the outcome into
        ' result. Every graded outcome, right or wrong, returns an Ok ReadyState, so the score and
        ' message carry the verdict, not the state.
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim cellA As Microsoft.Office.Interop.Excel.Range = Nothing

        ' result is replaced by a new object before any check, so the caller's previous value is
        ' discarded even if an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Takes the active workbook instead of looking it up by path; PreTest's IsWorkBookActive
        ' check is what makes this the exercise copy.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Excel sheet collections are indexed from 1, so index 1 is the first sheet, whatever its
        ' name.
        Try
            'La feuille de calcul active
            oSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'La cellule B2
            cellA = oSheet.Range("B2")

            'Vérifie que la cellule [1, B2] ne soit pas vide
            If isEmptyCell(cellA) Then
                ' The empty check runs first, which also guarantees that Value is not Nothing for
                ' the ToString calls below.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If
            'Vérifie qu'une formule soit présente
            If Not (Convert.ToBoolean(cellA.HasFormula)) Then
                ' HasFormula comes back from interop as an Object and is converted to Boolean. A
                ' constant typed into B2 ends here.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Vérifie que la fonction utilisée est correcte
            If Not (Left(cellA.Formula.ToString, (Me.Resources.GetStringValue("Var_AverageName")).Length + 1) = "=" & Me.Resources.GetStringValue("Var_AverageName")) And _
               Not (Left(cellA.Formula.ToString, (Me.Resources.GetStringValue("Var_AverageName")).Length + 2) = "=+" & Me.Resources.GetStringValue("Var_AverageName")) Then
                ' The formula must start with "=" followed by the function name from the
                ' resources, or with "=+" followed by that name. With a name of 7 characters, the
                ' first 8 characters are compared with "=" plus the name and the first 9 with "=+"
                ' plus the name. Whatever follows the name is not checked here.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            If IsNumeric(cellA.Value.ToString) Then
                ' The value is formatted with two decimals and no grouping before it is compared
                ' with the known wrong result. For example, 12.345 becomes 12.35 and 1234.5
                ' becomes 1234.50, and the decimal separator comes from the current culture.
                If Format(cellA.Value, "###0.00") = Me.Resources.GetStringValue("Var_AverageValueIncorrect") Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
                End If
            Else
                ' A value that is not numeric, such as text returned by the formula, gets the same
                ' message as a wrong numeric result below.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Vérifie que la valeur calculée est correcte
            If cellA.Value.ToString <> Me.Resources.GetStringValue("Var_AverageValueCorrect") Then
                ' This comparison uses the unformatted value text, so it must match the resource
                ' string exactly, including every decimal place the cell holds.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Reached only when every check above passed; the full score goes with the resources'
            ' well-done message.
            result.Score = 100
            'réponse correcte
            result.Message = Me.Resources.HtmlWellDone

        Catch error_Component As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch error_System As Exception

            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_Test_Error
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw error_generique

        Finally

            ' Releases the local references only; the workbook stays open for TestComplete.
            oWorkBook = Nothing
            oSheet = Nothing
            cellA = Nothing

        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        'Fin de la procédure
        Return (New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))

    End Function
    ''' <summary>
    ''' Runs the closing steps in order: common checks, the edit-mode check, saving and closing the
    ''' working file, closing other files, restoring the user settings saved by PreInit, and finally
    ''' closing every file still open in the working and template folders. It returns the first
    ''' state that is not Ok, and no later step runs, so an early return leaves the user settings
    ''' unrestored.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'Teste si la sauvegarde de vérification se passe correctement
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common check returns None rather than another failure, the files in the
                ' working and template folders are force-closed first. The original None state is
                ' still returned, unless that cleanup fails, in which case the cleanup's state is
                ' returned instead.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les fichiers JalralorFolders laissés ouverts par la saisie.
                    Dim forceCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If forceCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return forceCloseReadyState
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Vérifie que l'application est en mode Saisie
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Sauvegarde,ferme le document de travail et choisit de rester dans l'unité.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture du deuxième fichier
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The result of CloseWorkingFile is not inspected, so at this point only
            ' CloseOtherFiles can stop the phase.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

            'Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Ferme tous les fichiers JalralorFolders laissés ouverts par la saisie.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This last cleanup runs after the user settings have been restored, so a failure here
            ' no longer prevents the restore.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch error_Component As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch error_System As Exception

            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_TestComplete_Error
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw error_generique

        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        'Fin de la procédure
        Return MyBase.TestComplete()

    End Function

    'Ajout du 31/03/2008
    ''' <summary>
    ''' Test si une cellule est vide
    ''' </summary>
    ''' <param name="oCell">Cellule a tester</param>
    ''' <returns>True si la cellule est vide</returns>
    ''' <remarks></remarks>
    Private Function isEmptyCell(ByVal oCell As Microsoft.Office.Interop.Excel.Range) As Boolean

        ' Treats a cell as empty when its Value is Nothing, when its value text is empty, or when
        ' its formula text is empty. The checks run in that order so Value is known not to be
        ' Nothing before ToString is called on it.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isEmptyCell")

        Try

            'Si la cellule est vide, on quitte aussi
            If oCell.Value Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmptyCell", "True")
                Return True
            End If

            If oCell.Value.ToString() = "" Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmptyCell", "True")
                Return True
            End If

            ' Reached only with a non-empty value; the cell is still reported as empty if its
            ' Formula text is empty.
            If oCell.Formula.ToString = "" Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmptyCell", "True")
                Return True
            End If

        Catch error_Component As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmptyCell")
            Throw
        Catch error_System As Exception

            ' The wrapper thrown here is a WindowsApplicationException, so Test rethrows it
            ' unchanged and the failure surfaces with this number instead of Test's.
            Dim error_generique As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isEmptyCell du point : " & Me.GetType().ToString(), error_System)
            error_generique.ErrorNumber = enuExceptionNumber.AU4x4503_isEmptyCell_Error
            Trace.TraceError("Error : " & error_generique.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmptyCell")
            Throw error_generique

        End Try
        ' All three tests passed, so the cell has both a non-empty value and a non-empty formula
        ' text.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isEmptyCell", "False")
        Return False

    End Function

#End Region

#End Region

End Class
#End Region
