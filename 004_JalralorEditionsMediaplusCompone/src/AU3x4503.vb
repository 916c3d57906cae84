' Runs one Word exercise through the host's phases. PreInit checks the application, empties the
' template folder and captures user settings. Init copies the exercise files, opens the working
' document and saves document settings. PreTest checks that the learner's document still has the
' expected bookmarks and a single four-column table. Test grades row 2 of that table into a
' Result, and TestComplete restores settings and closes files. The settings captured in PreInit
' are reused by Init and TestComplete, so PreInit must run first.
Friend Partial Class AU3x4503
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Variables globales "

    ''' <summary>
    ''' Holds the settings object returned by SaveParamApplication in PreInit. Init hands it to
    ''' SaveParamDocument, and TestComplete restores both document and application settings from it,
    ''' so it stays Nothing until PreInit has completed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error codes stored in ErrorNumber when a method wraps an unexpected exception. Each catch
    ''' block below picks the value named after its own method, so the logged number shows where the
    ''' failure arose; the values must stay distinct.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4503_PreInit_Error = 2021564
        AU3x4503_Init_Error = 2021565
        AU3x4503_InitComplete_Error = 2021566
        AU3x4503_PreTest_Error = 2021567
        AU3x4503_Test_Error = 2021568
        AU3x4503_TestComplete_Error = 2021569
        AU3x4503_InsertOK_Error = 2021570
        AU3x4503_IsBookmarkOK503_Error = 2021571
        AU3x4503_isTableOk503_Error = 2021572
    End Enum

#End Region

#Region " Constructeur "

    Public Sub New()

    End Sub

#End Region

#Region " Propriétés "

#Region " Propriétés obligatoires "

    ' ---------------------------------------------------------------------------------
    ' Vous devez utilisez cette clé GUID dans les différents fichiers
    ' (Assembly, Sommaire XML, Aide html, chm)
    ' ---------------------------------------------------------------------------------
    Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#Region " Propriétés optionnelles "

    ''' <summary>
    ''' Reinterprets the inherited pioPaths field as the Word component's Paths type. The setter
    ''' writes that same field, so if pioPaths ever holds an object of another type, the getter's
    ''' DirectCast throws InvalidCastException.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return (DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths))
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region " Méthodes "

#Region " Méthodes obligatoires "

#Region " Méthodes ré-implémentant des méthodes existantes "

#End Region

#Region " Méthodes spécifiques "

#End Region

#End Region

#Region " Méthodes optionnelles "

