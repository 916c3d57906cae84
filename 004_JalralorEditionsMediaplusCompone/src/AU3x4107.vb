' Drives one Word exercise through the assigned-unit lifecycle. PreInit checks the application,
' empties the template folder and captures the user's Word settings. Init copies the exercise file
' into the working folder and the source folder into the template folder, then opens and maximises
' the working document; InitComplete saves it. PreTest checks that document, its bookmarks e01,
' s01 and s02, and the minimum word counts of s01 and s02; TestComplete restores the captured
' settings and closes every file. The settings captured in PreInit live in a field that Init and
' TestComplete read again, so PreInit has to run before them.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' <summary>
''' Each overridden phase ends by returning the base class result, so a phase reports its own non-Ok
''' state only when one of its checks fails; otherwise the base class decides the outcome.
''' </summary>
Friend Class AU3x4107
    Inherits V1.AssignedUnit.Manager

#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreParamApplication in TestComplete; if PreInit returned early
    ''' with a non-Ok state, it stays Nothing for those later phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Declarations"
    ''' <summary>
    ''' One error number per phase or helper, set on the WindowsApplicationException thrown when an
    ''' unexpected exception is wrapped; exceptions that are already WindowsApplicationException
    ''' keep whatever number they carry.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4107_PreInit_Error = 2021188
        AU3x4107_Init_Error = 2021189
        AU3x4107_InitComplete_Error = 2021190
        AU3x4107_PreTest_Error = 2021191
        AU3x4107_Test_Error = 2021192
        AU3x4107_TestComplete_Error = 2021193
        AU3x4107_HasCorrectWords_Error = 2021198
        AU3x4107_correctBlueParagraphs_Error = 2022115
    End Enum
#End Region

#Region "Component Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths member and reads and writes the inherited pioPaths field; the phases
    ''' use it as Paths(Resources), the folder receiving the working copy, and through
    ''' FullTemplatePath, the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Pre-Init"
    ''' <summary>Permet de preparer l'assigned unit avant son initialisation</summary>
    ''' <returns>Retourne un readystate indiquant si le initcomponent peut avoir lieu</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each DebutTrace is matched by a FinTrace on every exit path, including early returns and
        ' both catch branches, so the trace always shows where the phase ended.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The order matters: the installation check must pass first, the template folder is
        ' emptied before Init copies into it, and the user's application settings are then
        ' captured into pioUserParameters.
        Try
            'On vérifie que l'application est installée
            Dim oReadyStateFunctionReturn As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Ok is handed back unchanged and nothing else in PreInit runs,
            ' so the template folder is left as it was and pioUserParameters is not set.
            If oReadyStateFunctionReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyStateFunctionReturn
            End If

            'On launch l'emptythefolderJalralor
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'On fait la commontasks en preinit
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'On sauvegarde les preferences utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException raised by a helper already has its own message and
            ' number, so it is rethrown as is instead of being wrapped a second time.
            Throw
        Catch oEx As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' numbered for PreInit, is written to the trace error log, and is thrown in its place;
            ' every method of this class repeats this pattern with its own number.
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw owindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the final ready state then comes from the base
        ' class.
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"

    ''' <summary>Permet d'initialiser l'assigned unit</summary>
    ''' <returns>Retourne un readystate indiquant si le init a pu avoir lieu</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ofileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim ofolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ofolderInfos2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            ' First copy: one FileInfos entry maps the resource File_SourceName_1 in the source
            ' folder to File_DestinationName_1 in the working folder; that destination name is
            ' combined again below to open the document and in PreTest to find it, so both must
            ' agree.
            ofolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            'Le folderinfos contient le répertoire source (car tout est dans le répertoire source (il n'a pas de ressources intermédiaires))
            'et le répertoire destination contient le répertoire oû les fichiers seront copiés
            ofolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ofolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'On crée un objet fileinfos pour chaque fichier à copier
            ofileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            'On l'ajoute à la collection des fichiers à copier
            ofolderInfos.FileInfosList.Add(ofileInfos)
            'Le file system lance la copy de tout les fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ofolderInfos)

            'Le folderinfos contient le répertoire source (car tout est dans le répertoire source (il n'a pas de ressources intermédiaires))
            'et le répertoire destination contient le répertoire oû les fichiers seront copiés
            ofolderInfos2 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Second copy targets the template folder that PreInit emptied; unlike the first
            ' FolderInfos, no FileInfos entry is added to this one before FileCopy is called.
            ofolderInfos2.SourceFolder = Me.Paths.SourceFilePath
            ofolderInfos2.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            'On lance la copie de tout les fichiers
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ofolderInfos2)

            'Ouverture du document de travail
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ofolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            'Activation du document

            oDocument.Activate()

            ' The window is maximised through ActiveWindow, which relies on the Activate call just
            ' above having made the opened document the active one.
            If oDocument IsNot Nothing Then
                'Agrandir Word
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If


            'On sauvegarde les preferences utilisateur
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            'On fait les finaltasks en init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw owindowsApplicationException
        Finally
            ' The Finally only drops local references and closes nothing, so the opened document
            ' stays open in Word for InitComplete, PreTest and TestComplete.
            ofolderInfos = Nothing
            ofileInfos = Nothing
            ofolderInfos2 = Nothing
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

