Option Explicit On
Option Strict On

Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions


''' <summary>
''' Classe du travail à réaliser : "Cr2x07C13"
''' </summary>
Friend Class AU4x4509
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Propriétés "

    ''' <summary>
    ''' Guid de notre unité d'affectation
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
            'Guid du composant
            Return System.Guid.Empty

        End Get

    End Property

    'Chemins des répertoires des fichiers de travail
    Protected Shadows Property Paths() As Excel.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds anything other than
            ' Excel.Component.Paths. Because the property is Shadows, code that calls through the
            ' base type gets the base property instead.
            Return DirectCast(Me.pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    '=> Variable permettant de sauvegarder les paramètres avant de basculer sur Office
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region


#Region " Fonctions Public de la phase de préparation "

    ''' <summary>
    ''' Procédure de gestion de la phase de Pré-initialisation 
    ''' </summary>
    ''' <returns>True si la phase se déroule correctement, False dans le cas contraire</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Démarrage de la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            '=> Tout d'abordd vérifier la version d'Office installée sur le poste de l'apprenant
            ' PreInit est gérée dans un module du composant (Voir module PreInit)
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The installed version is checked before anything else. A non-Ready result returns at
            ' once, so the common tasks, the settings backup and MyBase.PreInit are all skipped.
            result = My.Component.PreInit.IsValidApplication(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            End If

            '=> Tâches classiques de préinitialisation du composant
            ' PreInit est gérée dans un module du composant (Voir module PreInit)
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '=> Basculement sur le paramètre utilisateur "Affichage des objets"
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            'Renvoi de l'erreur
            Throw

        Catch ex As Exception

            ' Exceptions that are already WindowsApplicationException are caught first and
            ' rethrown unchanged. Only other exceptions reach this block and are wrapped with a
            ' phase-specific number. Reversing the two Catch blocks would wrap everything.
            Dim oex As Editions.Common.Exceptions.WindowsApplicationException
            oex = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                    & Me.GetType().ToString, ex)
            ' Each phase has its own number, consecutive from 2005413 to 2005418. Keep them
            ' distinct so the log identifies the phase that failed.
            oex.ErrorNumber = enuExceptionNumber.AU4x4509_PreInit_Error

            ' ToString on the wrapper includes the inner exception and its stack, so the original
            ' cause is logged.
            Trace.TraceError("Error : " & oex.ToString)

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            'Renvoi de l'erreur
            Throw oex

        End Try

        'Fin de trace
        Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' MyBase.PreInit is reached only when the version check returned Ready and no exception
        ' was thrown.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Procédure de gestion de la phase d'Initialisation
    ''' </summary>
    ''' <returns>True si la phase se déroule correctement, False dans le cas contraire</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Objet qui contiendra les informations du dossier sources et destination
        Dim pioFolderInfos As FolderInfos
        'Contient les informations du fichier à copier
        Dim pioFileInfos As FileInfos

        'Classeur créé par la routine d'intialisation
        Dim piobjWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Démarrage de la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            '=> Création de l'objet qui stockera les informations des fichiers à copier
            pioFolderInfos = New FolderInfos

            '=> Affecter les valeurs aux propriétés de l'objet 
            '   -> SourceFolder : Dossier source contenant le fichier à copier
            '   -> DestinationFolder : Dossier cible, recevant le fichier copié
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the folder the file is copied into. PreTest and TestComplete
            ' rebuild paths from the same expression, so all three must agree.
            pioFolderInfos.DestinationFolder = Paths(Resources)

            '=> Ajouter des informations aux fichiers à copier
            '   -> File_SourceName_1 : Nom du fichier à copier dans le répertoire source
            '   -> File_DestinationName_1 : Nom affecté au fichier lors de la copie
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            '=> Ajouter l'objet dans la collection
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            '=> Copier les fichiers
            Call FileSystem.FileCopy(pioFolderInfos)

            ' GetFullPath normalises the combined path. File_DestinationName_1 is the same key
            ' that PreTest uses to find and check this workbook.
            piobjWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            piobjWorkbook.Activate()

            'Masquer les commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not piobjWorkbook Is Nothing Then
                ' This sets the state of the active window, which is the workbook activated just
                ' above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            '=> Tâches de fin de préparation
            ' Init est gérée dans un module du composant (Voir module Init)
            Call My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            'Renvoi de l'erreur
            Throw

        Catch ex As Exception

            Dim oex As Editions.Common.Exceptions.WindowsApplicationException
            oex = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    & Me.GetType().ToString, ex)
            oex.ErrorNumber = enuExceptionNumber.AU4x4509_Init_Error

            Trace.TraceError("Error : " & oex.ToString)

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            'Renvoi de l'erreur
            Throw oex

        Finally

            '=> Libérer de la mémoire les objets crées dans cette procédure
            piobjWorkbook = Nothing
            ' Clearing these locals only drops references. The workbook is not closed and stays
            ' open for the learner.
            pioFileInfos = Nothing
            pioFolderInfos = Nothing

        End Try

        'Fin de trace
        Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' MyBase.Init runs only after the copy, the open and FinalTasks all completed without
        ' throwing.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Procédure de gestion de l'InitComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Démarrage de la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            '=>Sauvegarde le fichier utilisé
            ' Va sauvegarder le fichier utilisé par l'apprenant
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Only the active workbook is saved. With no workbook open, nothing is saved and
                ' the phase still succeeds.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            'Renvoi de l'erreur
            Throw

        Catch ex As Exception

            Dim oex As Editions.Common.Exceptions.WindowsApplicationException
            oex = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    & Me.GetType().ToString, ex)
            oex.ErrorNumber = enuExceptionNumber.AU4x4509_InitComplete_Error

            Trace.TraceError("Error : " & oex.ToString)

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            'Renvoi de l'erreur
            Throw oex

        End Try

        'Fin de trace
        Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Procédure de gestion de la phase de PréTest
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Classeur ouvert par la routine d'initialisation
        Dim piobjWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Objet stockant le retour d'une procédure et sa tranduction
        Dim prsRetour As Client.Plugin.Base.AssignedUnit.ReadyState

        'Démarrage de la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            '=> Tâches classiques de Pré-Test
            ' gérée dans un module du composant (Voir module Pre_Test)
            prsRetour = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first non-Ready state it meets, so the learner sees one
            ' problem at a time, in this order. MyBase.PreTest is reached only when every check is
            ' Ready.
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> Activer l'application au premier plan
            My.Component.ApplicationManager.Activate()

            '=> S'assurer que le mode édition c'est à dire que le fichier ne soit plus verouillé
            prsRetour = My.Component.PreTest.IsInEditMode(Resources)
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> Obtenir le Workbook du fichier appartenant au format (.xls, .xlt)
            '   -> Passage ByRef du classeur en cours d'utilisation
            prsRetour = My.Component.PreTest.GetWorkBook(Resources, piobjWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> S'assurer que le fichier que l'on doit corriger est toujours masqué
            prsRetour = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> S'assurer que le fichier est mis au premier plan
            prsRetour = My.Component.PreTest.IsWorkBookActive(Resources, piobjWorkbook)
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> S'assurer que le classeur ne contient pas plusieurs feuilles
            prsRetour = My.Component.PreTest.IsSheetNumberOK(Resources, piobjWorkbook)
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> S'assurer que le nom de la feuille n'a pas été modifié (ne pas utiliser un message d'erreur de tyoe 'non conforme' mais préciser le nom de la feuille)
            prsRetour = My.Component.PreTest.IsSheetsNameOK(Resources, piobjWorkbook, 0)
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If

            '=> S'assurer que les cases à cocher n'ont pas été modifiées ou masquées
            ' on vérifie qu'aucune case n'a été supprimée et que le nom des cases n'a pas été modifié
            prsRetour = My.Component.PreTest.IsCheckBoxOK(Resources, piobjWorkbook, 2, 3)
            ' If a check box was removed or renamed, the learner is told here, before Test tries
            ' to read the boxes by name.
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If


            '=> S'assurer que les commentaires sont masqués
            prsRetour = My.Component.PreTest.IsCommentOK(Resources, piobjWorkbook, 1, "H24")
            If prsRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return prsRetour
            End If


        Catch ex As Editions.Common.Exceptions.WindowsApplicationException

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            'Renvoi de l'erreur
            Throw

        Catch ex As Exception

            Dim oex As Editions.Common.Exceptions.WindowsApplicationException
            oex = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                    & Me.GetType().ToString, ex)
            oex.ErrorNumber = enuExceptionNumber.AU4x4509_PreTest_Error

            Trace.TraceError("Error : " & oex.ToString)

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            'Renvoi de l'erreur
            Throw oex

        Finally

            '=> Libérer de la mémoire les objets crées dans cette procédure
            piobjWorkbook = Nothing

        End Try

        'Fin de trace
        Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Procédure de gestion de la phase de Test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim intValueCheckbox1 As Integer, intValueCheckbox2 As Integer, intValueCheckbox3 As Integer

        'Feuille de calcul contenant les cases à cocher
        Dim piobjWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim piobjWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Cases à cocher de la feuille
        Dim piobjCheckboxOne As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim piobjCheckboxTwo As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim piobjCheckboxThree As Microsoft.Office.Interop.Excel.ControlFormat = Nothing

        'Objet permettant de doonner le résultat (Score/Message)
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        '=> Classeur concerné par l'exercice
        piobjWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Démarrage de la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        ' A Return inside this Try still runs the Finally block, so the references are released on
        ' every exit path. The early returns log the response key with FinTrace and skip the final
        ' "Ok" trace.
        Try

            '=> Feuille contenant les cases à cocher
            piobjWorksheet = CType(piobjWorkbook.Worksheets(2), Microsoft.Office.Interop.Excel.Worksheet)

            '=> Cases à cocher
            piobjCheckboxOne = piobjWorksheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "1").ControlFormat
            intValueCheckbox1 = piobjCheckboxOne.Value

            piobjCheckboxTwo = piobjWorksheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "2").ControlFormat
            intValueCheckbox2 = piobjCheckboxTwo.Value

            piobjCheckboxThree = piobjWorksheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") & "3").ControlFormat
            intValueCheckbox3 = piobjCheckboxThree.Value

            '=> Cases non cochées
            If intValueCheckbox1 = Microsoft.Office.Interop.Excel.Constants.xlOff And intValueCheckbox2 = Microsoft.Office.Interop.Excel.Constants.xlOff And intValueCheckbox3 = Microsoft.Office.Interop.Excel.Constants.xlOff Then
                ' All three boxes unticked is reported with its own message (Html_Response_A)
                ' rather than as a wrong answer. It is tested before the wrong-answer check, so
                ' swapping the two blocks would report an empty answer as Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Fin de trace
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '=> Cases mal cochées
            If (intValueCheckbox1 = Microsoft.Office.Interop.Excel.Constants.xlOn And intValueCheckbox2 = Microsoft.Office.Interop.Excel.Constants.xlOn And intValueCheckbox3 = Microsoft.Office.Interop.Excel.Constants.xlOff) = False Then
                ' Any combination other than boxes 1 and 2 ticked with box 3 unticked ends here
                ' with a score of 0. A box in the mixed state counts as wrong, because it is
                ' neither xlOn nor xlOff. For example, box 1 ticked alone, or all three ticked,
                ' gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Fin de trace
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '=> SI AUCUNE ERREUR !!!
            result.Score = 100
            ' Only the exact combination of box 1 on, box 2 on and box 3 off reaches this line and
            ' scores 100. Scoring is all or nothing, with no partial marks.
            result.Message = Resources.HtmlWellDone


        Catch ex As Editions.Common.Exceptions.WindowsApplicationException

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            'Renvoi de l'erreur
            Throw

        Catch ex As Exception

            Dim oex As Editions.Common.Exceptions.WindowsApplicationException
            oex = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                    & Me.GetType().ToString, ex)
            oex.ErrorNumber = enuExceptionNumber.AU4x4509_Test_Error

            Trace.TraceError("Error : " & oex.ToString)

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            'Renvoi de l'erreur
            Throw oex

        Finally

            '=> Libérer de la mémoire les objets crées dans cette procédure
            piobjWorkbook = Nothing
            piobjWorksheet = Nothing
            piobjCheckboxOne = Nothing
            piobjCheckboxTwo = Nothing
            piobjCheckboxThree = Nothing

        End Try

        'Fin de trace
        Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Procédure de gestion de la phase de TestComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Démarrage de la trace
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            '=> Tâches classiques de fin de test (A conserver)
            ' TestComplete est gérée dans un module du composant (Voir module TestComplete)
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A NotReady result from CommonTasks still triggers closing everything in the exercise
            ' folders. If that closing fails, its state is returned instead of the original one;
            ' otherwise the original state is returned. Any other non-Ready state returns without
            ' closing anything.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Cas particulier, on veut fermer tous les documents dans le dossier "Mes documents\jalralor"
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim reTemp As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' This sweep runs only for NotReady, and its failure takes precedence over the
                    ' original result.
                    reTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If reTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return reTemp
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            '=> S'assurer que le mode édition c'est à dire que le fichier ne soit plus verouillé
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            '=> Fermer le classeur ayant servi à la correction
            ' gérée dans un module du composant (Voir module TestComplete)
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '=> Fermer tous les documents dans le dossier "Mes documents\jalralor" sauf le fichier modèle (.dotx)
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

            '=> Restoration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '=> Fermer tous les documents dans le dossier "Mes documents\jalralor"
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return result
            End If

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            'Renvoi de l'erreur
            Throw

        Catch ex As Exception

            Dim oex As Editions.Common.Exceptions.WindowsApplicationException
            oex = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                    & Me.GetType().ToString, ex)
            oex.ErrorNumber = enuExceptionNumber.AU4x4509_TestComplete_Error

            Trace.TraceError("Error : " & oex.ToString)

            'Fin de trace
            Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            'Renvoi de l'erreur
            Throw oex

        End Try
        'Fin de trace
        Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' MyBase.TestComplete runs only when every close and the restore above returned Ready.
        Return MyBase.TestComplete()

    End Function
#End Region

#Region " Propriétés et fonctions Private "

    Friend Enum enuExceptionNumber

        AU4x4509_PreInit_Error = 2005413
        AU4x4509_Init_Error = 2005414
        AU4x4509_InitComplete_Error = 2005415
        AU4x4509_PreTest_Error = 2005416
        AU4x4509_Test_Error = 2005417
        AU4x4509_TestComplete_Error = 2005418

    End Enum

#End Region

End Class
