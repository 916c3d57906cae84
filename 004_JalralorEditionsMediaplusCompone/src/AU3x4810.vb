' Runs one Word exercise through the base class's lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks that Word is installed, empties the template
' folder and captures the application settings into pioUserParameters; Init, PreTest and
' TestComplete later read that field, so PreInit must run first. Init copies the exercise file
' into the working and template folders, opens the working copy and positions the view, and
' PreTest fetches that same copy by the same path. Test grades the active document by its
' bookmarks and the bookmarked text, and TestComplete restores the saved settings and closes the
' files. Each phase traces its entry and exit, rethrows WindowsApplicationException unchanged and
' wraps any other exception with that phase's own error number.
Imports Jalralor.Editions.Common
''' -----------------------------------------------------------------------------
''' <summary>
''' Class name : AU3x4810
''' <para>Class purpose : Définition l'AssignedUnit AU3x4810 </para>
''' </summary>
''' -----------------------------------------------------------------------------
Partial Class AU3x4810
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Attributs"

    ''' <summary>
    ''' Filled only by SaveParamApplication at the end of PreInit, then passed to SaveParamDocument
    ''' in Init, IsNumberparagraphOK in PreTest, and RestoreParamDocument and
    ''' RestoreParamApplication in TestComplete; it stays Nothing until a PreInit has completed.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#Region "Enumerators"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Contains this class exception numbers
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Enum enuExceptionNumber

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     PreInit 
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_PreInit_Error = 2021963

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Init
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_Init_Error = 2021964

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     InitComplete 
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_InitComplete_Error = 2021965

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Pre Test 
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_PreTest_Error = 2021966

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Test 
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_Test_Error = 2021967

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     Test Complete 
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_TestComplete_Error = 2021968

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        '''     FindBookmark
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        AU3x4810_FindBookmark_Error = 2021969
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

#End Region

#Region "Properties"

#Region "Properties : Paths"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de manipuler les dossiers sources et de destination.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Views the inherited pioPaths field as the Word-specific Paths type; CType raises
            ' InvalidCastException if the base field holds an object of another type.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            ' Stores into the inherited field, so the base class and this property share one Paths
            ' instance.
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region "Méthodes publiques"

#Region "PreInit"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Méthode de pré-init
    ''' <para>Elements controlés : Système utilisé et n° de Version, </para>
    ''' <para>présence du logiciel Word, activation de la trace pour AllDocuments</para> 
    ''' <para>et destruction du dossier Template de la machine; </para> 
    ''' <para>présence des Components .Net</para>
    ''' <para>et sauvegarde des paramètres de l'application (dont copie des fichiers).</para>
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '---- Trace

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The two Catch blocks are kept in this order in every phase: an exception that is already
        ' a WindowsApplicationException passes through untouched, and anything else is wrapped
        ' once, so no error is wrapped twice.
        Try

            Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '  ---- Verification que le traitement de texte Word est installé
            ' et que la configuration de l'UA est conforme au mode ALLDOCUMENT

            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' Any state other than Ok ends PreInit here and is returned to the caller as it is, so
            ' the template folder is not emptied, pioUserParameters is not set and MyBase.PreInit
            ' is not called.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '^ Fin Trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return objReadyState


            End If

            '  ---- Suppression du dossier template

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Traitement commun _preinit : terminer des tâches, arrêter
            ' d'autres applications et supprimer le répertoire tmp d'jalralor

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' ---- Sauvegarde des paramètres de word

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch Ex As Common.Exceptions.WindowsApplicationException
            '---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Throw without an argument keeps the original stack trace and the ErrorNumber already
            ' set by the lower layer.
            Throw

        Catch ex As Exception

            ' The original exception becomes the InnerException, so its details survive under the
            ' generic message.
            Dim objEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            ' The number identifies the failing phase even where two messages share the same
            ' wording.
            objEx.ErrorNumber = enuExceptionNumber.AU3x4810_PreInit_Error

            ' The wrapped error is logged before the trace is closed and the exception is thrown
            ' again.
            Trace.TraceError("Error : " & objEx.ToString)

            '---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw objEx

        End Try

        '---- Fin trace

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only after every local step has succeeded; every failure
        ' path either returned early or threw.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Méthode d'init
    ''' <para>Control des répertoires et copie des fichiers vers les dossiers temp </para>
    ''' <para>de la machine et qui seront ouverts par l'application.</para> 
    ''' <para>Effectue ensuite des tâches fastidieuses pendant l'init</para>
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' The three holder objects and the document reference are declared outside the outer Try
        ' so that its Finally can clear them whichever way the block ends.
        Dim objFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objFolderInfos2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos


        Dim objDocument As Microsoft.Office.Interop.Word.Document

        '---- Trace

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The outer Try exists only for its Finally; the inner Try applies the same
        ' rethrow-or-wrap pattern as the other phases.
        Try

            Try
                'Dossier des fichiers sources relatifs à l'AU
                objFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

                ' Both copies below read from the same source folder, but they write to different
                ' destinations.
                objFolderInfos.SourceFolder = Paths.SourceFilePath

                objFolderInfos.DestinationFolder = Paths(Resources)

                ' Pairs a source file name with a destination name, so the copy can be renamed on
                ' the way; the destination name must match the one used by Documents.Open here and
                ' by GetDocument in PreTest.
                objFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

                objFolderInfos.FileInfosList.Add(objFileInfos)

                ' The first copy puts the working document into the destination folder returned by
                ' Paths(Resources).
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

                ' The second copy targets the template folder that PreInit emptied; no FileInfos
                ' entry is added to this list.
                objFolderInfos2 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

                objFolderInfos2.SourceFolder = Paths.SourceFilePath

                objFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)

                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos2)

                'ouvre le document de travail

                objDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                ' The document being activated is the copy opened from the destination folder plus
                ' File_DestinationName_1, the same path PreTest rebuilds later; GetFullPath turns
                ' that combined path into an absolute one.
                objDocument.Activate()

                ' When the document is not Nothing, the active Word window is maximised.
                If Not objDocument Is Nothing Then
                    ' This acts on the active window, which the preceding Activate call has made
                    ' the working document's window.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' ---- Sauvegarde des paramètres du document (position curseur)

                My.Component.Init.SaveParamDocument(Me.pioUserParameters)

                ' ---- Traitement commun _final : terminer des tâches

                My.Component.Init.FinalTasks(Resources, Paths)

            Catch Ex As Common.Exceptions.WindowsApplicationException

                '---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                ' Trace is closed before rethrowing, because the FinTrace at the end of the method
                ' is skipped on any exception.
                Throw

            Catch ex As Exception

                ' Wrapped with the Init error number and logged.
                Dim objEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

                objEx.ErrorNumber = enuExceptionNumber.AU3x4810_Init_Error

                Trace.TraceError("Error : " & objEx.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw objEx

            End Try

        Finally

            ' libération des ressources

            objFolderInfos = Nothing
            ' These assignments only drop the .NET references; they do not close the Word
            ' document, which stays open for the later phases.
            objFileInfos = Nothing
            objFolderInfos2 = Nothing
            objDocument = Nothing
        End Try

        '---- Fin trace

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only if both copies, the open, SaveParamDocument and FinalTasks all completed
        ' without throwing.
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Méthode d'InitComplete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '---- Trace

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Same rethrow-or-wrap pattern as in the other phases, using the InitComplete error
        ' number.
        Try

            ' With no document open, the positioning and save are skipped and the base result is
            ' still returned.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                '  ---- Initialisation action bleue
                My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToLine, Name:=Me.Resources.GetStringValue("Var_NumberLine"))

                ' LargeScroll moves the active window down by one screen after the GoTo on the
                ' line named by Var_NumberLine.
                My.Component.ApplicationManager.Application.ActiveWindow.LargeScroll()

                ' Var_BlueParagraph is converted with CInt and used as a Paragraphs index, which
                ' Word counts from 1; a value that is not numeric makes CInt throw, and the error
                ' reaches the caller wrapped with the InitComplete number.
                My.Component.ApplicationManager.Application.ActiveWindow.ScrollIntoView(My.Component.ApplicationManager.Application.ActiveDocument.Paragraphs(CInt(Me.Resources.GetStringValue("Var_BlueParagraph"))).Range, True)

                ' Saves the active document to disk after the selection and scrolling steps.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            '---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            ' The message text matches Init's, so only the InitComplete error number tells the two
            ' phases apart.
            Dim objEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            objEx.ErrorNumber = enuExceptionNumber.AU3x4810_InitComplete_Error

            Trace.TraceError("Error : " & objEx.ToString)

            ' Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw objEx

        End Try

        '---- Fin trace

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Returned both when the positioning ran and when no document was open.
        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Méthode de pré-test
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '---- Trace

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Set only through GetDocument and then handed to the later checks; Finally drops the
        ' reference on every exit.
        Dim objDocument As Microsoft.Office.Interop.Word.Document

        ' Runs four checks in a fixed order; the first one that does not return Ok has its state
        ' returned at once, so later checks never run on a document that failed an earlier one.
        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérification de l'activation de l'outil de pré test

            objReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' A non-Ok result from CommonTasks stops PreTest before the application is activated.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '  ---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objReadyState

            End If

            '  ---- Activation obligatoire de l'application

            My.Component.ApplicationManager.Activate()

            '  ---- Recupération du document source 

            objReadyState = My.Component.PreTest.GetDocument(Resources, objDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' GetDocument looks for the document at the same path that Init opened, destination
            ' folder plus File_DestinationName_1, so the two paths must stay in step.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '  ---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objReadyState

            End If

            ' ---- Vérification que le document est chargé et activé

            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, objDocument)

            ' IsDocumentActive receives the same objDocument variable that was handed to
            ' GetDocument.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '  ---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objReadyState

            End If
            ' ---- Vérif de l'existence du paragraphe dont de nouveau style doit être appliqué

            objReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, objDocument, pioUserParameters)

            ' This check also receives pioUserParameters, so it depends on PreInit having filled
            ' that field.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '  ---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return objReadyState

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            '  ---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            ' Trace closed, original exception rethrown unchanged.
            Throw

        Catch ex As Exception

            ' Wrapped with the PreTest error number and logged.
            Dim objEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            objEx.ErrorNumber = enuExceptionNumber.AU3x4810_PreTest_Error

            Trace.TraceError("Error : " & objEx.ToString)

            '---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw objEx

        Finally

            ' Runs on early returns and on exceptions as well as on success.
            objDocument = Nothing

        End Try

        '  ---- Fin trace

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all four checks returned Ok.
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Méthode de test
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '---- déclaration de l'objet word

        Dim objDocument As Microsoft.Office.Interop.Word.Document

        ' Starts empty and is handed to FindBookmark, whose returned text is compared in the
        ' accepted branch below.
        Dim strText As String = ""

        '---- Trace

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Result is replaced before the Try, so the caller's variable holds a fresh Result even
        ' when grading fails.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' ActiveDocument is read outside the Try, so an error raised here reaches the caller
        ' without the Test error number and without a closing trace.
        objDocument = My.Component.ApplicationManager.Application.ActiveDocument

        ' Grading checks, in order: more than 3 bookmarks, then a missing expected bookmark, then
        ' wrong bookmarked text; each failure sets Score 0 and its own message, and every graded
        ' outcome returns Ok, because a wrong answer is reported through result and not through
        ' the ready state.
        Try
            '---- Vérification du nombre de bookmarks dans le document

            If objDocument.Bookmarks.Count > 3 Then
                ' For example, 4 bookmarks give Html_Response_B even if the expected bookmark is
                ' correct, while exactly 3 go on to the next check.
                result.Score = 0
                ' The same resource key is also passed to FinTrace as the logged outcome.
                result.Message = Resources.GetStringValue("Html_Response_B")
                '---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                ' Ok means the grading ran; the score carries the verdict.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '---- On vérifie que le bookmark attendu existe
            If FindBookmark(objDocument, Resources.GetStringValue("Var_NameBookmark"), strText) = False Then

                ' When the bookmark named by Var_NameBookmark is not found, the answer gets
                ' Html_Response_A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                '---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' Returns Ok as for any graded outcome.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                ' Accepts Var_Text1 and Var_Text2 joined by one carriage return (Word's paragraph
                ' mark), with or without one trailing carriage return; with Var_Text1 "a" and
                ' Var_Text2 "b", both "a" vbCr "b" and "a" vbCr "b" vbCr pass, while "a" vbCr "b"
                ' vbCr vbCr or "a b" fail.
                If (strText <> (Resources.GetStringValue("Var_Text1") + vbCr + Resources.GetStringValue("Var_Text2"))) And (strText <> (Resources.GetStringValue("Var_Text1") + vbCr + Resources.GetStringValue("Var_Text2") + vbCr)) Then
                    ' Text mismatch gives Html_Response_C.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    '---- Fin trace

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                    ' Returns Ok as for any graded outcome.
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Full score only after the count, the bookmark presence and the text have all
                ' passed.
                result.Score = 100
                ' The success message comes from the HtmlWellDone property, not from a
                ' GetStringValue key.
                result.Message = Me.Resources.HtmlWellDone

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            '---- Trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            ' Trace closed, original exception rethrown.
            Throw

        Catch ex As Exception

            ' Wrapped with the Test error number and logged.
            Dim objEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            objEx.ErrorNumber = enuExceptionNumber.AU3x4810_Test_Error

            Trace.TraceError("Error : " & objEx.ToString)

            '---- Trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw objEx

        Finally

            ' - Libération des ressources

            objDocument = Nothing

        End Try

        '---- Trace

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Only the full-score path reaches this line; the other outcomes returned earlier.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Méthode du TestComplete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        '---- Trace

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Cleanup runs in a fixed order: restore the document settings, close the working file,
        ' close the other files, restore the application settings, then close everything in the
        ' two folders; a non-Ok step returns at once, so for example a CloseOtherFiles failure
        ' leaves the application settings unrestored.
        Try

            ' ---- Traitement commun _testcomplete : robustesse de l'environnement de test

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' CommonTasks decides whether the normal cleanup can run at all.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state gets an extra attempt to close every file in the working and
                ' template folders; any other non-Ok state is returned without it.
                If objReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim objCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

                    ' Uses the same two folders that Init copied into.
                    objCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    ' A failed close replaces the state returned to the caller; a successful one
                    ' still lets the original None state be returned, not Ok.
                    If objCloseReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        '---- Fin trace

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        ' Returns the state from the failed close.
                        Return objCloseReadyState

                    End If

                End If

                '---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Returns the non-Ok state from CommonTasks, which is None when the extra close
                ' succeeded.
                Return objReadyState

            End If

            '  ---- Restauration de la position du curseur

            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' ---- Traitement commun _testcomplete spécifique

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' RestoreParamDocument and CloseWorkingFile run before this check and have no ready
            ' state to test.
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' A failure here skips RestoreParamApplication and the final folder close.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return objReadyState

            End If

            '  ---- Restauration des options de l'application

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' ---- Traitement commun _testcomplete : fermer les fichiers de travail

            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' The final close over both folders runs only after the application settings have been
            ' restored.
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '---- Fin trace

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Returns the failed close's state instead of the base result.
                Return objReadyState

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            '---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            ' Trace closed, original exception rethrown.
            Throw

        Catch ex As Exception

            ' Wrapped with the TestComplete error number and logged.
            Dim objEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            objEx.ErrorNumber = enuExceptionNumber.AU3x4810_TestComplete_Error

            Trace.TraceError("Error : " & objEx.ToString)

            '---- Fin trace

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw objEx

        End Try

        '---- Fin trace

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when CommonTasks, CloseOtherFiles and the final folder close all returned
        ' Ok.
        Return MyBase.TestComplete

    End Function
#End Region

#End Region
End Class