#End Region

#Region "Init Complete"
    ''' <summary>Permet d'effectuer les dernière action après l'initialisation de l'assigned unit</summary>
    ''' <returns>Retourne un readystate indiquant si le initcomplete a pu avoir lieu</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'On save le document actif
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' ActiveDocument is read only when Documents.Count is above zero, since Word has
                ' no active document when none is open; with zero documents the phase saves
                ' nothing and returns the base result.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oEx As Exception
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw owindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function
#End Region

#Region "Pre-Test"
    ''' <summary>Permet d'effectuer des tests avant le test de l'assigned unit (détection du type de café, haut-débit, ....) </summary>
    ''' <returns>Retourne un readystate indiquant si le test peut avoir lieu</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        ' Holds the result of each check in turn; the first non-Ok result is returned at once, so
        ' later checks never run on a document that failed an earlier one.
        Dim oReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'On vérifie que tout est bien en ordre pour pouvoir lancer le test
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On met le focus sur Word
            My.Component.ApplicationManager.Activate()

            'On récupere le document à utiliser
            Dim sDestination As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Rebuilds the same full path that Init opened, from Paths(Resources) and
            ' File_DestinationName_1; oDocument enters as Nothing and the checks below work on
            ' whatever GetDocument leaves in it.
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, oDocument, sDestination)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'On teste que le document est bien actif
            oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Instanciation du tableau contenant les signets que l'on souhaite tester dans un autre test
            Dim arrBookMark() As String = New String() {"e01", "s01", "s02"}
            ' Confirms bookmarks e01, s01 and s02 before hasCorrectWords reads s01 and s02, since
            ' that helper simply passes over a bookmark it does not find.
            oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, arrBookMark)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On teste qu'il contient les bons mots
            oReadyState = hasCorrectWords(Me.Resources, oDocument)
            ' hasCorrectWords returns ShowDialogAndStartAgain with a filled warning when a
            ' bookmark is too short, and that state is passed straight back to the caller.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw owindowsApplicationException
        Finally
            ' Only the local reference is cleared; the document stays open in Word.
            oDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function
#End Region

