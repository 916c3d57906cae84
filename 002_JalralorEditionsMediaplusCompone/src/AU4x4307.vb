#Region " Imports "

Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports MaPl = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports MaPlIt = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports MsExcel = Microsoft.Office.Interop.Excel

#End Region

Friend Class AU4x4307
    Inherits MaPl.V1.AssignedUnit.Manager

#Region " Enums "

    ''' <summary>
    ''' Each phase has its own number, so a traced error shows which phase failed. Values run
    ''' consecutively, and other classes may own nearby ranges.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4307_PreInit_Error = 2005147
        AU4x4307_Init_Error = 2005148
        AU4x4307_InitComplete_Error = 2005149
        AU4x4307_PreTest_Error = 2005150
        AU4x4307_Test_Error = 2005151
        AU4x4307_TestComplete_Error = 2005152
        AU4x4307_FindArea_Error = 2005153
    End Enum

#End Region

#Region " Variables "

    ''' <summary>
    ''' Filled in PreInit and read back in TestComplete by RestoreParamUser. If PreInit returned
    ''' before saving, it is still Nothing at restore time.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters 'Sauvegarde des paramètres généraux de l'application

#End Region

#Region " Propriétés "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Récupère l'identifiant unique de la classe.
    ''' </summary>
    ''' <value>L'identifiant unique de la classe en lecture seule.</value>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get

    End Property

    ''' <summary>
    ''' This shadows the base Paths by name and casts pioPaths on each read. CType throws if
    ''' pioPaths holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " Phases d'exécution de l'unité assignée, initialisée  "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette fonction est appelée avant l'initialisation de l'unité assignée.
    ''' Il faut ici être capable de vérifier que nous sommes dans un contexte viable.
    ''' </summary>
    ''' <returns>True si on peut appeler la fonction d'initialisation.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As MaPl.AssignedUnit.ReadyState
        'Trace : Debut fonction PreInit
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The context is validated before CommonTasks and SaveParamUser run. When the
        ' application is not valid, nothing has been changed and the settings are not saved.
        Try
            Dim lResult As MaPl.AssignedUnit.ReadyState 'Resultat retourné par les fonctions

            'Vérification de la validité du contexte
            lResult = My.Component.PreInit.IsValidApplication(Me.Resources)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreInit
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lResult
            End If

            'Opérations diverses communes à plusieurs unités assignées
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegarde des paramètres de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch lException As WindowsApplicationException
            'Trace : Fin fonction PreInit
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException has already been built, numbered and traced
            ' further down, so it is rethrown as is rather than wrapped a second time.
            Throw

        Catch lException As Exception

            'Création de l'exception
            Dim lobjNewException As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de " & _
                   "pré - initialisation de la classe : " & _
                   Me.GetType.ToString, lException)

            ' Number set before tracing, so the traced text carries it.
            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_PreInit_Error

            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction PreInit
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw lobjNewException

        End Try

        'Trace : Fin fonction PreInit
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' MyBase.PreInit only runs when every local step succeeded; any early return skips it.
        Return MyBase.PreInit()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette fonction est appelée pour initialiser l'unité assignée.
    ''' </summary>
    ''' <returns>True si tout c'est bien passé, la suite du traitement peut continuer.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As MaPl.AssignedUnit.ReadyState
        'Trace : Debut fonction Init
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Déclaration des variables 
        Dim loWorkBook As MsExcel.Workbook = Nothing
        Dim loFileInfos As MaPl.Component.FileInfos
        Dim loFolderInfos As MaPl.Component.FolderInfos
        Try

            'Instanciation de la collection des fichiers à copier.
            loFolderInfos = New MaPl.Component.FolderInfos

            loFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The same Paths.Item(Me.Resources) folder is used by PreTest to find the file and
            ' by TestComplete to close it. All three must keep pointing at the same place.
            loFolderInfos.DestinationFolder = Me.Paths.Item(Me.Resources)

            'Instanciation des informations du fichier à copier.
            loFileInfos = New MaPl.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                              Me.Resources.GetStringValue("File_DestinationName_1"))
            'Ajout de ces informations dans la collection des fichiers à copier
            loFolderInfos.FileInfosList.Add(loFileInfos)

            'Copie des fichiers du dossier Source dans le dossier de Destination
            MaPl.Component.FileSystem.FileCopy(loFolderInfos)

            'Ouverture du Classeur (médiaplus)
            loWorkBook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(loFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes ActiveWindow below refer to this workbook's window.
            loWorkBook.Activate()

            'Masquage des commentaires.
            ApplicationManager.Application.DisplayCommentIndicator = MsExcel.XlCommentDisplayMode.xlNoIndicator

            If loWorkBook IsNot Nothing Then
                'Maximisation de la fenêtre de l'utilisateur.
                ApplicationManager.Application.ActiveWindow.WindowState = MsExcel.XlWindowState.xlMaximized
            End If

            'Opérations diverses communes à plusieurs unités assignées
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch Exception As WindowsApplicationException
            'Trace : Fin fonction Init
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch Exception As Exception

            'Création de l'exception
            Dim lobjNewException As New WindowsApplicationException("Une erreur est survenue " & _
                                       "durant la phase d'initialisation de la classe : " & _
                                       Me.GetType.ToString, Exception)

            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_Init_Error

            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction Init
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw lobjNewException
        Finally
            ' Clearing these only drops the local references; the workbook stays open for the
            ' learner.
            loWorkBook = Nothing
            loFileInfos = Nothing
            loFolderInfos = Nothing
        End Try

        'Trace : Fin fonction Init
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette fonction est appelée pour terminer l'initialisation de l'unité assignée.
    ''' </summary>
    ''' <returns>True si tout c'est bien passé, la suite du traitement peut continuer.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As MaPl.AssignedUnit.ReadyState
        'Trace : Debut fonction InitComplete
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Save is only attempted when a workbook is open. With none, ActiveWorkbook would
            ' be Nothing.
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch lException As WindowsApplicationException

            'Trace : Fin fonction InitComplete
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch lException As Exception

            'Création de l'exception
            Dim lobjNewException As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                    "d'initialisation de la classe : " & Me.GetType.ToString, lException)

            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction InitComplete
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw lobjNewException

        End Try

        'Trace : Fin fonction InitComplete
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region


