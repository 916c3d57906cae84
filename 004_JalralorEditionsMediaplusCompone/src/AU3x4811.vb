''' <summary>
''' Runs one graded Word exercise through the base manager's PreInit, Init, PreTest, Test and
''' TestComplete phases, which the caller must invoke in that order. PreInit checks that Word is
''' installed, empties the template folder and saves the user's application settings into
''' pioUserParameters. Init copies the exercise files, opens the working document maximized and
''' saves its document settings. PreTest checks that the document is open, active and well formed,
''' and Test grades one PAGEREF field with a score of 0 or 100. TestComplete restores the saved
''' settings and closes every file in the working and template folders.
''' </summary>
Friend Class AU3x4811
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each phase and PlaceOk has its own error number, set on the wrapping exception its catch
    ''' block throws, so a logged number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU3x4811_PreInit_Error = 2021976
        AU3x4811_Init_Error = 2021977
        AU3x4811_InitComplete_Error = 2021978
        AU3x4811_PreTest_Error = 2021979
        AU3x4811_Test_Error = 2021980
        AU3x4811_TestComplete_Error = 2021981
        AU3x4811_PlaceOk_Error = 2021982
    End Enum

#Region "Déclarations des variables"
    ''' <summary>
    ''' Filled only by PreInit, then passed to Init, PreTest and both restore steps of TestComplete,
    ''' so the later phases depend on PreInit having completed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Property"
    ''' <summary>
    ''' Typed view of the base class's pioPaths field; the CType cast fails if that field holds an
    ''' object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Each check returns its non-Ok state at once, and the later steps then do not run; the base
    ''' PreInit result is returned only after all four steps succeed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace([GetType].ToString(), "PreInit")
        Try
            ' ------------------------------------------------------------------------
            ' 1) Contrôle que Word est installé
            ' ------------------------------------------------------------------------
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here leaves the template folder and pioUserParameters untouched, so
            ' nothing later has to be undone when Word is missing.
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PreInit")
                Return oReadyState
            End If

            ' ------------------------------------------------------------------------
            ' 2) Vide le dossier temporaire
            ' ------------------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' ------------------------------------------------------------------------
            ' 3) Initialise l'objet Application
            ' ------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' ------------------------------------------------------------------------
            ' 4) Sauvegarde des paramètres spécifiques de Word
            ' ------------------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and traced, while a
            ' WindowsApplicationException from a helper is rethrown unchanged so that its own
            ' error number survives.
            Dim oEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType].ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4811_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PreInit")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace([GetType].ToString(), "PreInit")
        ' Reached only when no step returned early and nothing was thrown.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ' ------------------------------------------------------------------------
    ' Déclaration des variables
    ' ------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Prepares the exercise: the renamed working copy goes to the working folder, the source
        ' folder goes to the template folder, and the working copy is opened in the Word instance
        ' that PreInit set up.
        Dim Fic As Client.Plugin.Base.Component.FileInfos
        Dim InfosDossier As Client.Plugin.Base.Component.FolderInfos
        Dim InfosDossier1 As Client.Plugin.Base.Component.FolderInfos
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace([GetType].ToString(), "Init")
        Try

            ' ------------------------------------------------------------------------
            ' Déclaration des variables
            ' ------------------------------------------------------------------------
            InfosDossier = New Client.Plugin.Base.Component.FolderInfos()
            InfosDossier.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) is the working folder; PreTest and TestComplete use the same
            ' expression to find and close the document, so these must stay in step.
            InfosDossier.DestinationFolder = Paths(Resources)
            '
            ' ------------------------------------------------------------------------
            ' Création du fichier et copie dans le dossier de travail
            ' ------------------------------------------------------------------------
            Fic = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' One entry maps the File_SourceName_1 resource to the File_DestinationName_1 name, so
            ' the working file is copied under a different name than its source.
            InfosDossier.FileInfosList.Add(Fic)
            Client.Plugin.Base.Component.FileSystem.FileCopy(InfosDossier)
            '
            ' ------------------------------------------------------------------------
            ' Copie des fichiers ressources dans le dossier template
            ' ------------------------------------------------------------------------
            InfosDossier1 = New Client.Plugin.Base.Component.FolderInfos()
            ' This second FolderInfos gets no FileInfos entries before its FileCopy call, unlike
            ' the first one.
            InfosDossier1.SourceFolder = Paths.SourceFilePath
            InfosDossier1.DestinationFolder = Paths.FullTemplatePath(Resources)
            '
            ' ------------------------------------------------------------------------
            ' Copie ds fichiers sources dans le dossier destinations sans vérifier
            ' si les dossiers existent
            ' ------------------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.FileCopy(InfosDossier1)
            '
            ' ------------------------------------------------------------------------
            ' Ouverture du fichier et activation de la fenêtre
            ' ------------------------------------------------------------------------
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(InfosDossier.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The document was opened from Combine(working folder, File_DestinationName_1) made
            ' absolute; PreTest rebuilds exactly this path, so a change to either resource or
            ' folder affects both phases.
            oDocument.Activate()

            ' ------------------------------------------------------------------------
            ' Force la fenêtre à un maximum
            ' ------------------------------------------------------------------------
            If Not oDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' ------------------------------------------------------------------------
            ' Sauvegarde des paramètres du document en cours
            ' ------------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            '------------------------------------------------------------------------
            'Réalisation des Tâches finales
            '------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace([GetType].ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4811_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace([GetType].ToString(), "Init")
            Throw oEx
        Finally
            '
            ' ------------------------------------------------------------------------
            ' Libére toutes les variables objets
            ' ------------------------------------------------------------------------
            InfosDossier = Nothing
            ' Clears the local references on every exit path, including when the catch blocks
            ' rethrow.
            Fic = Nothing
            InfosDossier1 = Nothing
            oDocument = Nothing
            '
        End Try

        Tools.TraceHelp.FinTrace([GetType].ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs five checks in a fixed order and returns the first non-Ok state; the document fetched
    ''' in step 2 is needed by steps 3 to 5.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim boOK As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim prNomsSignets(2) As String
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace([GetType].ToString(), "PreTest")
        ' ------------------------------------------------------------------------
        ' 1) Contrôle que l'application est éxecutée
        ' ------------------------------------------------------------------------
        Try
            ' If the application is not running, none of the document checks are attempted.
            boOK = My.Component.PreTest.CommonTasks(Resources)
            If Not (boOK.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return boOK
            End If
            My.Component.ApplicationManager.Activate()

            ' ------------------------------------------------------------------------
            ' 2) Récupère le document
            ' ------------------------------------------------------------------------
            boOK = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument fills oDocument through its ByRef argument, using the same full path
            ' that Init opened.
            If Not (boOK.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return boOK
            End If

            ' ------------------------------------------------------------------------
            ' 3) Contrôle que le document sélectionné est bien le document actif
            ' ------------------------------------------------------------------------
            boOK = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If Not (boOK.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return boOK
            End If

            ' ------------------------------------------------------------------------
            ' 4) Contrôle du nombre de paragraphes
            ' ------------------------------------------------------------------------
            boOK = My.Component.PreTest.IsNumberparagraphOK(Resources, oDocument, pioUserParameters)
            ' Also receives the parameters saved in PreInit.
            If Not (boOK.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return boOK
            End If

            ' ------------------------------------------------------------------------
            ' 5) Contrôle existance des signets
            ' ------------------------------------------------------------------------
            prNomsSignets = New String(2) {Resources.GetStringValue("Var_NameBookmark"), Resources.GetStringValue("Var_NameBookmark1"), Resources.GetStringValue("Var_NameBookmark2")}
            ' Replaces the three-element array declared earlier with the three bookmark names from
            ' resources; each must exist for the state to be Ok.
            boOK = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, prNomsSignets)
            If Not (boOK.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
                Return boOK
            End If

        Catch ex As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType].ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4811_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
            Throw oEx
        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace([GetType].ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades the active document: each failed check sets Score 0 and its own message, then returns
    ''' an Ok ready state, so a wrong answer is a normal result and only unexpected errors throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Common As New Tools.Common
        Dim ChampString As String = String.Empty
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace([GetType].ToString(), "Test")
        ' A new Result replaces whatever the caller passed in by reference, so no earlier score or
        ' message can leak into this grading.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' ------------------------------------------------------------------------
        ' Récupère le document actif
        ' ------------------------------------------------------------------------
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' ------------------------------------------------------------------------
            ' 1) Contrôle si un champ existe, si aucun champ existe = Exit False
            ' ------------------------------------------------------------------------
            If oDocument.Fields.Count = 0 Then
                ' No field at all gives message A; this check and the next run before Fields(1) is
                ' read, so the indexing below always has exactly one field.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ------------------------------------------------------------------------
            ' 2) Contrôle si plusieurs champs existent, si plusieurs champs = Exit False
            ' ------------------------------------------------------------------------
            If (oDocument.Fields.Count > 1) Then
                ' Two or more fields fail with message E even if one of them is correct.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace([GetType].ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ------------------------------------------------------------------------
            ' 3) Contrôle si c'est un champ de renvoi de page
            ' ------------------------------------------------------------------------
            If Not oDocument.Fields(1).Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldPageRef Then
                ' Fields is a one-based collection, so Fields(1) is the only field here; any type
                ' other than PAGEREF gives message B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace([GetType].ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ------------------------------------------------------------------------
            ' 4) Contrôle la chaine de caractère
            ' ------------------------------------------------------------------------
            ChampString = oDocument.Fields(1).Code.Text.Replace(" ", "")

            ' ------------------------------------------------------------------------
            ' 5) Contrôle le signet
            ' ------------------------------------------------------------------------
            Dim Erreur As Boolean = False
            ' The start of 7 matches the length of PAGEREF, so after spaces are removed the
            ' compared slice is what follows the keyword; for a bookmark resource named Signet, a
            ' code "PAGEREF Signet \h" becomes "PAGEREFSignet\h" and the six characters after
            ' PAGEREF match case-insensitively.
            If Not Common.safeSubstring(ChampString, 7, Resources.GetStringValue("Var_NameBookmark").Length).ToUpper = Resources.GetStringValue("Var_NameBookmark").ToUpper Then
                Erreur = True
            ElseIf ChampString.Contains("\p") Then
                ' A field that names the right bookmark still fails if its code contains "\p";
                ' this test is case-sensitive and runs only when the bookmark matched.
                Erreur = True
            End If
            If Erreur Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace([GetType].ToString(), "Test", "Html_Response_C")
                Tools.TraceHelp.FinTrace([GetType].ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ------------------------------------------------------------------------
            ' 6) Contrôle la position du champ dans le document
            ' ------------------------------------------------------------------------
            If Not PlaceOk(oDocument) Then
                ' Checked last, so placement is judged only for a single PAGEREF field with the
                ' right bookmark.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace([GetType].ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when all six checks pass; the score is never between 0 and 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace([GetType].ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & [GetType].ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4811_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace([GetType].ToString(), "Test")
            Throw oEx
        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace([GetType].ToString(), "Test", "Ok")
        ' Every graded outcome, pass or fail, reports an Ok ready state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleanup order matters: document settings are restored while the working file is still open,
    ''' then files are closed, then application settings are restored, and a final sweep closes
    ''' anything left in the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace([GetType].ToString(), "TestComplete")
        Try
            ' ------------------------------------------------------------------------
            ' 1) Etablie la communication avec le client
            ' ------------------------------------------------------------------------
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None state from CommonTasks still triggers closing the files in both folders;
                ' a failure of that closing is returned in place of the None state, otherwise the
                ' None state itself is returned.
                If (oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim oReadyStateFermeture As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (oReadyStateFermeture.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                        Return oReadyStateFermeture
                    End If
                End If
                Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return oReadyState
            End If

            ' ------------------------------------------------------------------------
            ' 2) Restauration des paramètres du Document
            ' ------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' ------------------------------------------------------------------------
            ' 3) Fermeture du fichier de travail
            ' ------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' ------------------------------------------------------------------------
            ' 4) Fermeture de tous les fichiers ouverts par Word en local
            ' ------------------------------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Runs after RestoreParamDocument and CloseWorkingFile, so the document settings are
            ' put back before the working file closes.
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return oReadyState
            End If


            ' ------------------------------------------------------------------------
            ' 5) Restauration des paramètres de l'application
            ' ------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' ------------------------------------------------------------------------
            ' 6) S'assure de la fermeture de tous les fichiers ouverts en local
            ' ------------------------------------------------------------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Final sweep over both the working folder and the template folder; a non-Ok state
            ' here is returned instead of the base TestComplete result.
            If (oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType].ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4811_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace([GetType].ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Fonction"
    ''' <summary>
    ''' Checks where the field sits by reading the document text twice, once with field codes shown
    ''' and once with them hidden, and returns False on the first check that fails.
    ''' </summary>
    Private Function PlaceOk(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Boolean
        Dim Affiche As Boolean
        Tools.TraceHelp.DebutTrace([GetType].ToString(), "PlaceOk")
        Try
            ' The user's current field-code view setting is kept so that the two False exits can
            ' put it back.
            Affiche = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True
            ' With field codes shown, the text must contain Var_TextBeforexx, a space, character
            ' 19 and the upper-cased Var_CodeField resource in that exact sequence; IndexOf here
            ' is case-sensitive.
            If oDocument.Content.Text.IndexOf(Resources.GetStringValue("Var_TextBeforexx") & Chr(32) & Chr(19) & Resources.GetStringValue("Var_CodeField").ToUpper) = -1 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = Affiche
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PlaceOk", "False")
                Return False
            End If
            ' Hides field codes before the second search, so the text it reads is the one shown
            ' with codes hidden.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = False
            ' Or evaluates both IndexOf calls; finding Var_TextBeforexx followed by a space and
            ' either "2x" or "x2" fails the placement.
            If oDocument.Content.Text.IndexOf(Resources.GetStringValue("Var_TextBeforexx") & Chr(32) & "2x") <> -1 _
            Or oDocument.Content.Text.IndexOf(Resources.GetStringValue("Var_TextBeforexx") & Chr(32) & "x2") <> -1 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = Affiche
                Tools.TraceHelp.FinTrace([GetType].ToString(), "PlaceOk", "False")
                Return False
            End If
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PlaceOk", "True")
            Return True

        Catch ex As Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PlaceOk")
            Throw
        Catch ex As Exception
            Dim oEx As New Global.Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction PlaceOk du point : " & [GetType].ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4811_PlaceOk_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace([GetType].ToString(), "PlaceOk")
            Throw oEx
        End Try
    End Function
#End Region

End Class
