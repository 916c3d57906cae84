' Runs a Word-based unit through the lifecycle stages of its base manager. PreInit checks
' prerequisites, empties the template folder and saves the application settings. Init copies three
' named files into the working folder and the source files into the template folder, then opens
' the master document. InitComplete inserts the other two files as subdocuments at bookmarks and
' saves the master. PreTest checks the document, its bookmarks and its tables of contents, and
' TestComplete restores the settings and closes the files. The field pioUserParameters carries
' state from PreInit through Init to TestComplete, so PreInit must run first, and each stage wraps
' unexpected exceptions in a WindowsApplicationException tagged with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Friend Class AU3x4818
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enumerations "
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions; members after the first take consecutive
    ''' values, so Init_Error is one above PreInit_Error and EntryIndexOK_Error is six above it, and
    ''' inserting or reordering members changes the numbers that get reported.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4818_PreInit_Error = 2022063
        AU3x4818_Init_Error
        AU3x4818_InitComplete_Error
        AU3x4818_PreTest_Error
        AU3x4818_Test_Error
        AU3x4818_TestComplete_Error
        AU3x4818_EntryIndexOK_Error
    End Enum
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths so that code in this class sees the Word component type, which offers
    ''' FullTemplatePath; Paths(Me.Resources) elsewhere calls the default member of the returned
    ''' object with the resources and gives the working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property
    ''' <summary>
    ''' Office settings captured by SaveParamApplication in PreInit, extended by SaveParamDocument
    ''' in Init and given back in TestComplete; it stays Nothing if PreInit returned early or failed
    ''' before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The trace is closed on every exit path, including early returns and both catch blocks,
        ' so start and end entries stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Avant de faire les vérifications de l'unité affectée on vérifie 
            ' que les vérifications standards doivent avoir été passées
            Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Ok is returned unchanged so the caller learns why; in that case
            ' the template folder is not emptied and no settings are saved.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            ' * On supprime tous les fichiers du dossier des modèles
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' * Méthode permettant d'effectuer les taches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' * On sauvegarde les paramètres de lapplication office
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException already carries its
            ' number and message, so it is rethrown as is rather than wrapped twice.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As System.Exception
            ' Any other failure is wrapped with the PreInit number and logged, so callers only
            ' ever receive WindowsApplicationException from this stage.
            Dim NewException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), oException)
            NewException.ErrorNumber = enuExceptionNumber.AU3x4818_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", NewException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class decides the final state.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing so the Finally block can clear it even when the copy or Open fails
        ' first.
        Dim oWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFols As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oFol1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFol2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            ' * Préparation des fichiers à copier dans le répertoire principal
            oFol1 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' oFol1 lists three source and destination name pairs read from resources, so each
            ' file can be renamed during the copy; for example File_SourceName_1 from the source
            ' folder arrives in the working folder as File_DestinationName_1.
            oFol1.SourceFolder = Paths.SourceFilePath
            oFol1.DestinationFolder = Paths(Me.Resources)

            oFols = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFol1.FileInfosList.Add(oFols)
            oFols = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_2"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))
            oFol1.FileInfosList.Add(oFols)
            oFols = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_3"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_3"))
            oFol1.FileInfosList.Add(oFols)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFol1)

            ' * Copier tous les fichiers sources dans le dossier complet
            oFol2 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The template folder was emptied in PreInit, so after this copy it holds only what
            ' FileCopy brings from the source folder; oFol2 is given no file list.
            oFol2.SourceFolder = Paths.SourceFilePath
            oFol2.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFol2)

            ' * On ouvre le document maitre
            oWordDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFol1.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The master is the working-folder copy named by File_DestinationName_1, not the
            ' source file; activating it makes it the ActiveWindow that is maximized here and the
            ' ActiveDocument that InitComplete edits.
            oWordDoc.Activate()
            If Not oWordDoc Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' * On sauvegarde les paramètres du document 1
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' * Méthode permettant d'effectuer les taches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oException As System.Exception
            Dim NewException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            NewException.ErrorNumber = enuExceptionNumber.AU3x4818_Init_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewException
        Finally
            ' References to the COM document and the copy descriptors are dropped on both success
            ' and failure; the document itself stays open in Word for the next stages.
            oFol1 = Nothing
            oFols = Nothing
            oFol2 = Nothing
            oWordDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Only after the master is open and the document settings are saved does the base Init
        ' run.
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' All edits depend on Word having at least one open document; with none, the stage
            ' skips them and still returns the base state.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Bookmark t02 marks where the second file goes, and master view is set before
                ' Subdocuments.AddFromFile inserts at the selection.
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t02")
                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdMasterView
                ' Setting Word's open directory to the working folder lets AddFromFile take the
                ' bare destination names of the files Init copied there.
                My.Component.ApplicationManager.Application.ChangeFileOpenDirectory(Paths(Me.Resources))
                ' Conversion prompts are off and all passwords are empty, so the insertion runs
                ' without Word asking the user anything.
                My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Name:=CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"), ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="", PasswordTemplate:="", Revert:=False, WritePasswordDocument:="", WritePasswordTemplate:="")

                ' The third file goes in at bookmark t03, after the second file inserted at t02,
                ' so the subdocuments follow the order of their resource keys.
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t03")
                My.Component.ApplicationManager.Application.Selection.Range.Subdocuments.AddFromFile(Name:=CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_3"), ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="", PasswordTemplate:="", Revert:=False, WritePasswordDocument:="", WritePasswordTemplate:="")

                ' Returning to print view and jumping to the end of the story leaves the master in
                ' normal layout before the table of contents is rebuilt.
                My.Component.ApplicationManager.Application.ActiveWindow.ActivePane.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.Selection.EndKey(Unit:=Microsoft.Office.Interop.Word.WdUnits.wdStory)

                ' Updating after both insertions lets the first table of contents take in the
                ' subdocuments' headings; if the document has no table of contents, Word raises an
                ' error that is wrapped with the InitComplete number.
                My.Component.ApplicationManager.Application.ActiveDocument.TablesOfContents(1).Update()

                ' The cursor is left at bookmark t01, the undo history is cleared so the setup
                ' edits cannot be undone, and the master is saved together with its subdocument
                ' links.
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")
                My.Component.ApplicationManager.Application.ActiveDocument.UndoClear()
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As System.Exception
            ' This message matches the one in Init; only the error number tells the two stages
            ' apart.
            Dim NewException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            NewException.ErrorNumber = enuExceptionNumber.AU3x4818_InitComplete_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oClsReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim lstrBookmark() As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Checks run in a fixed order and stop at the first state that is not Ok, returning it
            ' to the caller; the common tasks come before Word is activated.
            oClsReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oClsReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oClsReadyState
            End If

            ' On lance l'application : activation de l'instance déjà lancée ou bien création de l'instance lancée
            My.Component.ApplicationManager.Activate()

            ' On test la présence du document 1
            oClsReadyState = My.Component.PreTest.GetDocument(Me.Resources, oWordDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The document checks after this one are passed the oWordDoc variable given to
            ' GetDocument, which looks for the master by its full path in the working folder.
            If oClsReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oClsReadyState
            End If

            ' On test la présence du document actif
            oClsReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oWordDoc)
            ' A master that is found but not the active document stops the stage here, before any
            ' bookmark is read.
            If oClsReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oClsReadyState
            End If

            ' On verifie la présence des signets dans le document M
            ReDim lstrBookmark(5)

            ' ReDim with upper bound 5 gives six slots, indexes 0 to 5: two fixed names, e01 and
            ' e02, and four names read from resources, all filled before IsBookmarkOK is called.
            lstrBookmark(0) = "e01"
            lstrBookmark(1) = "e02"
            lstrBookmark(2) = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_NameBookmark")
            lstrBookmark(3) = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_NameBookmark1")
            lstrBookmark(4) = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_NameBookmark2")
            lstrBookmark(5) = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_NameBookmark3")

            ' The whole array is checked in one call, and its returned state decides whether the
            ' stage goes on.
            oClsReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oWordDoc, lstrBookmark)

            If oClsReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oClsReadyState
            End If

            ' On vérifie le nombre de Table des matières
            oClsReadyState = My.Component.PreTest.CountTableOfContents(Me.Resources, oWordDoc)

            ' The count of tables of contents is checked last, after the bookmarks are known to
            ' exist.
            If oClsReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oClsReadyState
            End If


        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oException As System.Exception
            Dim NewException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            NewException.ErrorNumber = enuExceptionNumber.AU3x4818_PreTest_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewException
        Finally
            oWordDoc = Nothing
        End Try
        ' When every check returns Ok, the base PreTest result is returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oClsReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Any state from the common tasks other than Ok ends the stage without restoring
            ' settings; only a None state first closes every file in the working and template
            ' folders.
            oClsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oClsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' With None, a failed close returns the close state instead, and otherwise the
                ' original None state is returned below.
                If oClsReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oClsReadyState
            End If
            ' On restaure les parametres de la prè-initialisation du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            ' On ferme le document maitre M
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' On ferme les fichiers ouverts restant
            oClsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' By this point the document settings have been restored and the master, index 1,
            ' closed; a failure closing the remaining files returns here, before the application
            ' settings are restored.
            If oClsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oClsReadyState
            End If

            ' Application settings go back only after all documents are closed, so they are
            ' restored to the Office application rather than applied to an open document.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' The same folder sweep as in the None branch, run as the final step so that no file
            ' from either folder stays open.
            oClsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oClsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oClsReadyState
            End If


        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oException As System.Exception
            Dim NewException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            NewException.ErrorNumber = enuExceptionNumber.AU3x4818_TestComplete_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ' Cette fonction vérifie la présence d'index dans le document considéré
    Private Function EntryIndexOK(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Integer
        ' Counts index-entry fields whose code text contains either the Var_IndexEntry or the
        ' Var1_IndexEntry resource string; a document with no fields gives 0.
        Dim i As Integer
        Dim iCountEntry As Integer = 0
        ' Trace.Indent nests the later trace output of this function under its header line.
        Trace.WriteLine("DEBUT function EntryIndexOK")
        Trace.Indent()
        Try
            ' Test sur la présence d'index dans les doc secondaires
            For i = 1 To oDocument.Fields.Count
                ' Word fields are numbered from 1, hence the loop bounds; both sides are lowered
                ' so the match ignores case, and AndAlso skips the text search for fields of other
                ' types. For three fields, an entry containing Var_IndexEntry, an entry containing
                ' neither string and a table of contents field, the count is 1, and a field
                ' containing both strings is still counted once.
                If oDocument.Fields(i).Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldIndexEntry AndAlso (Not oDocument.Fields(i).Code.Text.ToLower.IndexOf(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_IndexEntry").ToLower) = -1 Or Not oDocument.Fields(i).Code.Text.ToLower.IndexOf(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var1_IndexEntry").ToLower) = -1) Then
                    iCountEntry += 1
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "EntryIndexOK", "iCountEntry")

            ' The count is returned to the caller.
            Return iCountEntry
        Catch oWindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "EntryIndexOK")
            Throw
        Catch oException As System.Exception
            Dim NewException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction EntryIndexOK du point : " & Me.GetType.ToString, oException)
            ' Failures in the field scan are wrapped with their own number, separate from the
            ' stage numbers.
            NewException.ErrorNumber = enuExceptionNumber.AU3x4818_EntryIndexOK_Error
            Trace.TraceError("Error : " & NewException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "EntryIndexOK")
            Throw NewException
        End Try
    End Function
End Class