#Region " Méthodes ré-implémentant des méthodes existantes "

    ''' <summary>
    ''' Phase de pré - initialisation du point de saisie. 
    ''' </summary>
    ''' <returns>ReadyState.</returns>
    ''' <remarks>Cette fonction est appelée par la CT avant la phase d'initialisation du point de saisie.
    ''' Cette fonction permet de gérer des événements spécifiques. Exemple: désactivation de la coloration syntaxique.
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every return and every throw below calls FinTrace first, so each DebutTrace is matched
        ' by exactly one closing trace entry whatever the exit path.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Test si l'application est installée.
            ' ---------------------------------------------------------------------------
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The installation check runs before anything touches the disk, and a non-Ok state is
            ' returned as it is. Only on Ok does the method empty the template folder, run the
            ' common tasks and capture user settings into pioUserParameters. Emptying the folder
            ' here means Init's later copy into it starts from an empty folder.
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            ' Vider le répertoire Template pour les traitements liés à la class Office.V2007.Word.Component.FilesManager.
            ' -----------------------------------------------------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Traitements communs.
            ' ---------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarder tous les paramètres utilisateur.
            ' ---------------------------------------------------------------------------
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException raised by a helper already carries its own error
            ' number, so it is rethrown unchanged instead of being wrapped a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' On remonte l'exception.
            Throw
        Catch exp As Exception

            ' Création de l'exception
            ' -----------------------
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            ' Any other exception is wrapped with the PreInit code, logged through
            ' Trace.TraceError and thrown, with the original kept as the inner exception.
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_PreInit_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ovrException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class then supplies the returned ready
        ' state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Prepares the working files and opens the learner's document. It depends on PreInit having
    ''' emptied the template folder and filled pioUserParameters.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside the Try so that Finally can drop the reference whether opening succeeds
        ' or fails.
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Création du template
            ' ---------------------------------------------------------------------------
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' First copy: only the file named by File_SourceName_1 is copied from SourceFilePath
            ' into the folder given by Paths(Resources), under the name File_DestinationName_1.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest and TestComplete rebuild this destination from the same Paths(Resources)
            ' expression. All three places must keep computing it the same way, or the later
            ' phases look in a different folder.
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            Dim oFileInfos As Client.Plugin.Base.Component.FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copier le fichier du répertoire Source dans le répertoire Ressources.
            ' ---------------------------------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Copier tous les fichiers du répertoire Ressources (Paths.InputFile) dans Paths.Template.
            ' ---------------------------------------------------------------------------------------
            Dim oFolderInfosAll As New Client.Plugin.Base.Component.FolderInfos
            ' Second copy: a FolderInfos with no file entries, reading from the same
            ' SourceFilePath as the first copy and writing into the template folder that PreInit
            ' emptied.
            oFolderInfosAll.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfosAll.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosAll)

            ' Ouvrir le fichier de travail du niveau 1.
            ' ---------------------------------------------------------------------------------------
            Dim iDocument As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
            ' The path combines the first copy's destination folder with its destination name, so
            ' Word opens the renamed copy and never the source file; GetFullPath turns it into an
            ' absolute path.
            Dim strFullFilePath As String = IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1")))
            oDocument = iDocument.Open(strFullFilePath)
            oDocument.Activate()
            If Not oDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Sauvegarde des paramètres Document
            ' ---------------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            ' Traitements finaux
            ' ------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' On remonte l'exception
            Throw
        Catch exp As Exception

            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_Init_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ovrException

        Finally
            ' Only the local reference is cleared; the code does not close the document, which
            ' stays open in Word for the learner.
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' With no open document nothing changes and the base ready state is returned.
            ' Otherwise the active window is put in print layout and the active document is saved
            ' with that view.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' Affichage en page entière.
                ' --------------------------------------------------------
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' On remonte l'exception
            Throw
        Catch exp As Exception

            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            ' This phase reuses the initialization message text but tags the InitComplete code, so
            ' only the error number tells the two phases apart in the log.
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_InitComplete_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ovrException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Validates the learner's document before grading. The first check that returns a state other
    ''' than Ok ends the method with that state, so each later check runs only on a document the
    ''' earlier ones accepted.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The same variable is handed to GetDocument and then to every later check; Finally clears
        ' the local reference.
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Try

            ' Traitements Communs
            ' ---------------------------------------------------------------------------------------
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The common tasks come first; a non-Ok state here stops the method before Word is
            ' activated or the document is looked up.
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Activer Word.
            ' -----------------------------------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            ' Récupère le document actif de l'application.
            ' ----------------------------------------------------------------------
            Dim strFullFilePath As String = IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
            ' GetDocument is given the path Init opened, Paths(Resources) plus
            ' File_DestinationName_1. The two expressions must be built the same way for the
            ' lookup to find the working file.
            objReadyState = My.Component.PreTest.GetDocument(Me.Resources, oDocument, strFullFilePath)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie que le document est bien celui attendu.
            ' ----------------------------------------------------------------------
            objReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie la présence du marque page «e01».
            ' ----------------------------------------------------------------------
            Dim strSignets() As String = {"e01"}
            ' The shared helper receives an array of names; only e01 is listed here. The s01 to
            ' s04 group is handled separately by IsBookmarkOK503 because its rule differs.
            objReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, strSignets)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie la présence des marque page «s01, s02, s03 s04 ».
            ' ----------------------------------------------------------------------
            objReadyState = IsBookmarkOK503(Me.Resources, oDocument)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Vérifie la structure du tableau.
            ' ----------------------------------------------------------------------
            objReadyState = isTableOk503(Me.Resources, oDocument)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' On remonte l'exception
            Throw
        Catch exp As Exception

            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_PreTest_Error

            ' Ajout d'information
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ovrException

        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed; the base implementation supplies the returned state.
        Return MyBase.PreTest

    End Function

#Region "QI 503"

    ''' <summary>
    ''' Returns Ok when the document has exactly one table with four columns, at least two rows and
    ''' a full grid of cells. Otherwise it returns ShowDialogAndStartAgain with the
    ''' General_Message_D warning. Rows are only bounded below here, while Test later requires
    ''' exactly three, so a four-row table passes this check and is then graded 0.
    ''' </summary>
    Private Function isTableOk503(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Used only to probe access to each column, and released in Finally.
        Dim myColumn As Microsoft.Office.Interop.Word.Column = Nothing
        Dim MessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isTableOk503")
        Try

            ' L'index 1 correspond au premier tableau du document.
            Dim intTableIndex As Integer = 1

            ' Ce contrôle est à réaliser si l'utilisateur a inséré ou supprimé une ligne ou une colonne.
            ' --------------------------------------------------------------------
            ' Vérifier qu'il y a un seul tableau
            If oDocument.Tables.Count <> 1 Then
                ' Both a document with no table and one with two or more tables land here. This
                ' count check also guarantees that Tables.Item(1) exists for the checks that
                ' follow.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                With MessageContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour Nombre de tableau: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            ' Vérifier le nombre de lignes et de colonnes
            If oDocument.Tables.Item(intTableIndex).Columns.Count <> 4 Or _
                    oDocument.Tables.Item(intTableIndex).Rows.Count < 2 Or _
                    oDocument.Tables.Item(intTableIndex).Range.Cells.Count <> (oDocument.Tables.Item(intTableIndex).Columns.Count * oDocument.Tables.Item(intTableIndex).Rows.Count) Then
                ' The three conditions are joined with Or, which evaluates all of them. A regular
                ' grid has exactly Columns × Rows cells, so merged or split cells are caught.
                ' Example: 4 columns and 3 rows need 12 cells; merging two cells in one row leaves
                ' 11 and the table is rejected. A 4 × 1 table fails the row minimum instead.
                MessageContent = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                With MessageContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour Structure du tableau: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If

            ' S'assurer que les quatre colonnes existent toujours
            Try
                Dim i As Integer
                ' Fetches columns 1 to 4 one by one. Any exception raised while doing so is
                ' treated as a malformed table and turned into the same warning, rather than
                ' reaching the outer handler that would wrap it as an error.
                For i = 1 To 4
                    myColumn = oDocument.Tables.Item(intTableIndex).Columns.Item(i)
                Next i
            Catch ex As Exception
                ' This branch fills the MessageContent created at the top of the method rather
                ' than building a new one.
                With MessageContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour Structure des colonnes: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End Try

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503", "Ok")
            ' Reached only when the count, the grid and the column access checks all passed.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503")
            ' On remonte l'exception
            Throw
        Catch exp As Exception
            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isTableOk503 du point : " & Me.GetType.ToString, exp)
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_isTableOk503_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503")
            Throw ovrException

        Finally
            myColumn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checks the bookmarks s01 to s04 and returns either Ok or ShowDialogAndStartAgain with the
    ''' General_Message_D warning.
    ''' </summary>
    Private Function IsBookmarkOK503(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objMessageContent As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsBookmarkOK503")
        Try

            '' Vérifier la présence des marque page «s01, s02, s03 s04 ».
            '' ----------------------------------------------------------------------
            If oDocument.Bookmarks.Exists("s01") = False And _
                 oDocument.Bookmarks.Exists("s02") = False And _
                 oDocument.Bookmarks.Exists("s03") = False And _
                 oDocument.Bookmarks.Exists("s04") = False Then
                ' The four tests are joined with And, so this branch runs only when none of the
                ' bookmarks exists. Example: if only s03 remains, its term is False, the whole
                ' condition is False, and the method returns Ok.
                With objMessageContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                System.Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK503", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMessageContent)
            End If

            System.Diagnostics.Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK503", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK503")
            ' On remonte l'exception
            Throw
        Catch exp As Exception
            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsBookmarkOK503 du point : " & Me.GetType.ToString, exp)
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_IsBookmarkOK503_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK503")
            Throw ovrException

        End Try

    End Function

#End Region
    ''' <summary>
    ''' Phase du test.
    ''' </summary>
    ''' <param name="result">Classe contenant le score, le message (renvoyés par la fonction Test), et Elapsedtime (renseigné dans CT).</param>
    ''' <returns>Hook Ok si tout se passe bien, Hook erreur dans les autres cas.</returns>
    ''' <remarks>
    ''' Si un message est renvoyé, il sera directement affiché à l'écran par la Content Team.
    ''' En cas d'erreur constatée, retourner un hook net en erreur en levant une exception si besoin.
    ''' </remarks>
    Public Overrides Function Test(ByRef [result] As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim strResult As String = ""

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result replaces whatever the caller passed in, so no score or message from an
        ' earlier call survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Récupère le document actif de l'application.
        ' ----------------------------------------------------------------------
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            '' Vérifier si le tableau comporte 3 lignes.
            '' ----------------------------------------------------------------------
            If oDocument.Tables.Item(1).Range.Rows.Count <> 3 Then
                ' A wrong answer still returns an Ok ready state; the failure shows only through
                ' Score 0 and the message. For Html_Response_A, #1 is replaced by the actual row
                ' count, so a four-row table yields the text with 4 in place of #1.
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_A").Replace("#1", oDocument.Tables.Item(1).Range.Rows.Count.ToString())
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Vérifier si la cellule 2/1 est vide.
            '' ----------------------------------------------------------------------
            strResult = oDocument.Tables.Item(1).Columns.Item(1).Cells.Item(2).Range.Text.ToString()
            ' Columns.Item(n).Cells.Item(2) is the row 2 cell of column n. Word ends a cell's text
            ' with a paragraph mark and an end-of-cell marker, which are cut off here. An empty
            ' cell's text has length 2 and becomes an empty string; a cell showing abc has length
            ' 5 and becomes abc.
            strResult = strResult.Substring(0, strResult.Length - 2)

            ' Column 1 of row 2 must stay empty; any remaining text gives Html_Response_F.
            If strResult.ToLower <> "" Then
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Vérifier si la cellule 2/2 est renseignée.
            '' ----------------------------------------------------------------------
            strResult = oDocument.Tables.Item(1).Columns.Item(2).Cells.Item(2).Range.Text.ToString()
            strResult = strResult.Substring(0, strResult.Length - 2)

            ' The empty test comes before the content test, so an empty cell gets Html_Response_B
            ' rather than the mismatch message.
            If strResult.ToLower = "" Then
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier le contenu de la cellule 2/2.
            ' ----------------------------------------------------------------------
            strResult = oDocument.Tables.Item(1).Columns.Item(2).Cells.Item(2).Range.Text.ToString()
            ' The same cell is read and trimmed again before the content comparison.
            strResult = strResult.Substring(0, strResult.Length - 2)

            ' Both sides are lower-cased, so case is ignored. Example: if Var_Cell2-2 held Total,
            ' a cell with TOTAL would pass, while Totals would fail and be quoted back through #1
            ' in Html_Response_D.
            If strResult.ToLower <> Resources.GetStringValue("Var_Cell2-2").ToLower Then
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_D").Replace("#1", strResult)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Vérifier si la cellule 2/3 est renseignée.
            '' ----------------------------------------------------------------------
            strResult = oDocument.Tables.Item(1).Columns.Item(3).Cells.Item(2).Range.Text.ToString()
            strResult = strResult.Substring(0, strResult.Length - 2)

            ' Column 3 follows the same two-step pattern: an empty cell gives Html_Response_C, and
            ' a mismatch with Var_Cell2-3 gives Html_Response_E quoting the trimmed text.
            If strResult.ToLower = "" Then
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier le contenu de la cellule 2/3.
            ' ----------------------------------------------------------------------
            strResult = oDocument.Tables.Item(1).Columns.Item(3).Cells.Item(2).Range.Text.ToString()
            strResult = strResult.Substring(0, strResult.Length - 2)

            If strResult.ToLower <> Resources.GetStringValue("Var_Cell2-3").ToLower Then
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_E").Replace("#1", strResult)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Runs last, only after the row count and all three cells of row 2 are correct; a
            ' False result scores 0 with Html_Response_G.
            If InsertOK(oDocument) = False Then
                [result].Score = 0
                [result].Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when every check above passed; the message is the
            ' HtmlWellDone text from the resources.
            [result].Score = 100
            [result].Message = Me.Resources.HtmlWellDone

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' On remonte l'exception.
            Throw
        Catch exp As Exception
            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_Test_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ovrException

        Finally
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the learner's environment after grading. Steps run in a fixed order and the first
    ''' non-Ok state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Traitements Communs.
            ' ---------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A None state from CommonTasks triggers a cleanup of the working and template folders
            ' before returning; if that cleanup is not Ok, its own state is returned instead. Any
            ' other non-Ok state is returned directly, with no cleanup.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If objCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restauration des paramètres du document.
            ' ----------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' Fermeture du fichier de travail du niveau 1.
            ' ----------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture des Autres fichiers
            '-----------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Order matters here. Document settings are restored while the working file is still
            ' open, then the level-1 working file is closed, then the other files. Application
            ' settings are restored only after CloseOtherFiles returns Ok, so a non-Ok state here
            ' returns with them unrestored.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restauration des paramètres applicatifs.
            ' ---------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Nettoyage des documents et All Class.
            ' ---------------------------------------------------------------------------------
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Final cleanup of the working and template folders. A non-Ok state is returned;
            ' otherwise the base class supplies the result.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch exp As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' On remonte l'exception
            Throw
        Catch exp As Exception

            ' Création de l'exception
            '
            Dim ovrException As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            ovrException.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4503.enuExceptionNumber.AU3x4503_TestComplete_Error
            ' Ajout d'information
            '
            System.Diagnostics.Trace.TraceError("Error : " & ovrException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ovrException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region " Méthodes spécifiques "

#End Region

#End Region

#End Region

#Region " Evènements "

#Region " Evènements propres aux contrôles d'une Window "

#End Region

#End Region

End Class
