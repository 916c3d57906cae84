Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports ResourceManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

#Region "Classe"
' <summary>
' Classe permettant de gérer le point 4.3.8.
' </summary>
Friend Class AU4x4308
    Inherits V1.AssignedUnit.Manager

#Region "Enumeration"
    ''' <summary>
    ''' The numbers 2005154 to 2005161 are consecutive, one per phase or helper. The number set
    ''' on a wrapped exception tells which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Exception sur la phase de pré initialisation du point d'auto évaluation.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_PreInit_Error = 2005154
        ''' <summary>
        ''' Exception sur la phase d'initialisation du point d'auto évaluation.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_Init_Error = 2005155
        ''' <summary>
        ''' Exception sur la phase d'initialisation complète du point d'auto évaluation.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_InitComplete_Error = 2005156
        ''' <summary>
        ''' Exception sur la phase de pré-test du point d'auto évaluation.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_PreTest_Error = 2005157
        ''' <summary>
        ''' Exception sur la phase de test du point d'auto évaluation.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_Test_Error = 2005158
        ''' <summary>
        ''' Exception sur la phase de test complète du point d'auto évaluation.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_TestComplete_Error = 2005159
        ''' <summary>
        ''' Exception sur la vérification des critères.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_CriteriaValidation_Error = 2005160
        ''' <summary>
        ''' Exception sur la vérification de la liste.
        ''' </summary>
        ''' <remarks></remarks>
        AU4x4308_CorrectList_Error = 2005161
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete.
    ''' It stays Nothing if PreInit returned before SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Proprietes"
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            ' This unit always reports Guid.Empty.
            Return System.Guid.Empty
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if the base field holds something other than
            ' Component.Paths.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Fonctions/procedures"
    ' <summary>
    ' Surcharge de la methode PreInit du point de comosant.
    ' </summary>
    ' <returns>Etat de l'objet</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each exit path calls FinTrace to pair with this DebutTrace, including early returns
        ' and both Catch blocks. Any new return needs its own FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim State As AssignedUnit.ReadyState

            ' -----------------------------------
            ' Verification des prérequis
            ' -----------------------------------
            State = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returning here skips SaveParamUser, so pioUserParameters is still Nothing when
            ' TestComplete passes it to RestoreParamUser.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            ' -----------------------------------
            ' Traitement de la phase
            ' -----------------------------------
            ' -----------------------------------
            ' Actions communes aux composants office
            ' -----------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' -----------------------------------
            ' Enregistre les folders
            ' -----------------------------------
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-wrapped exceptions pass through unchanged so they keep their original
            ' number. All others are wrapped below with PreInit_Error.
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ' <summary>
    ' Methode pour l'execution de la premiere étape.
    ' </summary>
    ' <returns>ReadyState</returns>
    ' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oRessource As FolderInfos
        Dim Entree As FileInfos
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' -----------------------------------
            ' Copie du fichier source
            ' -----------------------------------
            oRessource = New FolderInfos
            ' The copy lands in the folder given by Paths(Me.Resources) under
            ' File_DestinationName_1. PreTest looks for the workbook at that same path, so
            ' both must use the same key.
            oRessource.SourceFolder = Paths.SourceFilePath
            oRessource.DestinationFolder = Paths(Me.Resources)
            Entree = New FileInfos(CType(Me.Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            oRessource.FileInfosList.Add(Entree)
            ' The copy must finish before Workbooks.Open, which opens the copied file rather
            ' than the source.
            FileSystem.FileCopy(oRessource)

            ' -----------------------------------
            ' Ouverture du fichier
            ' -----------------------------------
            oWB = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oRessource.DestinationFolder, (CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1")))))
            ' Activating first makes this workbook's window the ActiveWindow that is maximized
            ' below.
            oWB.Activate()

            ' -----------------------------------
            ' Empeche l'affichage des commentaires dans le fichier office
            ' -----------------------------------
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' -----------------------------------
            ' Affichage en mode fenetre maximisée de l'application office de maniere a ne pas genere de probleme sur les item de la barre des taches
            ' -----------------------------------
            If Not (oWB Is Nothing) Then
                ' This maximizes the application's active window, which is the opened
                ' workbook's window after Activate above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' -----------------------------------
            ' Traitement de la phase 
            ' -----------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw err
        Finally
            ' This only drops the local reference. The workbook stays open in Excel for the
            ' learner.
            oWB = Nothing
            Entree = Nothing
            oRessource = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ' <summary>
    ' Méthode permettant d'implémenter l'initialisation complète
    ' </summary>
    ' <returns>Retourne l'état du bouton</returns>
    ' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' -----------------------------------
            ' Saugarde du classeur 
            ' -----------------------------------
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count guard keeps ActiveWorkbook from being Nothing. Save writes
                ' whichever workbook is active, which is the copy opened in Init unless
                ' another one has since been activated.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ' <summary>
    ' Méthode implémentant le pre test (test lancé juste avant le test)
    ' </summary>
    ' <returns>Un enuReadyState qui indique si le bouton doit rester allumé ou si il doit s'éteindre.</returns>
    ' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim State As AssignedUnit.ReadyState
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' -----------------------------------
            ' Verification des prérequis
            ' -----------------------------------
            State = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its first non-Ok state, so the order of checks sets which
            ' problem the learner is told about first.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Rend l'application visible et l'affiche au premier plan.
            ' -----------------------------------
            My.Component.ApplicationManager.Activate()

            ' -----------------------------------
            ' Verification des prérequis
            ' -----------------------------------
            State = My.Component.PreTest.IsInEditMode(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Verification de l'existence du classeur 
            ' -----------------------------------
            State = My.Component.PreTest.GetWorkBook(Resources, oWB, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), (CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1")))))
            ' The checks below all take oWB, so the workbook lookup has to run before them.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Verification du caractère hide du classeur
            ' -----------------------------------
            State = My.Component.PreTest.IsWorkBookHide(Resources, CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Verification du classeur actif
            ' -----------------------------------
            State = My.Component.PreTest.IsWorkBookActive(Resources, oWB)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Vérification du nombre de feuilles de calculs
            ' -----------------------------------
            State = My.Component.PreTest.IsSheetNumberOK(Resources, oWB)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Vérification des noms de feuilles de calculs
            ' -----------------------------------
            State = My.Component.PreTest.IsSheetsNameOK(Resources, oWB, 0)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

            ' -----------------------------------
            ' Vérification de l'existence du commentaire de la cellule N22 
            ' -----------------------------------
            State = My.Component.PreTest.IsCommentOK(Resources, oWB, 1, "N22")
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return State
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        Finally
            ' Only the local reference is dropped. The workbook stays open for Test, which
            ' reads ActiveWorkbook rather than this variable.
            oWB = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ' <summary>
    ' Méthode contenant le corps du test. 
    ' </summary>
    ' <param name="result"></param>
    ' <returns>Résultat du test.  L'état du bouton et le score du test (entre 0 et 100)</returns>
    ' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        ' Test checks validation on the whole range M4:M18 of the active workbook's first
        ' sheet. The score is only ever 0 or 100.
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWS As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oCellValidation As Microsoft.Office.Interop.Excel.Validation = Nothing

        ' -----------------------------------
        ' Initialisation
        ' -----------------------------------
        result = New Result

        ' -----------------------------------
        ' Pointeur sur l'objet Workbook courant
        ' -----------------------------------
        oWB = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' -----------------------------------
            ' Met le pointeur sur la premiere feuille du classeur
            ' -----------------------------------
            oWS = oWB.Sheets(1)

            ' -----------------------------------
            ' Mets le range correspondant a la plage de cellules a verifier
            ' -----------------------------------
            oRange = oWS.Range("M4:M18")

            ' -----------------------------------
            ' Verifie que les criteres de validations sont présents dans les cellules.
            ' -----------------------------------
            If Not CriteriaValidation(oRange) Then
                ' A wrong answer is a scored result, not an error. The state stays Ok and the
                ' score of 0 with its message carries the outcome.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' -----------------------------------
            ' Recupere les proprietes de verification des cellules 
            ' -----------------------------------
            oCellValidation = oRange.Validation

            ' -----------------------------------
            ' Verification sur le type de validation 
            ' -----------------------------------
            If oCellValidation.Type <> Microsoft.Office.Interop.Excel.XlDVType.xlValidateList Then
                ' This check must come before CorrectList, because Formula1 only holds list
                ' entries when the validation type is a list.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' -----------------------------------
            ' Verification de la liste de validation sont correcte 
            ' -----------------------------------
            If Not CorrectList(oCellValidation) Then
                ' Reached when the list has the wrong number of entries or lacks one of "a" to
                ' "g".
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' -----------------------------------
            ' Verifie que les message d'erreur ne sont pas par defaut 
            ' -----------------------------------
            If oCellValidation.ErrorMessage = "" Then
                ' An empty ErrorMessage means no custom error message was entered. This check
                ' runs last, so the learner only gets Html_Response_C once the list itself is
                ' right. Response keys A, B, D, C follow the check order, not alphabetical
                ' order.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' -----------------------------------
            ' Fin du traitement
            ' -----------------------------------
            result.Score = 100
            ' Reached only when all four checks have passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        Finally
            ' Clearing these references closes nothing, so the workbook stays open for
            ' TestComplete.
            oWB = Nothing
            oWS = Nothing
            oRange = Nothing
            oCellValidation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ' <summary>
    ' Méthode implémentant la procédure de test complete.
    ' </summary>
    ' <returns>Un enuReadyState qui indique si le bouton doit rester allumé ou si il doit s'éteindre.</returns>
    ' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim State As AssignedUnit.ReadyState

        Try
            ' -----------------------------------
            ' Verifie les prerequis
            ' -----------------------------------
            State = My.Component.TestComplete.CommonTasks(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common checks return Eteint, files in the Jalralor folders are
                ' still closed. If that close fails, its state is returned instead of Eteint.
                If State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim StateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If StateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return StateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return State
            End If

            ' -----------------------------------
            ' Verifie les prerequis
            ' -----------------------------------
            State = My.Component.PreTest.IsInEditMode(Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return State
            End If

            ' -----------------------------------
            ' Restaure la feuille 1 du fichier de travail comme feuille active
            ' -----------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' -----------------------------------
            ' Ferme tous les autres documents office ( appelés lors de pretest )
            ' -----------------------------------
            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamUser, so on this path the user
            ' parameters saved in PreInit are not restored.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return State
            End If

            ' -----------------------------------
            ' Restaure les dossier utilisateur
            ' -----------------------------------
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, Me.pioUserParameters)

            ' -----------------------------------
            ' Ferme tous les documents présents dans les dossiers Jalralor
            ' -----------------------------------
            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return State
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ' <summary>
    ' Méthode permettant de savoir si les criteres de validations sont présents dans les cellules  
    ' </summary>
    ' <returns>True ou False</returns>
    ' <remarks></remarks>
    Private Function CriteriaValidation(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim TypeValidation As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CriteriaValidation")

        Try
            ' Any failure reading Validation.Type, for example on a range that carries no
            ' validation, counts as "no criteria". It returns False instead of raising
            ' CriteriaValidation_Error.
            Try
                ' --------------------------------------
                ' Vérifie si des critères de validations sont déjà présents
                ' --------------------------------------
                TypeValidation = oRange.Validation.Type

            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "CriteriaValidation", "False")
                Return False
            End Try

            ' --------------------------------------
            ' Permet de verifier si le l'utilisateur a saisie des donnees dans les cellules.
            If TypeValidation = Microsoft.Office.Interop.Excel.XlDVType.xlValidateInputOnly Then
                ' xlValidateInputOnly is the "any value" setting, which imposes no rule on the
                ' cells, so it is also treated as no criteria.
                TraceHelp.FinTrace(Me.GetType.ToString, "CriteriaValidation", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CriteriaValidation")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CriteriaValidation du point : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_CriteriaValidation_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CriteriaValidation")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CriteriaValidation", "True")
        Return True
    End Function

    ' <summary>
    ' Méthode permettant de vérifier la liste de validation a saisir. 
    ' </summary>
    ' <returns>True ou False</returns>
    ' <remarks></remarks>
    Private Function CorrectList(ByVal oValidation As Microsoft.Office.Interop.Excel.Validation) As Boolean
        Dim cell() As Object = Nothing
        Dim A As Boolean = False
        Dim B As Boolean = False
        Dim C As Boolean = False
        Dim D As Boolean = False
        Dim E As Boolean = False
        Dim F As Boolean = False
        Dim G As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString(), "CorrectList")
        ' Exceptions other than WindowsApplicationException are wrapped with
        ' CorrectList_Error, and Test rethrows that unchanged.
        Try
            ' --------------------------------------
            ' Transforme la chaine contenu dans les cellules en tableau grace au valeur entre chaque caractere
            ' --------------------------------------
            cell = Split(oValidation.Formula1, CType(Me.Resources, ResourceManager).GetStringValue("Var_SeparatorList"))

            ' --------------------------------------
            ' Vérifie que le nombre de valeur est correct 
            ' --------------------------------------
            If UBound(cell) <> 6 Then
                ' Formula1 must hold exactly seven entries, and Split gives UBound 6 for
                ' seven. For example, "a;b;c;d;e;f;g" split on ";" gives indices 0 to 6. An
                ' empty Formula1 splits into a single empty entry (UBound 0), so it fails
                ' here.
                TraceHelp.FinTrace(Me.GetType.ToString(), "CorrectList", "False")
                Return False
            End If

            ' --------------------------------------
            ' Recherche des caracteres de a à g dans le tableau de caractere
            ' --------------------------------------
            For NumCellValue As Integer = 0 To UBound(cell)
                ' Each entry is lowercased but not trimmed, so "A" matches while " a" does
                ' not. A flag only records that its letter appeared at least once.
                If cell(NumCellValue).ToString().ToLower = "a" Then A = True
                If cell(NumCellValue).ToString().ToLower = "b" Then B = True
                If cell(NumCellValue).ToString().ToLower = "c" Then C = True
                If cell(NumCellValue).ToString().ToLower = "d" Then D = True
                If cell(NumCellValue).ToString().ToLower = "e" Then E = True
                If cell(NumCellValue).ToString().ToLower = "f" Then F = True
                If cell(NumCellValue).ToString().ToLower = "g" Then G = True
            Next

            ' --------------------------------------
            ' Vérifie que tous les caractères sont présent, si tel n'estle cas cela veut dire que la liste est mal saisie
            ' --------------------------------------
            If A = False Or B = False Or C = False Or D = False Or E = False Or F = False Or G = False Then
                ' Seven entries must produce seven distinct letters, so any duplicate leaves a
                ' flag unset. For example, "a;a;c;d;e;f;g" leaves B False and fails. Order
                ' does not matter, so "g;f;e;d;c;b;a" passes.
                TraceHelp.FinTrace(Me.GetType.ToString(), "CorrectList", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CorrectList")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectList du point : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4308_CorrectList_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "CorrectList")
            Throw err
        Finally
            cell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "CorrectList", "True")
        Return True
    End Function
#End Region
End Class

#End Region
