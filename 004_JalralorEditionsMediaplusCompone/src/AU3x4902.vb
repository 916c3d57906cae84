' Drives one assigned unit through its Word lifecycle. PreInit checks that Word is installed,
' clears the template folder and stores the user settings. Init copies and opens the exercise
' document, PreTest activates the application, Test grades the learner's output files, and
' TestComplete restores the settings and closes files. The phases share pioUserParameters and the
' Paths working folders, so PreInit has to run before Init and TestComplete for the saved settings
' to exist. Every phase brackets its work with DebutTrace/FinTrace and returns a non-Ok ReadyState
' from the shared helpers early. A WindowsApplicationException is rethrown unchanged, while any
' other exception is wrapped with the phase's enuExceptionNumber code and logged.
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin

Partial Friend Class AU3x4902
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Member Variables"
    ''' <summary>
    ''' User settings captured by PreInit through SaveParamApplication; Init passes them to
    ''' SaveParamDocument, and TestComplete hands them to RestoreParamDocument and
    ''' RestoreParamApplication, so those calls receive Nothing if PreInit did not run first on this
    ''' instance.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
#End Region


#Region "Property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Casts the base field pioPaths to the Word Paths type; if another Paths type was
            ' stored there, CType raises InvalidCastException. Because this property takes no
            ' parameter, Me.Paths(Me.Resources) elsewhere indexes the default property of the
            ' returned object, which gives the working folder.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit implementation "

    ''' <summary>
    ''' Prepares Word before anything else touches it: check the installation, empty the template
    ''' folder, let CommonTasks deal with the running process by its name, then save the application
    ''' settings into pioUserParameters for the later phases.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lcl_ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'vérification de la présence de Word 
            lcl_ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok installation check ends PreInit before any folder is emptied or setting
            ' saved, and the base PreInit is then not called.
            If lcl_ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lcl_ReadyState
            End If

            'On vide le dossier du template
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'On vérifie l'existence de word&effacement des documents ouverts+fermeture de l'application
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Enregistrement des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException from the helpers is rethrown as is, so its own error
            ' number survives; only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objExcept As System.Exception
            ' Any other failure is wrapped with this phase's code from enuExceptionNumber, keeping
            ' the original as inner exception, so callers only ever see
            ' WindowsApplicationException; every phase below follows the same pattern.
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objExcept)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4902_PreInit_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every preparation step succeeded; the final ready state then comes
        ' from the base class.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init implementation "

    ''' <summary>
    ''' Copies the exercise file into the working folder under its expected name, copies the source
    ''' folder into the template folder, opens and maximizes the copy, then records the document
    ''' settings and runs the final tasks; any exception along the way ends in a wrapped error.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lcl_objdocument As Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim lcl_objFolderInfos As Base.Component.FolderInfos
        Dim lcl_objFileInfos As Base.Component.FileInfos
        Dim lcl_objFolderInfosToCopy As Base.Component.FolderInfos
        Try
            lcl_objFolderInfos = New Base.Component.FolderInfos
            lcl_objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The working folder is the same default-property path that Test later uses to look
            ' for the learner's files.
            lcl_objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'On prepare le fichier qu'il faut copier(nom original et nom attendu)
            lcl_objFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' One FileInfos pairs the source name File_SourceName_1 with the name
            ' File_DestinationName_1 it gets in the working folder; that destination name is also
            ' the one opened below.
            lcl_objFolderInfos.FileInfosList.Add(lcl_objFileInfos)

            'On copie le fichier source vers le dossier de travail une fois fait on l'ouvre
            Base.Component.FileSystem.FileCopy(lcl_objFolderInfos)

            lcl_objFolderInfosToCopy = New Base.Component.FolderInfos
            lcl_objFolderInfosToCopy.SourceFolder = Me.Paths.SourceFilePath
            ' This second copy targets the template folder emptied in PreInit; unlike the first,
            ' no FileInfos entry is added to its list before FileCopy.
            lcl_objFolderInfosToCopy.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lcl_objFolderInfosToCopy)

            ' The path is the working folder combined with File_DestinationName_1 and normalised
            ' by GetFullPath, so it must match the destination name given to FileInfos above.
            lcl_objdocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lcl_objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            lcl_objdocument.Activate()

            If Not (lcl_objdocument Is Nothing) Then
                ' After Activate the active window is the one of the document just opened, so this
                ' maximizes the exercise document.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramètres utilisateurs
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tâches finales : Nettoyage des dossiers de travail(fichier voir réponses après test) et mise en place des traces
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objExcept As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objExcept)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4902_Init_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exc
        Finally
            ' Only local references are cleared here; the opened document itself is not closed, so
            ' it stays open for InitComplete to save.
            lcl_objFolderInfos = Nothing
            lcl_objFileInfos = Nothing
            lcl_objFolderInfosToCopy = Nothing
            lcl_objdocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete implementation "

    ''' <summary>
    ''' Saves the active document, which after Init is normally the copied exercise file.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Si un document est ouvert il doit être enregistré automatiquement
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The count check matters because Word's ActiveDocument raises an error when no
                ' document is open; with zero documents nothing is saved.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objExcept As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objExcept)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4902_InitComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest & Test Implementation"

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lcl_Document As Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim lcl_ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'On effectue les manips communes à tout les pre-test : Vérif de l'onglet de la TR,word existe,sans document ouvert
            ' puis seulement Activation de l'onglet sauf la conduite en mode AVANCE SANS TEST pas d'onglet donc pas d'activation 
            lcl_ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' A non-Ok state from the shared checks is returned unchanged and skips activating the
            ' application.
            If lcl_ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lcl_ReadyState
            End If

            'On effectue les manips spécifiques à l'AU. 
            My.Component.ApplicationManager.Activate()

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objExcept As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objExcept)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4902_PreTest_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Exc
        Finally
            lcl_Document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' On success the base PreTest supplies the final ready state.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the exercise from two files in the working folder, File_DestinationName_2 and
    ''' File_DestinationName_3, writing Score and Message into result. A failed exercise is reported
    ''' only through result, score 0 with Html_Response_A, while the ready state is Ok on every path
    ''' that does not throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim strFolder1, strFolder2 As String
        strFolder1 = ""
        strFolder2 = ""
        Dim bolFileExist2, bolFileExist1 As Boolean
        bolFileExist1 = False
        bolFileExist2 = False
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced with a new instance before anything else, so the caller gets an
        ' object even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' strFolder1 points at File_DestinationName_2 and strFolder2 at
            ' File_DestinationName_3, both joined to the working folder with a literal backslash.
            strFolder1 = Paths(Resources) & "\" & Resources.GetStringValue("File_DestinationName_2")
            strFolder2 = Paths(Resources) & "\" & Resources.GetStringValue("File_DestinationName_3")

            ' The flags are crossed: bolFileExist2 records whether strFolder1 exists and
            ' bolFileExist1 whether strFolder2 exists, and every check below keeps that pairing.
            If System.IO.File.Exists(strFolder1) = True Then
                bolFileExist2 = True
            End If

            If System.IO.File.Exists(strFolder2) = True Then
                bolFileExist1 = True
            End If

            'Si fichier 1 et 2 ni existe ,si fichier 1 existe et pas son contenu,si fichier 2 existe et pas son contenu,si fichier 1 et 2 existent et 
            'leur contenu respectif n'est pas présent alors on affiche un msg d'erreur
            If bolFileExist2 = False And bolFileExist1 = False Then
                ' Neither file present: score 0 at once, without opening anything.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only strFolder1 present: it alone must pass OpenDocument with the Var_TextToFind
            ' value; a True result falls through to the full score. Example:
            ' File_DestinationName_2 exists, File_DestinationName_3 does not, OpenDocument returns
            ' True, so the score becomes 100.
            If bolFileExist2 = True And bolFileExist1 = False Then
                If Not Me.OpenDocument(strFolder1, Resources.GetStringValue("Var_TextToFind")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Mirror case when only strFolder2 exists: its OpenDocument result alone decides
            ' between score 0 and the full score.
            If bolFileExist1 = True And bolFileExist2 = False Then
                If Not Me.OpenDocument(strFolder2, Resources.GetStringValue("Var_TextToFind")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            If bolFileExist2 = True And bolFileExist1 = True Then
                ' VB Or does not short-circuit, so both files are passed to OpenDocument even when
                ' the first already returned False; either False gives score 0.
                If Not Me.OpenDocument(strFolder1, Resources.GetStringValue("Var_TextToFind")) Or Not Me.OpenDocument(strFolder2, Resources.GetStringValue("Var_TextToFind")) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'Si lesdeux fichiers existent et contiennent texte nécessaire alors note à 100%
            result.Score = 100
            ' Reached when each file that exists passed OpenDocument; the message here comes from
            ' the HtmlWellDone property rather than a keyed resource string.
            result.Message = Resources.HtmlWellDone
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objExcept As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objExcept)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4902_Test_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok is built directly instead of calling the base Test, as in the early score-0 returns.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete implementation "

    ''' <summary>
    ''' Restores the user settings and closes files in a fixed order: document settings, working
    ''' file, other files, application settings, then everything left in the working and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lcl_ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'faire le nécessaire au sein du traitement & traces
            lcl_ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' A non-Ok state from the shared checks ends the phase; when that state is None, the
            ' files in both folders are closed first, and a failure of that closing is returned
            ' instead of the original state.
            If lcl_ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'le choix n'est pas nextEnabled
                If lcl_ReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'c'est backin
                    Dim lcl_ReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    lcl_ReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If lcl_ReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lcl_ReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any other non-Ok state, or None after a successful close, is returned as is and
                ' skips the restore steps below, so the saved user settings are not put back on
                ' this path.
                Return lcl_ReadyState
            End If

            'on remet les paramètres utilisateurs 
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' The working file is closed only after RestoreParamDocument has put the
            ' document-level settings back.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 3)

            'on ferme les fichiers inutiles, il est necessairede laissé le fichier ouvert car ms word(excel,powerpoint) ouvre
            'une nouvelle instance ms word quand il ouvre un fichier avec une des appli fermées par l'AU, on laisse donc le fichier ouvert 
            'ms word sera fermé avant du déroulement standard de la conduite
            lcl_ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' A failure to close the other files returns before RestoreParamApplication, so the
            ' application-level settings stay as the unit left them.
            If lcl_ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lcl_ReadyState
            End If

            'on remet les paramètres utilisateurs 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The last step closes the files in both the working and the template folder; its
            ' non-Ok state is returned, otherwise the base TestComplete decides the final state.
            lcl_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If lcl_ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lcl_ReadyState
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objExcept As System.Exception
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objExcept)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4902_TestComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Enumeration"

    ''' <summary>
    ''' Error codes set on the wrapping exception in each phase's catch, one per phase in lifecycle
    ''' order from 2021825 for PreInit to 2021830 for TestComplete; 2021831 carries the OpenDocument
    ''' name.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4902_PreInit_Error = 2021825
        AU3x4902_Init_Error = 2021826
        AU3x4902_InitComplete_Error = 2021827
        AU3x4902_PreTest_Error = 2021828
        AU3x4902_Test_Error = 2021829
        AU3x4902_TestComplete_Error = 2021830
        AU3x4902_OpenDocument_Error = 2021831
    End Enum

#End Region

End Class
