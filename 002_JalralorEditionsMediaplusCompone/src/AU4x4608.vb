Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports EnuReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState

''' <summary>
''' Assigned unit for one spreadsheet exercise. PreInit, Init and InitComplete prepare the
''' working file, and PreTest, Test and TestComplete check it and tear it down. Every method
''' pairs DebutTrace with a FinTrace on each return and throw. Any exception that is not a
''' WindowsApplicationException is wrapped with that method's own code from enuExceptionNumber.
''' </summary>
Friend Class AU4x4608
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set in PreInit only after the application check passes, and handed to RestoreParamUser
    ''' in TestComplete. It stays Nothing if PreInit returned early or failed before
    ''' SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

#Region "Declaration des contantes erreurs"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Déclare les constantes d'erreurs de cette classe
    ''' </summary>
    ''' <remarks>
    '''   Les codes erreur doivent être compris entre 2005 000 et 2005 999
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One code per phase method plus isEmpty, set only on the wrapping exception in that
        ''' method's catch. An exception that is already a WindowsApplicationException keeps its
        ''' own code.
        ''' </summary>
        AU4x4608_PreInit_Error = 2005475
        AU4x4608_Init_Error = 2005476
        AU4x4608_InitComplete_Error = 2005477
        AU4x4608_PreTest_Error = 2005478
        AU4x4608_Test_Error = 2005479
        AU4x4608_TestComplete_Error = 2005480
        AU4x4608_isEmpty_Error = 2005481
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides the base Paths only when the object is used as AU4x4608; calls made
    ''' through a base-class reference still get the base property.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds another Paths type; Nothing
            ' passes through as Nothing.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "PreInit"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Appelée avant la phase d'initialisation pour permettre de configurer 
    '''   les composants nécessaires aux manipulations
    '''   (ex: Activer la trace, mettre en place les événements, ...)
    ''' </summary>
    ''' <remarks>
    '''   Code pattern de l'effectation
    '''   Instanciation de tous les composants nécessaires à la réalisation
    '''   de l'unité affectée. L'instanciation doit reconstituer ce que
    '''   l'utilite à placer en mode maquette
    '''   Code pattern des composants
    '''   Configuration ou instanciation du composant
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '##############################################################
        '\\ Code à ne pas modifier
        '\\ Gestion de la trace
        '\\ Active les écritures dans la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        '##############################################################

        Try

            '\\ Validation de l'application
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned as is, skipping CommonTasks, the saving of user
            ' settings and MyBase.PreInit.
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                '##############################################################
                Return oReadyState
            End If

            '\\ Préparation de l'environnement
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '\\ sauvegarde des paramètres utilisateurs
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

            '##############################################################
            '\\ Code à ne pas modifier
        Catch oBaseException As WindowsApplicationException

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Throw without an argument rethrows the same exception with its stack trace and
            ' error number unchanged.
            Throw

        Catch ex As Exception

            '\\ Le code de l'erreur doit être renseigné dans l'enum de la classe
            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' The original exception is kept as the inner exception of the wrapper, which
            ' carries AU4x4608_PreInit_Error.
            Throw oWDBaseException

        End Try

        '\\ Gestion de la trace
        '\\ Désactive les écritures dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        '##############################################################

        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Appelée afin d'initialiser l'esprit de la stratégie
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileInfosItem As FileInfos
        Dim oFolderInfosItem As FolderInfos
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        '##############################################################
        '\\ Code à ne pas modifier
        '\\ Gestion de la trace
        '\\ Active les écritures dans la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        '##############################################################

        Try

            '\\ Création d'instance des objets type structure
            oFolderInfosItem = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfosItem.SourceFolder = Paths.SourceFilePath
            ' This folder, combined with File_DestinationName_1, must be the same file that
            ' PreTest later searches for through Paths(Resources).
            oFolderInfosItem.DestinationFolder = Paths(Resources)

            '\\ Création de l'objet fichier
            oFileInfosItem = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            '\\ Ajout du nouvel objet FileInfo à la collection
            oFolderInfosItem.FileInfosList.Add(oFileInfosItem)

            '\\ Copie du fichier
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosItem)

            '\\Ouverture du fichier
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open( _
                                                                            System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfosItem.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                                                                            Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, _
                                                                            Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)

            '\\Affiche le Workbook en cours 
            oWb.Activate()

            ' DisplayCommentIndicator belongs to the Excel application, not to the workbook,
            ' so it applies to every open workbook until changed.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Maximization de la fenetre du fichier
            If Not oWb Is Nothing Then
                ' ActiveWindow is the exercise workbook's window only because oWb.Activate()
                ' ran first. Moving this above the Activate call could maximize another
                ' window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '\\ Tâches d'initialisation communes
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

            '##############################################################
            '\\ Code à ne pas modifier
        Catch oBaseException As WindowsApplicationException

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            '\\ Le code de l'erreur doit être renseigné dans l'enum de la classe
            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oWDBaseException

        Finally

            '\\ Libère les variables

            oWb = Nothing
            ' The Finally clears only the local references; the workbook stays open in Excel
            ' for the learner.
            oFileInfosItem = Nothing
            oFolderInfosItem = Nothing

        End Try

        '\\ Gestion de la trace
        '\\ Désactive les écritures dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        '##############################################################

        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Appelée afin de permettre à la stratégie de finaliser son état initial.
    '''   Ici le fichier peut-être ouvert et disponible
    ''' </summary>
    ''' <remarks>
    '''   Suite aux différents appels des initialisations des stratégies, ici
    '''   il est possible de savoir si toutes les applications sont bien disponibles
    '''   et gérer ce qui peut poser des problèmes depuis son initialisation
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '##############################################################
        '\\ Code à ne pas modifier
        '\\ Gestion de la trace
        '\\ Active les écritures dans la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        '##############################################################

        Try

            ' Saves whichever workbook is active, which after Init is the exercise file. The
            ' Count guard skips the save when no workbook is open and ActiveWorkbook would be
            ' Nothing.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                '\\ On sauvegarde si le cas
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            '##############################################################
            '\\ Code à ne pas modifier
        Catch oBaseException As WindowsApplicationException

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            '\\ Le code de l'erreur doit être renseigné dans l'enum de la classe
            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oWDBaseException

        End Try

        '\\ Gestion de la trace
        '\\ Désactive les écritures dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        '##############################################################

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Appelée avant la phase de test pour permettre de valider les conditions
    '''   d'exécution des tests (compte par exemple)
    ''' </summary>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        '##############################################################
        '\\ Code à ne pas modifier
        '\\ Gestion de la trace
        '\\ Active les écritures dans la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        '##############################################################

        Try

            '\\ Tâches avant initialisation communes
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its non-Ok state at once, skipping the later checks and
            ' MyBase.PreTest. The order matters because IsWorkBookActive, IsSheetNumberOK,
            ' IsSheetsNameOK, IsValidCell and IsCommentOK all take the oWb that was passed to
            ' GetWorkBook.
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            '\\ Activation du module
            My.Component.ApplicationManager.Activate()

            '\\ Est-on en mode Sélection de texte
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            '\\ Recherche si le fichier est déjà ouvert. Retourne un Document si le cas.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWb, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' This path must stay identical to the one Init opened: Paths(Resources) combined
            ' with File_DestinationName_1.
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            '\\ Si le fichier est caché
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            '\\ Le fichier actif est le bon
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWb)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If


            '\\ Gestion du nombre de feuille
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWb)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            '\\ Validation du nom des feuilles
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWb, 0)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            '\\ Vérifie si les cellules sont présentes
            Dim oTabCell(,) As Object
            ' New Object(1, 1) gives upper bounds, not sizes: two rows of two values, each row
            ' pairing 1 with an address. Adding a range means raising the first bound. The
            ' addresses cover H5, I5 and H6:I11, which Test reads.
            oTabCell = New Object(1, 1) {{1, "H5:I5"}, {1, "H6:I11"}}
            oReadyState = My.Component.PreTest.IsValidCell(Resources, oWb, oTabCell)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWb, 1, "K79")
            If oReadyState.ReadyState <> EnuReadyState.Ok Then
                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                '##############################################################
                Return oReadyState
            End If
            '##############################################################
            '\\ Code à ne pas modifier
        Catch oBaseException As WindowsApplicationException

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            '\\ Le code de l'erreur doit être renseigné dans l'enum de la classe
            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oWDBaseException

        Finally

            oWb = Nothing

        End Try

        '\\ Gestion de la trace
        '\\ Désactive les écritures dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        '##############################################################

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' --------------------------------------------------------------------------
    ''' <summary>
    '''   Contrôle du document
    '''   Mettre ici le code de validation de l'exercice
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Test reads the active workbook, not the one PreTest located. It relies on PreTest
        ' having confirmed that the exercise file is the active workbook.
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Tableau dans lequel doivent etre rangées les cellules 1 a 6 de la réponse modele
        Dim oText1(12) As String
        ' These 13-slot arrays (upper bound 12) are replaced inside the Try by 12-element
        ' arrays, indexes 0 to 11, which the loop reaches as i - 1.
        Dim oText2(12) As String
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim ocell2 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim ocell1 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim ocell3 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim ocell4 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oCommentcell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim i As Integer

        '\\ Résultat
        '\\ Note sur 100
        '\\ Message html
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'Récupère le Workbook correspondant à la solution
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' This line and the one above run before DebutTrace and outside the Try. A failure
        ' here, such as no active workbook, propagates without being wrapped with
        ' AU4x4608_Test_Error. Sheets(1) is the first sheet, since the index is 1-based.
        oSheet = CType(oWb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet) 'Feuille a tester

        '##############################################################
        '\\ Code à ne pas modifier
        '\\ Gestion de la trace
        '\\ Active les écritures dans la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '##############################################################

        Try

            ocell1 = oSheet.Range("H5")    'Commentaire (On utilise la source d'un lien hypertexte)
            ocell2 = oSheet.Range("J5")    'Colonnes insérés 
            ocell3 = oSheet.Range("I5")    'Colonnes cachés
            ocell4 = oSheet.Range("H6:I11")    'Plage de cellule ou saisi les réponses

            'Affectation de la réponse modele dans un tableau OText1
            oText1 = New String(11) {Resources.GetStringValue("Var_Cell1_1"), Resources.GetStringValue("Var_Cell1_2"), Resources.GetStringValue("Var_Cell2_1"), Resources.GetStringValue("Var_Cell2_2"), Resources.GetStringValue("Var_Cell3_1"), Resources.GetStringValue("Var_Cell3_2"), Resources.GetStringValue("Var_Cell4_1"), Resources.GetStringValue("Var_Cell4_2"), Resources.GetStringValue("Var_Cell5_1"), Resources.GetStringValue("Var_Cell5_2"), Resources.GetStringValue("Var_Cell6_1"), Resources.GetStringValue("Var_Cell6_2")}

            oText2 = New String(11) {Resources.GetStringValue("Var_Cell1_2"), Resources.GetStringValue("Var_Cell1_1"), Resources.GetStringValue("Var_Cell2_2"), Resources.GetStringValue("Var_Cell2_1"), Resources.GetStringValue("Var_Cell3_2"), Resources.GetStringValue("Var_Cell3_1"), Resources.GetStringValue("Var_Cell4_2"), Resources.GetStringValue("Var_Cell4_1"), Resources.GetStringValue("Var_Cell5_2"), Resources.GetStringValue("Var_Cell5_1"), Resources.GetStringValue("Var_Cell6_2"), Resources.GetStringValue("Var_Cell6_1")}

            '\\ /////////////////////////////////////////////////////
            '\\ Contrôle de la réponse C
            '\\ /////////////////////////////////////////////////////
            If isEmpty(ocell1) Then
                ' The checks run in a fixed order and the first failure wins. H5 empty gives
                ' A, and I5 empty or the wrong names gives C. Anything in J5 gives B, then the
                ' grid gives E for a blank cell or D for a wrong one. Every failure sets score
                ' 0 and still returns Ok, so a wrong answer is reported through result, not
                ' through the ready state.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Each early return calls FinTrace itself because it skips the FinTrace after
                ' End Try; the Finally block still runs.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            If isEmpty(ocell3) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' H5 and I5 are joined, lower-cased and compared with the two column names in
            ' either order. With names N1 and N2, H5 = N1 with I5 = N2 passes, and so does H5
            ' = N2 with I5 = N1, in any letter case. The isEmpty checks above must stay before
            ' this line, because they guarantee that neither Value is Nothing before ToString
            ' is called. A numeric cell is compared through the text of its Value.
            If Not (ocell1.Value.ToString.ToLower & ocell3.Value.ToString.ToLower = String.Concat(Resources.GetStringValue("Var_ColumnTown").ToLower, Resources.GetStringValue("Var_ColumnTotal").ToLower)) And Not (ocell1.Value.ToString.ToLower & ocell3.Value.ToString.ToLower = String.Concat(Resources.GetStringValue("Var_ColumnTotal").ToLower, Resources.GetStringValue("Var_ColumnTown").ToLower)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            '\\////////////////////////////////////////////////
            '\\ Contrôle de la réponse B
            '\\ /////////////////////////////////////////////////////
            If Not isEmpty(ocell2) Then
                ' isEmpty treats a cell holding only spaces as filled, so a space typed in J5
                ' also fails here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            '\\////////////////////////////////////////////////
            '\\ Contrôle de la réponse D 
            '\\////////////////////////////////////////////////
            'Retient le modele de la premiere cellule pour toute la plage
            Dim oExpected() As String = oText1
            oCommentcell = ocell4.Cells(1)
            If oCommentcell.Text.ToString <> oText1(0) Then oExpected = oText2

            For i = 1 To 12 'Parcourt la plage de réponse 
                ' Cells(i) with a single index walks the range row by row. For H6:I11, i = 1
                ' is H6, 2 is I6, 3 is H7 and 12 is I11. Even array indexes (0, 2, ...)
                ' therefore belong to column H and odd ones to column I. The bound 12 must
                ' stay equal to the 6 × 2 cells of the range and to the length of oText1 and
                ' oText2.
                oCommentcell = ocell4.Cells(i)

                'Si la cellule n'est pas egale au modele retenu pour toute la plage
                If (oCommentcell.Text.ToString <> oExpected(i - 1)) Then

                    If oCommentcell.Text.ToString = "" Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_E")
                        '\\ Gestion de la trace
                        '\\ Désactive les écritures dans la trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")
                        '\\ Gestion de la trace
                        '\\ Désactive les écritures dans la trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
                    End If

                End If
            Next

            ' Reached only when H5 and I5, J5 and all 12 grid cells have passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oBaseException As WindowsApplicationException

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            '\\ Le code de l'erreur doit être renseigné dans l'enum de la classe
            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)

            '\\ Gestion de la trace
            '\\ Désactive les écritures dans la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oWDBaseException

        Finally

            '\\Libere la memoire du workbook

            oWb = Nothing
            ' Setting these to Nothing drops the local references only; it does not close the
            ' workbook or release the COM objects at once.
            oSheet = Nothing

            ocell1 = Nothing
            ocell3 = Nothing
            ocell2 = Nothing
            ocell4 = Nothing

            oCommentcell = Nothing

        End Try

        '\\ Gestion de la trace
        '\\ Désactive les écritures dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        '##############################################################

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Appelée afin de faire les ajustements de fin de stratégie
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '##############################################################
        '\\ Code à ne pas modifier
        '\\ Gestion de la trace
        '\\ Active les écritures dans la trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        '##############################################################

        Try

            '\\ Tâches avant fermeture
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> EnuReadyState.Ok Then

                ' OkToActivate still takes the non-Ok path. The files in the Jalralor folders
                ' are closed, then OkToActivate itself is returned, so CloseWorkingFile,
                ' CloseOtherFiles and RestoreParamUser do not run. If the closing fails, its
                ' state is returned instead.
                If oReadyState.ReadyState = EnuReadyState.None Then
                    '\\ Fermeture des fichiers non fermés par la procédure
                    '\\ CloseAllFilesInJalralorFolders
                    Dim oCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseReadyState.ReadyState <> EnuReadyState.Ok Then
                        '##############################################################
                        '\\ Code à ne pas modifier
                        '\\ Gestion de la trace
                        '\\ Désactive les écritures dans la trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        '##############################################################
                        Return oCloseReadyState
                    End If
                End If

                '##############################################################
                '\\ Code à ne pas modifier
                '\\ Gestion de la trace
                '\\ Désactive les écritures dans la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                '##############################################################
                Return oReadyState

            Else
                '\\ On est en mode sélection
                oReadyState = My.Component.PreTest.IsInEditMode(Resources)
                ' Checked again here because the learner may still be editing when the test
                ' ends; a non-Ok state returns before anything is closed.
                If oReadyState.ReadyState <> EnuReadyState.Ok Then
                    '##############################################################
                    '\\ Code à ne pas modifier
                    '\\ Gestion de la trace
                    '\\ Désactive les écritures dans la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    '##############################################################
                    Return oReadyState
                End If

                '\\ Ferme le fichier de travail
                '\\ On passe le fait que le classeur doit être fermé sans enregistrement
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                '\\ Ferme les autres fichiers ouverts ( ex : Excel )
                oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' A non-Ok result here returns before RestoreParamUser, so the user settings
                ' saved in PreInit are not restored on this path.
                If Not (oReadyState.ReadyState = EnuReadyState.Ok) Then
                    '##############################################################
                    '\\ Code à ne pas modifier
                    '\\ Gestion de la trace
                    '\\ Désactive les écritures dans la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    '##############################################################
                    Return oReadyState
                End If

                '\\ restauration des paramètres utilisateurs
                My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, Me.pioUserParameters)

                ' Runs after RestoreParamUser, so a non-Ok state here is returned with the
                ' user settings already restored.
                oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                '\\ Fermeture des fichiers non fermés par la procédure
                '\\ CloseAllFilesInJalralorFolders
                If oReadyState.ReadyState <> EnuReadyState.Ok Then
                    '##############################################################
                    '\\ Code à ne pas modifier
                    '\\ Gestion de la trace
                    '\\ Désactive les écritures dans la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    '##############################################################
                    Return oReadyState
                End If
            End If

            '##############################################################
            '\\ Code à ne pas modifier
        Catch oBaseException As WindowsApplicationException

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            '\\ Le code de l'erreur doit être renseigné dans l'enum de la classe
            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)

            '\\ Gestion de la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oWDBaseException

        End Try

        '\\ Gestion de la trace
        '\\ Désactive les écritures dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        '##############################################################

        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Function non Standard"


    ''' --------------------------------------------------------------------------
    ''' <summary>
    '''   Test si une cellule ne contient rien
    ''' </summary>
    ''' <param name="oCell"></param>
    ''' <remarks>
    ''' </remarks>
    ''' --------------------------------------------------------------------------
    Private Function isEmpty(ByVal oCell As Microsoft.Office.Interop.Excel.Range) As Boolean

        '##############################################################
        '\\ Code à ne pas modifier
        TraceHelp.DebutTrace(Me.GetType.ToString, "isEmpty")
        '##############################################################

        Try

            ' Value is Nothing for a cell never filled and "" for a cell holding an empty
            ' string, and both count as empty. A cell holding only spaces does not. Use this
            ' only on a single cell. For a multi-cell range Value is a 2-D array, which is
            ' never Nothing and whose ToString is not "", so the result would always be False.
            If oCell.Value Is Nothing Then
                '##############################################################
                '\\ Code à ne pas modifier
                TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty", "True")
                '##############################################################
                Return True
            ElseIf oCell.Value.ToString = "" Then
                '##############################################################
                '\\ Code à ne pas modifier
                TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty", "True")
                '##############################################################
                Return True
            End If

        Catch oBaseException As WindowsApplicationException

            '##############################################################
            '\\ Code à ne pas modifier
            TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty")
            ' A WindowsApplicationException passes through with its own error number; only
            ' other exceptions are wrapped with AU4x4608_isEmpty_Error. Test rethrows
            ' WindowsApplicationException unchanged, so a failure here reaches the caller with
            ' the isEmpty code, not the Test code.
            Throw
            '##############################################################

        Catch ex As Exception


            Dim oWDBaseException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isEmpty de la classe : " + Me.GetType.ToString(), ex)
            '##############################################################
            '\\ Code à ne pas modifier
            oWDBaseException.ErrorNumber = enuExceptionNumber.AU4x4608_isEmpty_Error
            System.Diagnostics.Trace.TraceError("Error : " + oWDBaseException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty")
            Throw oWDBaseException
            '##############################################################

        End Try


        '##############################################################
        '\\ Code à ne pas modifier
        TraceHelp.FinTrace(Me.GetType.ToString, "isEmpty", "False")
        '##############################################################

        Return False

    End Function


#End Region


End Class
