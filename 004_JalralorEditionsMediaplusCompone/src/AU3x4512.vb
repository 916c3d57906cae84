' Grades one Word exercise step. The lifecycle overrides prepare a copied document, check that it
' still has the expected shape, and then score whether the seventh cell of the second column of
' the first table holds a formula field whose displayed result matches a stored value. PreInit
' saves the application settings into pioUserParameters, Init copies and opens the working
' document, and InitComplete saves it. PreTest runs checks that stop at the first non-Ok
' ReadyState, Test fills the Result, and TestComplete restores the settings, closes files and
' clears the working folders. Each lifecycle method pairs DebutTrace with FinTrace on every exit
' and wraps unexpected exceptions with its own number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' All behaviour comes from the base manager calling these overrides in phase order; state carried
''' between phases lives only in pioUserParameters and the files on disk.
''' </summary>
Friend Class AU3x4512
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and then read by SaveParamDocument (Init),
    ''' IsNumberparagraphOK (PreTest) and both restore calls in TestComplete. If PreInit returns
    ''' early because the application check fails, it stays Nothing for the later phases.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Each value is written to WindowsApplicationException.ErrorNumber when the matching method
    ''' wraps an unexpected exception, so a logged number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4512_PreInit_Error = 2021711
        AU3x4512_Init_Error = 2021712
        AU3x4512_InitComplete_Error = 2021713
        AU3x4512_PreTest_Error = 2021714
        AU3x4512_Test_Error = 2021715
        AU3x4512_TestComplete_Error = 2021716
        AU3x4512_ValorsTableOk512_Error = 2021719

    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    
    '-------------------------------------------------------------------------------------
    ' Propriétés
    '-------------------------------------------------------------------------------------
    Protected Shadows Property Paths() As [Component].Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As [Component].Paths)
            Me.pioPaths = Value
        End Set
    End Property

    '-------------------------------------------------------------------------------------
    ' Méthodes
    '-------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Any WindowsApplicationException is passed through unchanged. Other exceptions are
        ' wrapped below with AU3x4512_PreInit_Error, so callers only ever see the one exception
        ' type.
        Try

            '-------------------------------------------------------------------------------------
            '     Test   : Office Microsoft Word 2007 ou versions ultérieures
            '-------------------------------------------------------------------------------------
            Dim eRS As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Ok ends PreInit here. The FullTemplate folder is then not
            ' emptied and no settings are saved, so pioUserParameters stays unset.
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' The installation check's own ReadyState goes back to the caller as is, so its
                ' dialog or retry decision is kept.
                Return eRS

            End If

            '-------------------------------------------------------------------------------------
            '     Action : Vide les sous-répertoires du répertoire FULL_TEMPLATE
            '-------------------------------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            '-------------------------------------------------------------------------------------
            '     Action : Taches communes
            '-------------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            '-------------------------------------------------------------------------------------
            '     Action : Sauvegarde des paramètres de l'application
            '-------------------------------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' Already a WindowsApplicationException, presumably numbered by the code that raised
            ' it, so it is rethrown without a new wrapper to keep its original ErrorNumber and
            ' stack.
            Throw

        Catch Ex As Exception


            ' The original exception is kept as the inner exception. The class name in the message
            ' tells which step failed when several share these helpers.
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                          Me.GetType.ToString, Ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_PreInit_Error
            ' Logged before the final FinTrace so the error appears inside the PreInit trace
            ' bracket.
            Trace.TraceError("Error : " & eAppEx.ToString())

            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eAppEx

        End Try
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Traitement commun
        Return MyBase.PreInit()


    End Function

    '-------------------------------------------------------------------------------------
    ' Méthode    : Init             
    ' Objet      : Initialisation de la classe             
    '-------------------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Initialisation du document
        Dim oFolderInfosCopyWO As Client.Plugin.Base.Component.FolderInfos = Nothing
        ' These locals are declared outside the Try so the Finally block can clear them whether
        ' the copies and the open succeed or fail.
        Dim oFileInfosCopyWO As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oFolderInfosCopyOS As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim oWord As Microsoft.Office.Interop.Word.Document = Nothing
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try


            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Copie du document word            
            '-------------------------------------------------------------------------------------
            oFolderInfosCopyWO = New Client.Plugin.Base.Component.FolderInfos
            ' Only the single file added below is listed, copied from the step's source folder
            ' into the working folder given by Paths(Resources). PreTest later rebuilds the same
            ' path to find the document.
            oFolderInfosCopyWO.SourceFolder = Me.Paths.SourceFilePath
            ' This destination is reused when the document is opened below. It must stay the same
            ' folder PreTest combines with File_DestinationName_1.
            oFolderInfosCopyWO.DestinationFolder = Me.Paths(Me.Resources)

            ' Construction manuelle du fichier à copier
            oFileInfosCopyWO = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' The FileInfos pairs a source name with a possibly different destination name, so the
            ' copy can rename the template. The opened file is always the destination name.
            oFolderInfosCopyWO.FileInfosList.Add(oFileInfosCopyWO)

            ' Copie du document modèle 
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosCopyWO)

            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Copie des fichiers sources dans le répertoire
            '             FullTemplate
            '-------------------------------------------------------------------------------------
            oFolderInfosCopyOS = New Client.Plugin.Base.Component.FolderInfos
            ' This second FolderInfos gets no FileInfos entries, unlike the first one.
            oFolderInfosCopyOS.SourceFolder = Me.Paths.SourceFilePath
            ' The second copy targets FullTemplate, the folder PreInit emptied and TestComplete
            ' clears through CloseAllFilesInJalralorFolders.
            oFolderInfosCopyOS.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosCopyOS)

            ' The Documents collection of the shared Word instance from ApplicationManager; the
            ' same instance is used by every later phase through ActiveDocument and ActiveWindow.
            Dim docContact As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents

            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Chargement du document word
            '-------------------------------------------------------------------------------------
            oWord = docContact.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfosCopyWO.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes this document the active one, which InitComplete, Test and the
            ' window-state line below all reach through ActiveDocument or ActiveWindow rather than
            ' through oWord.
            oWord.Activate()

            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Agrandissement de la fenètre du document            
            '-------------------------------------------------------------------------------------
            If Not oWord Is Nothing Then
                ' The maximised state is set on the application's ActiveWindow, which is the
                ' window of the document just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Sauvegarde des paramètres du document
            '-------------------------------------------------------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            '-------------------------------------------------------------------------------------
            ' Tâche    : Fermeture       
            '-------------------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            ' Unlike PreInit, Init also runs the Finally block on this path, so the local
            ' references are cleared even when an exception leaves the method.
            Throw

        Catch Ex As Exception


            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                                Me.GetType.ToString, Ex)
            ' Tags the wrapped exception as coming from Init, distinct from PreInit's number even
            ' though the messages look alike.
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_Init_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eAppEx

        Finally
            '-------------------------------------------------------------------------------------
            ' Tâche    : Release des objets            
            '-------------------------------------------------------------------------------------
            oFolderInfosCopyWO = Nothing
            oFileInfosCopyWO = Nothing
            oFolderInfosCopyOS = Nothing
            ' Only the local variable is cleared; the document stays open in Word for the later
            ' phases, which find it again by path or as the active document.
            oWord = Nothing

        End Try
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Traitement commun
        Return MyBase.Init()
    End Function

    '-------------------------------------------------------------------------------------
    ' Méthode    : InitComplete             
    ' Objet      : Contient les instructions de finalisation           
    '-------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' Only Word's Save call can fail here; any failure is wrapped with
        ' AU3x4512_InitComplete_Error.
        Try

            '-------------------------------------------------------------------------------------
            ' Tâche    : Save the working document
            '            To avoid message box asking to save in standard checker           
            '-------------------------------------------------------------------------------------
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' ActiveDocument raises an error in Word when no document is open, so the Count
                ' guard lets this phase pass quietly if the user closed everything.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch Ex As Exception


            ' The message text is the same as in Init; only the ErrorNumber below tells the two
            ' phases apart in the log.
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                          Me.GetType.ToString, Ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_InitComplete_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eAppEx

        End Try
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Traitement commun
        Return MyBase.InitComplete()
    End Function


    '-------------------------------------------------------------------------------------
    ' Méthode    : PreTest             
    ' Objet      : Pré-test de la classe avant la phase de test
    '-------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Holds the result of each check in turn; the first one that is not Ok is returned, so
        ' later checks never run against a document that already failed an earlier one.
        Dim eRS As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Found by path through GetDocument rather than taken from ActiveDocument, so the checks
        ' inspect the copied working file even if another document has focus.
        Dim oDocumentWord As Microsoft.Office.Interop.Word.Document = Nothing
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Common pre-test checks run first; no document is needed for them.
            eRS = My.Component.PreTest.CommonTasks(Me.Resources)
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Each early return passes the check's ReadyState back unchanged, including any
                ' dialog content it carries, and skips MyBase.PreTest.
                Return eRS
            End If

            ' Test    :    Action  : Activation de MSOffice Word
            My.Component.ApplicationManager.Activate()

            ' Récupération d'un objet document
            eRS = My.Component.PreTest.GetDocument(Me.Resources, oDocumentWord, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is Paths(Resources) combined with File_DestinationName_1, the same file
            ' Init copied and opened. The checks below all use oDocumentWord, so they rely on
            ' GetDocument supplying it.
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eRS
            End If


            ' Confirms the document found by path is the active one, since Test later reads
            ' ActiveDocument and ActiveWindow instead of oDocumentWord.
            eRS = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocumentWord)
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eRS
            End If

            ' Shape check on the document's table with fixed arguments. It must pass before
            ' ValorsTableOk512 and Test index Tables(1), Columns(2) and cells up to 7 directly.
            eRS = My.Component.PreTest.isTableOk(Me.Resources, oDocumentWord, 2, 1, 2, 7, 14)
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eRS
            End If

            '-------------------------------------------------------------------------------------
            ' Tâche    : Vérification du tableau          
            '-------------------------------------------------------------------------------------
            eRS = ValorsTableOk512(Me.Resources, oDocumentWord)
            ' Returns ShowDialogAndStartAgain when any of the preset cells 2 to 6 in column 2 was
            ' changed, so Test only grades cell 7 while the rest of the column is intact.
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return eRS
            End If

            ' Receives the settings saved in PreInit, so this check can compare the document
            ' against the state captured before the exercise.
            eRS = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oDocumentWord, pioUserParameters)
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return eRS
            End If

            ' A one-element array; the single bookmark name checked is "e01".
            Dim lstContact() As String = New String(0) {"e01"}
            eRS = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocumentWord, lstContact)
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return eRS
            End If

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch Ex As Exception


            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                          Me.GetType.ToString, Ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_PreTest_Error
            Trace.TraceError("Error : " & eAppEx.ToString())
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eAppEx

        Finally

            ' Only the local reference is cleared; the document stays open for Test.
            oDocumentWord = Nothing

        End Try
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Traitement commun
        Return MyBase.PreTest()

    End Function


    '-------------------------------------------------------------------------------------
    '
    ' Méthode    : Test
    '
    ' Sub/Function : Function
    ' Objet : Test de l'étape
    ' Renvois : ReadyState
    ' Paramètres :
    '              - result : Résultat du test
    '-------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Déclaration des variables locales
        Dim blnBoolean As Boolean
        ' Set only after the current ShowFieldCodes value has been read, so the Finally block
        ' never writes back the default False of blnBoolean when that read failed.
        Dim blnFieldCodesSaved As Boolean = False
        ' Receives the full length of cell 7's text, used to cut off its last two characters.
        Dim intNumber1 As Int32 = 0
        Dim intNumber2 As Int32 = 0
        Dim oDocumentWord As Microsoft.Office.Interop.Word.Document = Nothing

        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before any check so the caller always receives a non-Nothing
        ' object, even when an exception escapes.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read outside the Try, so a failure here is not wrapped into AU3x4512_Test_Error and the
        ' Finally block does not run.
        oDocumentWord = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            ' Vérification des affichages de codes champs
            blnBoolean = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
            blnFieldCodesSaved = True
            ' With field codes shown, Range.Text returns the code of a field instead of its
            ' result. The next two checks rely on this to see whether the cell holds a formula.
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

            ' Test présence Champs
            If oDocumentWord.Tables(1).Columns(2).Cells(7).Range.Characters.Count = 1 Then
                ' Texte de retour
                result.Score = 0
                ' Reached when cell 7 has a character count of 1, which Word gives for a cell
                ' holding only its end-of-cell mark, so the learner entered nothing.
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Each early exit restores the view itself; the Finally block then writes the same
                ' saved value again, which leaves the view unchanged.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = blnBoolean
                ' A wrong answer still returns Ok; the verdict is carried by result.Score and
                ' result.Message, not by the ReadyState.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Objet    : Contrôle Champs présents
            If oDocumentWord.Tables(1).Columns(2).Cells(7).Range.Text.IndexOf("=") = -1 Then
                ' Texte de retour
                result.Score = 0
                ' Reached when the cell has content but, with codes shown, its text has no "=",
                ' meaning a typed value rather than a formula field such as { = SUM(ABOVE) }.
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = blnBoolean
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Modification des affichages de code champs

            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = False

            ' Objet    : Contrôle du résultat du champ
            intNumber1 = oDocumentWord.Tables(1).Columns(2).Cells(7).Range.Text.Length
            ' Field codes are now hidden, so Text is the field's displayed result followed by the
            ' end-of-cell mark vbCr & Chr(7). Example: the text "42" & vbCr & Chr(7) has length 4,
            ' and Substring(0, 2) gives "42", which is compared with Var_B7. A cell text shorter
            ' than two characters would make Substring throw, and that would be wrapped as
            ' AU3x4512_Test_Error.
            If oDocumentWord.Tables(1).Columns(2).Cells(7).Range.Text.Substring(0, intNumber1 - 2) <> Resources.GetStringValue("Var_B7") Then
                ' Texte de retour
                result.Score = 0
                ' The formula exists but its result differs from Var_B7, for example because it
                ' covers the wrong range.
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = blnBoolean
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when all three checks pass: cell not empty, a formula field present,
            ' and its result equal to Var_B7.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch Ex As Exception


            ' Any COM error while reading the table or view ends up here and becomes a phase error
            ' rather than a score of 0.
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                          Me.GetType.ToString, Ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_Test_Error

            Trace.TraceError("Error : " & eAppEx.ToString())
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eAppEx

        Finally

            ' Restauration de l'affichage des codes champs
            If blnFieldCodesSaved Then
                ' Restores the learner's own field-code setting on every exit path, including
                ' exceptions thrown after the view was switched.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = blnBoolean
            End If

            ' Libération de l'objet document
            oDocumentWord = Nothing

        End Try

        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test does not call MyBase.Test, so it always finishes with a plain Ok after scoring.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the earlier phases in reverse: document settings from Init are restored before the
    ''' working file closes, and application settings from PreInit only after every document is
    ''' closed. The working folders are cleared last.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '  Tâche    : Action  :        Exécution des tâches communes
            Dim eRS As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A state other than Ok from the common tasks skips the restore and close steps below,
            ' so pioUserParameters is not applied on this path.
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state also clears the working folders before returning. Any other
                ' non-Ok state is returned with the folders left as they are.
                If eRS.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim eRSRet As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    ' A failure from the folder cleanup takes precedence and is returned instead
                    ' of the original None state.
                    If eRSRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        '-------------------------------------------------------------------------------------
                        'Trace
                        '-------------------------------------------------------------------------------------
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return eRSRet
                    End If
                End If
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the common tasks' state, which is None when the cleanup above succeeded.
                Return eRS
            End If

            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Restauration des paramètres du document
            '-------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            '-------------------------------------------------------------------------------------
            '  Tâche    : Action  :        Fermeture du document résultat
            '-------------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            '-------------------------------------------------------------------------------------
            '  Tâche    : Action  :        Fermeture de tous les autres documents
            '-------------------------------------------------------------------------------------
            eRS = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseOtherFiles can stop the phase here, before the application settings are
            ' restored and the folders are cleared.
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return eRS
            End If

            '-------------------------------------------------------------------------------------
            ' Tâche    : Action  : Restauration des paramètres de l'application
            '-------------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Tâche    : Vider le répertoire FullTemplate
            eRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' The same cleanup as the None branch above: it handles the working folder from
            ' Paths(Resources) and the FullTemplate folder.
            If eRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Only a successful cleanup reaches MyBase.TestComplete below; a failed one
                ' returns its own state instead.
                Return eRS
            End If

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch Ex As Exception


            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                          Me.GetType.ToString, Ex)
            ' Tags failures from any of the close or restore calls, none of which are wrapped
            ' individually.
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_TestComplete_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eAppEx

        End Try
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Traitement commun

        Return MyBase.TestComplete()

    End Function


    ''' <summary>
    ''' Checks cells 2 to 6 of the second column of the first table against the stored values Var_B2
    ''' to Var_B6. It returns Ok when all five match, or ShowDialogAndStartAgain with a warning
    ''' message when any differs. It uses the resourceManager parameter for the message texts but
    ''' Me.Resources for the expected cell values.
    ''' </summary>
    Private Function ValorsTableOk512(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Typed by inference as MessageBoxContent. This first instance is replaced before use in
        ' the failing branch.
        Dim eMessage = New Client.Plugin.Base.V1.Forms.MessageBoxContent
        '-------------------------------------------------------------------------------------
        'Trace
        '-------------------------------------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ValorsTableOk512")
        Try

            ' Range.Text of a whole Word cell ends with the end-of-cell mark vbCr & Chr(7), so
            ' each expected value gets the same two characters appended. For example, a stored
            ' "Paris" must match "Paris" & vbCr & Chr(7). VB's Or evaluates all five comparisons
            ' even after the first mismatch.
            If Not (oDocument.Tables(1).Columns(2).Cells(2).Range.Text = Me.Resources.GetStringValue("Var_B2") & vbCr & Chr(7)) Or _
               Not (oDocument.Tables(1).Columns(2).Cells(3).Range.Text = Me.Resources.GetStringValue("Var_B3") & vbCr & Chr(7)) Or _
               Not (oDocument.Tables(1).Columns(2).Cells(4).Range.Text = Me.Resources.GetStringValue("Var_B4") & vbCr & Chr(7)) Or _
               Not (oDocument.Tables(1).Columns(2).Cells(5).Range.Text = Me.Resources.GetStringValue("Var_B5") & vbCr & Chr(7)) Or _
               Not (oDocument.Tables(1).Columns(2).Cells(6).Range.Text = Me.Resources.GetStringValue("Var_B6") & vbCr & Chr(7)) Then
                eMessage = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With eMessage
                    ' The same General_Message_D warning is shown whichever of the five cells
                    ' differs; the user is not told which one.
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    ' Exclamation icon with a single OK button: the dialog only informs, and the
                    ' ShowDialogAndStartAgain state returned below decides what happens next.
                    .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                End With

                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                '-------------------------------------------------------------------------------------
                'Trace
                '-------------------------------------------------------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValorsTableOk512", "ShowDialogAndStartAgain")
                ' The message content travels inside the ReadyState; PreTest returns it unchanged,
                ' so the caller shows the dialog.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, eMessage)
            End If

            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValorsTableOk512", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValorsTableOk512")

            ' Already-numbered exceptions from the Word calls pass through; others get
            ' AU3x4512_ValorsTableOk512_Error below. PreTest's own handler then rethrows this
            ' without wrapping it again.
            Throw

        Catch Ex As Exception


            ' The wrapped exception is thrown to PreTest, which rethrows it as a
            ' WindowsApplicationException, so the ValorsTableOk512 number is kept rather than
            ' replaced by AU3x4512_PreTest_Error.
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ValorsTableOk512 du point : " & Me.GetType.ToString, Ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU3x4512_ValorsTableOk512_Error
            Trace.TraceError("Error : " & eAppEx.ToString())

            '-------------------------------------------------------------------------------------
            'Trace
            '-------------------------------------------------------------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValorsTableOk512")
            Throw eAppEx

        End Try


    End Function

End Class
