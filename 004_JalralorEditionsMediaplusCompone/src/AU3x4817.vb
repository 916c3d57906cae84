Option Strict On
Option Explicit On
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' <summary>
''' One assigned unit run in phase order: PreInit, Init, InitComplete, PreTest, Test, TestComplete.
''' Every phase rethrows a WindowsApplicationException unchanged, so its existing ErrorNumber
''' survives. Any other exception is wrapped with that phase's own number.
''' </summary>
Friend Class AU3x4817
    Inherits Base.V1.AssignedUnit.Manager

#Region "ExceptionNumber"
    ''' <summary>
    ''' One consecutive number per phase. It is set as ErrorNumber only when a foreign exception is
    ''' wrapped.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4817_PreInit_Error = 2022051
        AU3x4817_Init_Error = 2022052
        AU3x4817_InitComplete_Error = 2022053
        AU3x4817_PreTest_Error = 2022054
        AU3x4817_Test_Error = 2022055
        AU3x4817_TestComplete_Error = 2022056
    End Enum
#End Region

#Region " Private Variable"
    ''' <summary>
    ''' Set in PreInit by SaveParamApplication, passed to SaveParamDocument in Init, then read back
    ''' in TestComplete by both restore calls. If PreInit returns early it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base member and casts pioPaths to Component.Paths. DirectCast throws
    ''' InvalidCastException if a different Paths type was stored.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes Publiques "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim oReadyState As AssignedUnit.ReadyState
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' An early return here skips emptying the template folder and saving user parameters.
            ' pioUserParameters then stays Nothing for the later phases.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oReadyState
            End If

            ' Clearing first means the template folder holds only what Init copies into it for
            ' this run.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Appel des tâches communes 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Captured before Init opens the document or InitComplete changes the open directory,
            ' so the saved values are the user's own.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oWindowsAppExcept As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oExcept As Exception

            ' The inner exception keeps the real cause. The phase number only tells the caller
            ' which phase failed.
            Dim oWindowsAppExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oWindowsAppExcept.ErrorNumber = enuExceptionNumber.AU3x4817_PreInit_Error
            Trace.TraceError("Error : " & oWindowsAppExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsAppExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        'déclaration des variables
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        'déclaration des structures de données permettant d'appeler les méthodes communes
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfosTemplate As FolderInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            '======================================================================
            ' Copie des fichiers utiles à l'exercice
            '======================================================================
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            'Chemin de destination
            oFolderInfos.DestinationFolder = Me.Paths(Resources)
            'Nom du fichier à copier et son nouveau nom
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajout à méthode du fichier à copier
            oFolderInfos.FileInfosList.Add(oFileInfos)
            'Nom du fichier à copier et son nouveau nom
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            'Ajout à méthode du fichier à copier
            oFolderInfos.FileInfosList.Add(oFileInfos)
            'Nom du fichier à copier et son nouveau nom
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_3"), Resources.GetStringValue("File_DestinationName_3"))
            'Ajout à méthode du fichier à copier
            oFolderInfos.FileInfosList.Add(oFileInfos)
            'Appel de la méthode de copie des fichiers 
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            '======================================================================
            ' Copie des fichiers Template nécessaire à l'exercice
            '======================================================================
            oFolderInfosTemplate = New FolderInfos
            oFolderInfosTemplate.SourceFolder = Me.Paths.SourceFilePath
            'Chemin de destination
            oFolderInfosTemplate.DestinationFolder = Me.Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosTemplate)
            '======================================================================
            ' Ouverture dans Word du fichier Exercice1.doc
            '======================================================================
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            oDocument.Activate()

            'Optimisation de l'ergonomie via l'agrandissement de la fenêtre Word
            If Not (oDocument Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Runs after the exercise document is open and active.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oWindowsAppExcept As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept As Exception

            Dim oWindowsAppExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oWindowsAppExcept.ErrorNumber = enuExceptionNumber.AU3x4817_Init_Error
            Trace.TraceError("Error : " & oWindowsAppExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsAppExcept
        Finally
            'libération de la mémoire
            oFolderInfos = Nothing
            ' These lines only drop local references. The document stays open in Word, which
            ' InitComplete relies on.
            oFileInfos = Nothing
            oFolderInfosTemplate = Nothing
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no open document, the whole setup is skipped without error, and the base
            ' InitComplete still runs.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                '*** OBJECTIF ***
                'Afficher le document en mode document maître

                '*** BONNE PRATIQUE ***
                'Afficher le document en mode document maître

                '*** JUSTIFICATION ***
                'Le mode document maître permet l'ajout de sous-documents.

                '*** EXECUTION ***
                'Passage en mode document maître
                My.Component.ApplicationManager.Application.Selection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)
                ' EndKey first puts the insertion point at the end of the main document. Master
                ' view is what allows Subdocuments.AddFromFile. The open-directory change below
                ' must come before the inserts: AddFromFile gets bare destination names, which
                ' must resolve in the folder Init copied them into.
                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdMasterView


                'Changement du répertoire d'ouverture par défaut de l'application Word
                My.Component.ApplicationManager.Application.ChangeFileOpenDirectory(Path:=Me.Paths.Item(Resources))

                '======================================================================
                ' Ajout des fichiers à l'application
                '======================================================================
                '*** OBJECTIF ***
                'Ajouter les fichiers nécessaires

                '*** BONNE PRATIQUE ***
                'Méthode en VBA pour ajouter un fichier

                '*** JUSTIFICATION ***
                'Réutilisation de VBA

                '*** EXECUTION ***
                'Ajout du fichier 2
                My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Resources.GetStringValue("File_DestinationName_2"), False, False, "", "", False, "", "")
                ' Moving to the end again places file 3 after file 2. Without it, file 3 would be
                ' inserted at the same selection as file 2.
                My.Component.ApplicationManager.Application.Selection.EndKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)
                'Ajout du fichier 3
                My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Resources.GetStringValue("File_DestinationName_3"), False, False, "", "", False, "", "")
                ' Back to the top so the learner starts at the beginning once print view is
                ' restored.
                My.Component.ApplicationManager.Application.Selection.HomeKey(Microsoft.Office.Interop.Word.WdUnits.wdStory)
                'Optimisation de l'ergonomie
                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

                'Vide la pile d'annulation de la commande précédente
                My.Component.ApplicationManager.Application.ActiveDocument.UndoClear()
                ' UndoClear comes before Save, so the learner cannot undo the subdocument setup.
                ' The saved file already contains both subdocuments when grading starts.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch oWindowsAppExcept As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oExcept As Exception

            Dim oWindowsAppExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oExcept)
            oWindowsAppExcept.ErrorNumber = enuExceptionNumber.AU3x4817_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsAppExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsAppExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'déclaration des variables
        Dim oActif As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Appel des tâches communes de la méthode PreTest
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first non-Complete state as is. The later checks depend on
            ' oActif, which GetDocument fills in.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If
            'active l'application 
            My.Component.ApplicationManager.Activate()

            'Active le document exercice1doc dans l'application 
            oReadyState = My.Component.PreTest.GetDocument(Resources, oActif, Path.GetFullPath(Path.Combine(Me.Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            'Vérifie que le document exercice1doc est le document actif de l'application win word
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oActif)

            ' Test grades ActiveDocument rather than a path. This check is what ties the grade to
            ' the exercise file.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            'Noms des signets à vérifier
            Dim strTabNameBookmark() As String = New String(6) {"e01", "e02", "s01", Resources.GetStringValue("Var_NameBookmark"), Resources.GetStringValue("Var_NameBookmark1"), Resources.GetStringValue("Var_NameBookmark2"), Resources.GetStringValue("Var_NameBookmark3")}

            ' New String(6) has upper bound 6, so seven names: three fixed, four from resources.
            ' Adding a name means raising the bound.
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oActif, strTabNameBookmark)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

        Catch oWindowsAppExcept As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw
        Catch oExcept As Exception

            Dim oWindowsAppExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oExcept)
            oWindowsAppExcept.ErrorNumber = enuExceptionNumber.AU3x4817_PreTest_Error
            Trace.TraceError("Error : " & oWindowsAppExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsAppExcept
        Finally
            ' Only the local reference is cleared. The document itself stays open for Test.
            oActif = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Score is only ever 0 or 100. Html_Response_A covers zero tables of contents, Html_Response_B
    ''' any other count but one (for example 2).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'Définition des variables
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        ' result is replaced before any check, so the caller never sees a score left over from an
        ' earlier call.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        '*** OBJECTIF ***
        'Vérifier que le document contient une seule table des matières et afficher un compte rendu.

        'Création d'un nouvel objet ResultTest. Cet objet est utilisé par le framework. Grâce auquel, on 
        'pourra restituer à l'apprenant la note qu'il a obtenue, ainsi qu'un commentaire à la suite de la
        'correction des travaux.
        result = New Interfaces.AssignedUnit.Result
        'Définition des variables
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        ' The document was taken from ActiveDocument before this block, so PreTest must have
        ' confirmed the exercise file is active.
        Try

            '*** BONNE PRATIQUE ***
            'Insérer une table des matières via une boucle


            '*** JUSTIFICATION ***
            'Si une table des matières est déjà présente, la supprimer s'il en reste plus d'une, laisser la boucle le faire.

            '*** CONTOLE ***

            'Execution du test: Une seule table des matières
            If oDocument.TablesOfContents.Count = 0 Then
                'Aucune table des matières trouvée.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed grade still reports Complete. Score 0 is a grading outcome, not a phase
                ' failure.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oDocument.TablesOfContents.Count <> 1 Then
                'Plusieurs tables des matières trouvées.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Résultat obtenu : Une table des matières trouvée.

            result.Score = 100
            ' Reached only when the count is exactly 1.
            result.Message = Resources.HtmlWellDone

        Catch oWindowsAppExcept As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oExcept As Exception

            Dim oWindowsAppExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oExcept)
            oWindowsAppExcept.ErrorNumber = enuExceptionNumber.AU3x4817_Test_Error
            Trace.TraceError("Error : " & oWindowsAppExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsAppExcept
        Finally
            oDocument = Nothing
        End Try

        'fin de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oMyReadyState As AssignedUnit.ReadyState

            ' Appel des tâches communes de la méthode TestComplete
            oMyReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oMyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only Incomplete triggers closing the exercise folders. Any other non-Complete
                ' state is returned without closing anything.
                If oMyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Appel de la méthode permettant de fermer tous les fichiers des dossiers "Source"  et "Template" de la machine
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    ' A failed close takes precedence over the Incomplete state and is the one
                    ' returned.
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oMyReadyState
            End If

            'restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'Appel de la méthode de fermeture des fichiers ouverts dans le cadre de l'exercice
            '*** OBJECTIF ***
            'Fermer le ou les fichiers utilisés dans l'exercice(Extension:(*.doc, *.xls ou*.ppt)

            '*** BONNE PRATIQUE ***
            'Utilisation d'une méthode Framework

            '*** JUSTIFICATION ***
            'Réutilisation du code Framework.

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Appel de la méthode de fermeture des fichiers utilisés dans l'exercice
            oMyReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Complete state here returns before RestoreParamApplication runs. Word then
            ' keeps the open directory set in InitComplete.
            If oMyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oMyReadyState
            End If

            'Restauration des paràmètres de l'application Win Word
            's'il existe un document ouvert on ferme tout les fichiers qui se trouve dans le répertoire
            'Restauration du répertoire d'ouverture par défaut de l'application Word
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '*** OBJECTIF ***
            'Fermer tous les fichiers de documents des dossiers de l'exercice.

            '*** BONNE PRATIQUE ***
            'Utilisation d'une méthode Framework

            '*** JUSTIFICATION ***
            'Réutilisation du code Framework.

            '*** EXECUTION ***
            oMyReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            ' This final close runs only after both document and application parameters have been
            ' restored.
            If oMyReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oMyReadyState
            End If

        Catch oWindowsAppExcept As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcept As Exception

            Dim oWindowsAppExcept As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oExcept)
            oWindowsAppExcept.ErrorNumber = enuExceptionNumber.AU3x4817_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsAppExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsAppExcept
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete is reached only when every close above returned Complete.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
