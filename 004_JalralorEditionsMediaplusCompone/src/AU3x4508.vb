' Runs one graded Word exercise as a series of stages, from setup through grading to cleanup.
' PreInit checks that the host application is installed, empties the template folder and saves the
' user's application settings. Init copies the exercise files, opens the copied document maximized
' and saves the document settings. InitComplete switches to print view and saves. PreTest checks
' the document's structure, and Test scores the first table's first row for centred alignment.
' TestComplete restores both sets of settings and closes the files. Every stage rethrows
' WindowsApplicationException unchanged and wraps any other error with its own error number.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

'''<summary>
''' Cette assigned unit vérifie la mise en forme d'un tableau dans un document word,
''' elle va exécuter le traitement suivant : 
''' 1 - Copie les fichiers sources
''' 2 - Ouvre le document word à analyser, pour vérification
''' 3 - Vérifie l'alignement vertical et horizontal de la première ligne du premier tableau.
''' </summary>
''' <remarks>
''' cf. Documentation technique/Enoncé de l’assigned unit 3.x.4508
''' </remarks>
Friend Class AU3x4508
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region " Fields "
    ''' <summary>
    ''' Filled only by PreInit, then passed to SaveParamDocument in Init, to IsNumberparagraphOK in
    ''' PreTest and to both Restore calls in TestComplete, so PreInit must finish before those
    ''' stages run. If PreInit returns early it is never assigned and stays Nothing.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region
    ''' <summary>
    ''' Holds one consecutive code per stage, from 2021659 for PreInit to 2021664 for TestComplete.
    ''' A stage copies its code into ErrorNumber only when it wraps an exception that is not already
    ''' a WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4508_PreInit_Error = 2021659
        AU3x4508_Init_Error = 2021660
        AU3x4508_InitComplete_Error = 2021661
        AU3x4508_PreTest_Error = 2021662
        AU3x4508_Test_Error = 2021663
        AU3x4508_TestComplete_Error = 2021664
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths field on every read and writes straight back to it, so this
    ''' class and its base share one paths object. Paths(Resources) calls the indexed Item member,
    ''' and FullTemplatePath gives the separate template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Any check that is not OK returns before the folder is emptied or the settings are saved.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Si il y a une erreur lancée par la fct cette erreur va être remonté, si il n'y a pas d'erreur lancée
            'cette fct retourne le state 0 sinon le state 1
            Dim intState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips the settings save, so pioUserParameters stays unset for the
            ' later stages.
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return intState
            End If
            ' Clears the template folder before Init copies files into it, so each run starts with
            ' only the files it copies itself.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw rethrows the same exception, and the trace is closed first because
            ' control leaves the method here.
            Throw
        Catch ex As Exception
            ' Wraps any other error with the class name and keeps the original as the inner
            ' exception, so callers only see WindowsApplicationException.
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            myEx.ErrorNumber = CInt(AU3x4508.enuExceptionNumber.AU3x4508_PreInit_Error)
            System.Diagnostics.Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base class decides the final ready state only when no early return or exception
        ' happened.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the files, opens the copy rather than the source, and then records the document
    ''' settings, which need the document to be open.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim Doc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim Infos As FileInfos = Nothing
        Dim FolderInfos As FolderInfos = Nothing
        Dim FolderInfosFiles As FolderInfos = Nothing
        Try
            ' This first descriptor copies one file, named File_SourceName_1 in the source folder
            ' and File_DestinationName_1 in the working folder Paths(Resources). PreTest later
            ' opens that same copy.
            FolderInfos = New FolderInfos
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)
            Infos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(Infos)
            FileSystem.FileCopy(FolderInfos)

            ' This second descriptor targets the template folder and has no FileInfos added to its
            ' list.
            FolderInfosFiles = New FolderInfos
            FolderInfosFiles.SourceFolder = Paths.SourceFilePath
            FolderInfosFiles.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(FolderInfosFiles)

            'Ouverture des fichiers :
            Doc = My.Component.ApplicationManager.Application.Documents.Open( _
                                                        FileName:=System.IO.Path.GetFullPath( _
                                                                System.IO.Path.Combine(FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The document is activated so that ActiveWindow, maximized next, and ActiveDocument,
            ' used by later stages, point to this copy.
            Doc.Activate()

            If Doc IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramètres utilisateur pour le document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Configure l'affichage du document principal 
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation" & _
                                                        " de la classe : " & Me.GetType().ToString, ex)
            myEx.ErrorNumber = CInt(AU3x4508.enuExceptionNumber.AU3x4508_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw myEx
        Finally
            ' Runs on success and on both error paths, so the method keeps no reference to the
            ' descriptors or the Word document after it returns.
            FolderInfos = Nothing
            Infos = Nothing
            FolderInfosFiles = Nothing
            Doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Only acts when Word has at least one open document, so ActiveWindow and
            ' ActiveDocument are looked up only when there is a document to look them up on.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Global.Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                ' Saves the active document through the _Document interface.
                CType(My.Component.ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation" & _
             " de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = CInt(AU3x4508.enuExceptionNumber.AU3x4508_InitComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check runs only if the one before it returned OK. The first state that is not OK goes
    ''' back to the caller unchanged, so later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim Doc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim intState As ReadyState
            Dim intStateTest As ReadyState
            Dim Bookmarks() As String

            'Tâches communes; renvoie 1 si ok, 0 sinon. Si lancement d'erreur, la classe fille arrête le traitement
            'et un écran d'erreur est créé par la classe de base
            intStateTest = My.Component.PreTest.CommonTasks(Resources)
            If intStateTest.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return intStateTest
            End If

            ' ------------- TRAVAIL EFFECTUE PAR LE CONCEPTEUR ------------

            'Active l'application si elle n'est pas active, par défaut cliquer sur Non
            'pour ne pas enregistrer les modifications apportées au document
            'OPTIONNEL
            My.Component.ApplicationManager.Activate()
            ' Locates the copied file by the same path Init used to open it. The later checks
            ' receive the same Doc variable.
            intStateTest = My.Component.PreTest.GetDocument(Resources, Doc, _
                                            System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                            Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If intStateTest.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return intStateTest
            End If

            'Vérifie si le document actif est valide, si 1 alors le fichier est valide.
            intState = My.Component.PreTest.IsDocumentActive(Resources, Doc)
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return intState
            End If

            'Test sur le nombre de paragraphes, vérification du contenu de la première cellule
            intState = My.Component.PreTest.isTableOk(Resources, Doc, 1, 1, 3, 3, 9)
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return intState
            End If

            'Vérifie si le document contient les paragraphes numérotés qu'on veut exploiter
            'paramètres dans l'ordre du niveau, le numéro.
            intState = My.Component.PreTest.IsNumberparagraphOK(Resources, Doc, pioUserParameters)
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return intState
            End If

            ' New String(0) sets the upper bound to 0, so the array holds exactly one bookmark
            ' name, "e01".
            Bookmarks = New String(0) {"e01"}
            intState = My.Component.PreTest.IsBookmarkOK(Resources, Doc, Bookmarks)
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return intState
            End If

            ' ------------- FIN DU TRAVAIL EFFECTUE PAR LE CONCEPTEUR ------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test" & _
                                " de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = CInt(AU3x4508.enuExceptionNumber.AU3x4508_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw myEx
        Finally
            ' Drops the document reference on every exit path. Test gets the document again from
            ' ActiveDocument.
            Doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A new Result is created before anything else, so the caller's ByRef result is always
        ' replaced, even when grading later throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        doc = My.Component.ApplicationManager.Application.ActiveDocument
        ' Both alignments are read from the first row of the first table; Word collections start
        ' at 1. Because And does not short-circuit, both parts of the first condition are always
        ' evaluated. Both wrong gives A, vertical only wrong gives B, horizontal only wrong gives
        ' C, otherwise the score is 100. Example: cells centred vertically but the paragraph
        ' left-aligned makes the first test false and the second false, so the third gives C. If
        ' the row's paragraphs are mixed, Word reports the alignment as undefined, which is not
        ' centred.
        Try
            ' ------------- TRAVAIL EFFECTUE PAR LE CONCEPTEUR ------------

            If doc.Tables(1).Rows(1).Cells.VerticalAlignment <> Global.Microsoft.Office.Interop.Word.WdCellVerticalAlignment.wdCellAlignVerticalCenter And doc.Tables(1).Rows(1).Range.ParagraphFormat.Alignment <> Global.Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A wrong answer is still a finished grading, so the state is OK with score 0.
                ' Only exceptions report a failure.
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            ElseIf doc.Tables(1).Rows(1).Cells.VerticalAlignment <> Global.Microsoft.Office.Interop.Word.WdCellVerticalAlignment.wdCellAlignVerticalCenter Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            ElseIf doc.Tables(1).Rows(1).Range.ParagraphFormat.Alignment <> Global.Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.OK)
            Else
                ' Full marks fall through to the common exit, which traces "Ok" and returns OK.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

            ' ------------- FIN DU TRAVAIL EFFECTUE PAR LE CONCEPTEUR ------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = CInt(AU3x4508.enuExceptionNumber.AU3x4508_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myEx
        Finally
            doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.OK)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim intState As ReadyState
        Try
            intState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the shared tasks report None, the files in the working and template folders are
            ' closed at once, and a failure there is returned directly.
            If intState.ReadyState = ReadyState.EnuReadyState.None Then
                Dim intState2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
                If intState2.ReadyState <> ReadyState.EnuReadyState.OK Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                    Return intState2
                End If
            End If
            ' Any state that is not OK returns here, including None. Example: CommonTasks returns
            ' None and folder closing returns OK, so this line still returns None without
            ' restoring settings.
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return intState
            End If

            'Restoration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du document
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichiers
            intState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return intState
            End If

            'Restoration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A final pass over the working and template folders, run only after the settings have
            ' been restored.
            intState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            If intState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return intState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete" & _
             " de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = CInt(AU3x4508.enuExceptionNumber.AU3x4508_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & myEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step returned OK, and the base class gives the final
        ' state.
        Return MyBase.TestComplete()
    End Function

End Class