#Region "TestComplete "

    ''' <summary>
    ''' Shuts the exercise down in a fixed order: document-level settings are restored while the
    ''' working document is still open, the working file is closed, other documents are closed,
    ''' application-level settings are restored, and finally every file left in the working and
    ''' template folders is closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim oReadyState As AssignedUnit.ReadyState

        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            'Si le document est actif et que les taches communes n'ont pas fonctionnées, alors on ferme le document
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks fails with None, the files in both folders are closed before
                ' reporting; a failed close replaces the original state, otherwise the original
                ' non-Ok state is returned. Any other non-Ok state is returned without closing
                ' anything or restoring the user's settings.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme tous les fichiers
                    Dim oReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'On restaure les parametres Utilisateurs de Word
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'On ferme le document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'On ferme tous les autres documents
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If other documents cannot be closed the phase stops here, so the application
            ' settings are not restored and the folder files stay open.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'On restaure les parametres Utilisateurs de Word
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'On ferme tous les fichiers
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Last step; its failure state is returned even though both sets of user settings have
            ' already been restored by then.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oEx As Exception
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw owindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function
#End Region

#Region "hasCorrectWords"
    ''' <summary>Vérifie la taille minimale des signets s01 et s02 </summary>
    ''' <returns>Un readystate contenant un messageboxcontent si la taille minimale des mots des signets n'est pas respectée</returns>
    Private Function hasCorrectWords(ByVal resources As V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        ' One MessageBoxContent serves both bookmarks and is filled only on the failure path; on
        ' success the Ok state carries no message.
        Dim oMessageBoxContent As New V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasCorrectWords")
        Try

            ' Every bookmark in the document is visited but only s01 and s02 are tested, in the
            ' order Word enumerates them; the first one that is too short ends the method, so at
            ' most one warning is returned.
            For Each oBookmark As Microsoft.Office.Interop.Word.Bookmark In oDocument.Bookmarks
                If oBookmark.Name = "s01" Then
                    ' The threshold is the resource s01_TotalWords read as text; Convert.ToInt32
                    ' turns Nothing into 0, which no count is below, and throws on non-numeric
                    ' text, which the catch wraps with the HasCorrectWords number. Example: with
                    ' "20" and a range Word counts as 15 words, 15 < 20 and the warning is
                    ' returned; at 20 or more the loop moves on. Range.Words counts Word's own
                    ' word units, which include punctuation marks.
                    If oBookmark.Range.Words.Count < Convert.ToInt32(resources.GetStringValue("s01_TotalWords")) Then
                        With oMessageBoxContent
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = Windows.Forms.MessageBoxButtons.OK
                            .Icon = Windows.Forms.MessageBoxIcon.Warning
                        End With
                        System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectWords", "ShowDialogAndStartAgain")
                        ' ShowDialogAndStartAgain carries the warning (message General_Message_D,
                        ' title MessageBox_Title_Warning, OK button, warning icon) back through
                        ' PreTest.
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                    End If
                End If

                If oBookmark.Name = "s02" Then
                    ' Same test as for s01, compared against s02_TotalWords and using the same
                    ' message and title.
                    If oBookmark.Range.Words.Count < Convert.ToInt32(resources.GetStringValue("s02_TotalWords")) Then
                        With oMessageBoxContent
                            .Message = resources.GetStringValue("General_Message_D")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = Windows.Forms.MessageBoxButtons.OK
                            .Icon = Windows.Forms.MessageBoxIcon.Warning
                        End With
                        System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectWords", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                    End If
                End If

            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectWords", "Ok")

            ' Reached when neither bookmark is below its threshold, including when one or both are
            ' absent from the document.
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectWords")
            Throw
        Catch oEx As Exception
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification des mots des signets s01 et s02", oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_HasCorrectWords_Error
            System.Diagnostics.Trace.TraceError("Error : " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "hasCorrectWords")
            Throw owindowsApplicationException
        End Try

    End Function

#End Region

#Region "CorrectBlueParagraphs"

    ''' <summary>Vérifie que nous n'avons que un seul signe de ponctuation et un seul espace enter chaque corps de texte</summary>
    Private Function correctBlueParagraphs(ByVal obookmark As Microsoft.Office.Interop.Word.Bookmark, ByVal stext As String) As Boolean

        ' Index of the current period and the index just after it; the scan walks from period to
        ' period through the bookmark text.
        Dim iNextParagraph As Integer
        ' The first search starts at index 1, so a period at index 0 is never examined.
        Dim iStartParagraph As Integer = 1
        Dim sSubstringText As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "correctBlueParagraphs")

        Try
            'Récupérer la position du corps de texte suivant
            iNextParagraph = obookmark.Range.Text.IndexOf(".", iStartParagraph)
            ' With no period at all, IndexOf and LastIndexOf both give -1, so the loop guard
            ' compares 0 < -2, the loop is skipped and the method returns True.
            iStartParagraph = iNextParagraph + 1

            'Parcourt des textes du signet
            While iStartParagraph < obookmark.Range.Text.LastIndexOf(".") - 1

                ' A period is checked only while the index after it is below LastIndexOf minus 1;
                ' iNextParagraph + 2 is then below the last period's index, so the three-character
                ' Substring stays inside the text, and the last period itself is never checked.
                If iStartParagraph < obookmark.Range.Text.LastIndexOf(".") - 1 AndAlso iNextParagraph <> 0 Then
                    sSubstringText = obookmark.Range.Text.Substring(iNextParagraph, 3)
                    ' Not applies only to the first comparison, so the text fails when a period is
                    ' not followed by a space, or when the character after it is Chr(11). Example:
                    ' for "Ab. Cd. Ef." the periods at 2 and 6 give ". C" and ". E", both pass,
                    ' the next period is at 10, 11 is not below 9, and True is returned; "Ab.Cd.
                    ' Ef." fails at index 2 because ".C" is not ". ".
                    If Not Left(sSubstringText, 2) = ". " Or Right(sSubstringText, 1) = Chr(11) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "correctBlueParagraphs", "False")
                        Return False
                    End If
                End If

                ' The next search begins one past the period just checked, so consecutive periods
                ' such as ".." are visited one at a time.
                iNextParagraph = obookmark.Range.Text.IndexOf(".", iStartParagraph)
                iStartParagraph = iNextParagraph + 1

            End While

            TraceHelp.FinTrace(Me.GetType.ToString, "correctBlueParagraphs", "True")
            ' True means each examined period before the last was followed by a space and then by
            ' a character other than Chr(11).
            Return True

        Catch owindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "correctBlueParagraphs")
            Throw
        Catch oEx As Exception
            Dim owindowsApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction correctBlueParagraphs du point : " & Me.GetType.ToString, oEx)
            owindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x4107_correctBlueParagraphs_Error
            System.Diagnostics.Trace.TraceError("Error : " & owindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "correctBlueParagraphs")
            Throw owindowsApplicationException
        End Try

    End Function
#End Region

End Class