#Region " Phases d'exécution de l'unité assignée, testée "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette fonction est appelée pour pré-tester l'unité assignée.
    ''' </summary>
    ''' <returns>True si on peut appeler la fonction de tests.</returns>
    ''' -----------------------------------------------------------------------------

    Public Overrides Function PreTest() As MaPl.AssignedUnit.ReadyState
        'Trace : Debut fonction PreTest
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Déclaration des variables 

        Dim loWorkBook As MsExcel.Workbook = Nothing

        ' Each check returns its non-True state at once, so the order matters. The application
        ' is activated before the edit-mode check, and the workbook is fetched before the
        ' checks that receive loWorkBook.
        Try

            'Lance les opérations communes du pré-test
            Dim lResult As MaPl.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Redonne de l'activation à l'utilisateur (si l'application était en mode Suspendue)
            ApplicationManager.Activate()

            'On vérifie que l'utilisateur n'effectue pas une saisie courante au risque de 
            'perdre des informations importantes
            lResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Récupère et vérifie l'objet fichier de travail
            lResult = My.Component.PreTest.GetWorkBook(Me.Resources, loWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' If the working file cannot be obtained, the sheet and comment checks never run.
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Assure que le classeur Médiaplus est caché.
            lResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Vérifie et assure que le classeur est actif
            lResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, loWorkBook)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Vérifie que le classeur contient le bon nombre de feuilles
            lResult = My.Component.PreTest.IsSheetNumberOK(Me.Resources, loWorkBook)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Vérifie que le nom de la feuille active est correct
            lResult = My.Component.PreTest.IsSheetsNameOK(Me.Resources, loWorkBook, 0)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

            'Appel d'une fonction regroupant les opérations communes de test des commentaires
            lResult = My.Component.PreTest.IsCommentOK(Me.Resources, loWorkBook, 1, "N22")

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction PreTest
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lResult
            End If

        Catch Exception As WindowsApplicationException
            'Trace : Fin fonction PreTest
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch Exception As Exception

            'Création de l'exception
            Dim lobjNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test " & _
                "de la classe : " & Me.GetType.ToString, Exception)

            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_PreTest_Error

            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction PreTest
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw lobjNewException

        Finally
            'Libère la mémoire
            loWorkBook = Nothing
        End Try

        'Trace : Fin fonction PreTest
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette fonction est appelée pour tester l'unité assignée.
    ''' </summary>
    ''' <param name="Result">Le résultat du test de l'unité assignée.</param>
    ''' <returns>True si tout c'est bien passé, la suite du traitement peut continuer.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As MaPlIt.AssignedUnit.Result) As MaPl.AssignedUnit.ReadyState
        'Trace : Debut fonction Test
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Déclare les variables dédiées au test 
        Dim loWorkBook As MsExcel.Workbook = Nothing
        Dim loWorksheet As MsExcel.Worksheet = Nothing
        Dim LoRange As MsExcel.Range = Nothing

        ' Initialise les variables
        loWorksheet = Nothing
        LoRange = Nothing
        ' result is set before any check, so the caller gets a fresh Result object even when
        ' an exception leaves the Try.
        result = New MaPlIt.AssignedUnit.Result
        ' This is read before the Try, so a failure here is not wrapped with
        ' AU4x4307_Test_Error. It relies on PreTest having made the working file the active
        ' workbook. If no workbook is open, loWorkBook is Nothing and the Sheets call below
        ' fails inside the Try.
        loWorkBook = ApplicationManager.Application.ActiveWorkbook

        Try

            'voir la feuille un
            loWorksheet = loWorkBook.Sheets(1)

            'On vérifie que le classeur contient le nom de zone (Area)
            If Not (FindArea(loWorkBook)) Then
                ' Each failed check scores 0 and still returns True. True means the test phase
                ' ran, not that the answer was right. The checks run in a fixed order, so only
                ' the first failing message (A to G) is shown.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test l'adresse de la zone nommée
            If loWorkBook.Names.Item(Me.Resources.GetStringValue("Var_AreaName")).RefersTo.ToString <> Me.Resources.GetStringValue("Var_AreaAddress") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test la cellule C19 (si elle contient une formule)
            LoRange = loWorksheet.Range("C19")
            ' HasFormula returns an Object. For a single cell it is a Boolean, which is why
            ' comparing with False works here.
            If LoRange.HasFormula.Equals(False) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie si la cellule C19 contient la bonne formule
            Dim chainetest As String = LoRange.Formula.ToString.ToLower
            ' Both sides are lowercased, so the name may be typed in any case in the cell.
            If chainetest.IndexOf(Me.Resources.GetStringValue("Var_AreaName").ToLower) = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' chainetest was lowercased, but this resource value is not. The function name
            ' stored in Var_FunctionC19 must therefore be lowercase, or it is never found and
            ' every answer stops here.
            If chainetest.IndexOf(Me.Resources.GetStringValue("Var_FunctionC19")) = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This needs the exact text function, "(", name, ")" with nothing in between. With
            ' function "f" and name "zone", "=f(zone)" passes, while "=f( zone )" or
            ' "=f(zone;1)" fails. The checks at 448 and 456 run first, so this message only
            ' appears when both parts are present but not joined this way.
            If chainetest.IndexOf(Me.Resources.GetStringValue("Var_FunctionC19") & "(" & Me.Resources.GetStringValue("Var_AreaName").ToLower & ")") = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' Excel formula text always starts with "=", so once the earlier checks have found
            ' the function and the name, neither can sit at position 0. In practice this test
            ' turns on the cell's displayed Text alone. Text is the formatted value shown in
            ' the cell, so a correct result displayed as "7.0" or padded by a number format
            ' does not equal "7". The operands are joined with And, not AndAlso, so all three
            ' are evaluated.
            If chainetest.IndexOf(Me.Resources.GetStringValue("Var_FunctionC19")) <> 0 And chainetest.IndexOf(Me.Resources.GetStringValue("Var_AreaName").ToLower) <> 0 And LoRange.Text.ToString <> "7" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                'Trace : Fin fonction Test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch Exception As WindowsApplicationException
            'Trace : Fin fonction Test
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch Exception As Exception

            'Création de l'exception
            Dim lobjNewException As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du " & _
                    "test de la classe : " & Me.GetType.ToString, Exception)

            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction Test
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw lobjNewException

        Finally
            'Libère la mémoire
            loWorkBook = Nothing
            loWorksheet = Nothing
            LoRange = Nothing
        End Try

        'Trace : Fin fonction Test
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Reached after a full pass with score 100. Every early failure has already returned
        ' True from inside the Try.
        Return New MaPl.AssignedUnit.ReadyState(MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette fonction est appelée pour finaliser le test de l'unité assignée.
    ''' Elle se charge aussi de fermer les différents fichiers.
    ''' </summary>
    ''' <returns>True si tout c'est bien passé, la suite du traitement peut continuer.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As MaPl.AssignedUnit.ReadyState
        'Trace : Debut fonction TestComplete
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Only an explicit False from CommonTasks closes the leftover files in the working
        ' folders. Any other non-True state returns without closing anything.
        Try
            'Opération commune au testcomplete et au pré-testcomplete
            Dim lResult As MaPl.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si le pré-test est à False, on doit :
                'fermer tous les fichiers du StudentFolder s'il en reste
                If lResult.ReadyState = MaPl.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim loResult2 As MaPl.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    'Traitement de la suite à donner au résultat
                    If loResult2.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace : Fin fonction TestComplete
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' A failure while closing replaces the original state in what the
                        ' caller sees.
                        Return loResult2
                    End If
                End If
                'Trace : Fin fonction TestComplete
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lResult
            End If

            'Vérifie que l'utilisateur n'effectue pas une saisie courante
            lResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction TestComplete
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lResult
            End If

            'Ferme le fichier de travail, sans bloquer les étapes suivantes
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme tous les classeurs s'il en reste
            lResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction TestComplete
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lResult
            End If

            'Restaure les paramètres généraux de l'application
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'fermer tous les fichiers du StudentFolder s'il en reste
            lResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            'Traitement de la suite à donner au résultat
            If lResult.ReadyState <> MaPl.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace : Fin fonction TestComplete
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lResult
            End If

        Catch lException As WindowsApplicationException

            'Trace : Fin fonction TestComplete
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch lException As Exception

            'Création de l'exception
            Dim lobjNewException As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du " & _
                    "testcomplete de la classe : " & Me.GetType.ToString, lException)

            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction TestComplete
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw lobjNewException

        End Try

        'Trace : Fin fonction TestComplete
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' MyBase.TestComplete only runs when every close step returned True.
        Return MyBase.TestComplete()
    End Function

#Region " Fonction privée "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Vérifie que le document a bien l'AREA demandée.
    ''' </summary>
    ''' <param name="oWorkbook">Instance du classeur à vérifier.</param>
    ''' <returns>True si la verification c'est bien passée.</returns>
    ''' -----------------------------------------------------------------------------
    Private Function FindArea(ByVal oWorkbook As MsExcel.Workbook) As Boolean
        'Trace : Debut fonction FindArea
        TraceHelp.DebutTrace(Me.GetType.ToString, "FindArea")

        Try
            'Cherche l'Area dans la liste des Area du classeur.
            Dim index As Integer
            ' Names is 1-based and Count is read once when the loop starts. An empty
            ' collection skips the loop and returns False. The match ignores case, so a name
            ' differing only in case counts as found.
            For index = 1 To oWorkbook.Names.Count
                ' The resource is fetched and lowercased again on each pass. Only the first
                ' matching name matters, because the function returns at once.
                If oWorkbook.Names.Item(index).Name.ToLower = Me.Resources.GetStringValue("Var_AreaName").ToLower Then
                    'Trace : Fin fonction FindArea
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindArea", "True")
                    Return True
                End If
            Next
        Catch lException As WindowsApplicationException

            'Trace : Fin fonction FindArea
            TraceHelp.FinTrace(Me.GetType.ToString, "FindArea")

            Throw

        Catch lException As Exception

            'Création de l'exception
            Dim lobjNewException As WindowsApplicationException = _
               New WindowsApplicationException("Une erreur est survenue durant la vérification" & _
               " de la fonction FindArea du point : " & _
                  Me.GetType.ToString, lException)

            lobjNewException.ErrorNumber = enuExceptionNumber.AU4x4307_FindArea_Error

            System.Diagnostics.Trace.TraceError("Error : " & lobjNewException.ToString)

            'Trace : Fin fonction FindArea
            TraceHelp.FinTrace(Me.GetType.ToString, "FindArea")

            Throw lobjNewException

        End Try

        'Trace : Fin fonction FindArea
        TraceHelp.FinTrace(Me.GetType.ToString, "FindArea", "False")

        ' Reached only when no name matched, including when the workbook has no names at all.
        Return False

    End Function

#End Region

#End Region

#End Region

End Class
