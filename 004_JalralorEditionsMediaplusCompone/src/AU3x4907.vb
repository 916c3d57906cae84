' Sets up a Word exercise and scores it. The class overrides the phase methods of the base
' assigned-unit Manager. PreInit checks that the application is installed, empties the template
' folder and saves the user's application settings. Init copies the source file into the working
' and template folders, opens the working copy and applies the saved settings to it. PreTest and
' Test check the document and score it on its protection and editable ranges. TestComplete
' restores the settings and closes files in both folders. Each phase stops at the first non-Ok
' ReadyState, and pioUserParameters carries state from PreInit through Init to TestComplete.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.HtmlHelp
Imports Jalralor.Editions.Common.Xaml.UI
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit


#Region "Unité affectée 3.x-4907"
''' <summary>
''' Takes its Resources, pioPaths and phase defaults from the base Manager. Every phase follows the
''' same shape: DebutTrace on entry, a FinTrace before each exit including exception paths, and
''' base-class behaviour only when the whole phase succeeds.
''' </summary>
Friend Class AU3x4907
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit. Init passes them to SaveParamDocument,
    ''' and TestComplete hands them back to RestoreParamDocument and RestoreParamApplication. The
    ''' field stays Nothing if PreInit returns early, before SaveParamApplication runs.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Instanciation de la classe d'exceptions"


    ''' <summary>
    ''' Each value is put on the WindowsApplicationException built in the generic catch of the
    ''' matching phase. A WindowsApplicationException raised lower down keeps its own number and
    ''' gets none of these.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32

        AU3x4907_PreInit_Error = 2021915
        AU3x4907_Init_Error = 2021916
        ''' Pas d'erreur 2021917!!' 
        AU3x4907_InitComplete_Error = 2021918
        ''' Pas d'erreur 2021919!!'
        AU3x4907_PreTest_Error = 2021920
        AU3x4907_Test_Error = 2021921
        ''' Pas d'erreur 2021922 !!!
        AU3x4907_TestComplete_Error = 2021923

    End Enum

#End Region

#Region "Propriétés communes de l'unité affectée (GUID, Paths, Resources...) "

#Region "GUID"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get

    End Property

#End Region

#Region "Paths"

    ''' <summary>
    ''' Shadows the base Paths so callers get the Word component's Paths type over the shared
    ''' pioPaths field. CType throws InvalidCastException if pioPaths holds a Paths object of
    ''' another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get

            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)

        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)

            pioPaths = Value

        End Set

    End Property

#End Region

#Region "Resources"

#End Region

#End Region

#Region "Méthodes obligatoire de l'unité affectée "

    ''' <summary>
    ''' Returns the installation check's ReadyState unchanged when it is not Ok. In that case the
    ''' template folder is not emptied and pioUserParameters is not set.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        ' Gestion trace Enter
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Steps run in order: installation check, emptying the template folder, common tasks, then
        ' saving the application settings.
        Try

            '=================================
            ' 01 - Vérification application
            '=================================
            ' Application non démarrée :
            ' L'application mine d'origine est enregistrée pour pouvoir
            ' etre réouverte plus tard
            ' Si démarrée on poursuit
            ' Si erreur on le signal
            '==========================

            Dim RS As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips MyBase.PreInit, so the base pre-initialisation only runs after
            ' a successful check.
            If (RS.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RS
            End If
            ' Vidage du répertoire template pour garantir le non écrasement des fichiers source par l'utilisateur.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            '=================================
            ' 02 - Tâches communes
            '=================================
            ' Application pas en cours d'utilisation
            ' Pas de tagProductCode
            ' Destruction répertoires de l'unité affectée
            '============================================
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)


            '============================
            ' 03 - Sauvegarde paramètres
            '============================
            ' Paramètres à sauvegarder
            ' Lecture
            ' Ecriture
            '============================
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and ErrorNumber of exceptions already
            ' wrapped by lower layers.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped so callers see a single exception type, with the
            ' phase's error number and the class name in the message.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x4907_PreInit_Error)
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the result of the base implementation becomes
        ' this phase's result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies File_SourceName_1 from Paths.SourceFilePath into the working folder Paths(Resources)
    ''' under the name File_DestinationName_1. It also copies from the same source folder into the
    ''' template folder that PreInit emptied, opens the working copy, and maximises the Word window.
    ''' The saved settings are then applied through SaveParamDocument, which needs pioUserParameters
    ''' from PreInit.
    ''' </summary>
    Public Overrides Function Init() As ReadyState


        ' Gestion trace Enter
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '=================================
        ' 04 - Initialisation application
        '=================================
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing


        ' The working copy's full path is built from Paths(Resources) and File_DestinationName_1.
        ' PreTest uses that same combination to find the document again, so both resource names
        ' must stay in step.
        Try


            '==========================
            ' 05 - Lancement application
            '==========================

            Dim FolderCopyDestination As FolderInfos = New FolderInfos

            ' Répertoire source
            FolderCopyDestination.SourceFolder = Paths.SourceFilePath

            ' Répertoire de destination (répertoire de travail)
            FolderCopyDestination.DestinationFolder = Paths(Resources)

            ' Classe de stockage des fichiers source et destination
            Dim SourceDestinationFiles As FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Ajout des fichiers à copier au répertoire de travail
            FolderCopyDestination.FileInfosList.Add(SourceDestinationFiles)

            ' Copie
            FileSystem.FileCopy(FolderCopyDestination)


            ' Copie dans le répertoire template
            Dim FolderCopyTemplate As FolderInfos = New FolderInfos

            ' Répertoire source
            FolderCopyTemplate.SourceFolder = Paths.SourceFilePath
            ' Répertoire de destination (répertoire template)
            FolderCopyTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
            ' Copie
            FileSystem.FileCopy(FolderCopyTemplate)

            ' Ouverture du document
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderCopyDestination.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activate makes the opened copy the ActiveDocument that InitComplete saves and Test
            ' reads.
            oDocument.Activate()

            If Not oDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If


            '===========================
            ' 06 - Modification Userprofils
            '===========================
            My.Component.Init.SaveParamDocument(pioUserParameters)


            '================
            ' 09 - Tâches fin 
            '================
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x4907_Init_Error)
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc

        Finally

            ' Only the local reference is dropped; the document stays open in Word for the later
            ' phases.
            oDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whatever document is active, but only when Word has at least one open document; with
    ''' none, the phase does nothing before deferring to the base.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        ' Gestion trace Enter
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The Documents.Count guard keeps ActiveDocument from being read when no document is open.
        Try

            '==========================================
            ' 08_Initialisation du statut des objets
            '==========================================

            ' Sauvegarde juste avant le lancement pour ne pas perdre trop de temps en cas de
            ' problêmes pendant l'initialisation
            ' Si pas d'application, pas de document pas de sauvegarde

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' Sauvegarde document

                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x4907_InitComplete_Error)
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs four checks in sequence: common tasks, locating the working copy by its full path,
    ''' confirming it is the active document, and validating bookmark e01. The first ReadyState that
    ''' is not Ok is returned as is, and later checks and MyBase.PreTest are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        ' Gestion trace Enter
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        '=================================
        ' 010 - Tâches communes
        '=================================
        ' Documents actifs
        ' Classeur non protégé
        '=================================
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Try


            ' After this point Word is activated, so the document lookup below runs against the
            ' running application.
            Dim rs As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (rs.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            '============================
            ' 011 - Activation application
            '============================
            My.Component.ApplicationManager.Activate()

            '============================================================
            ' 012 - Récupération document + vérification si document actif
            '============================================================
            rs = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument fills oDocument through its ByRef parameter, so the following checks
            ' work on the document it found.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If


            ' This array holds the bookmark names passed to IsBookmarkOK; it has a single entry.
            Dim StrBookmarksNames() As String = New String() {"e01"}
            '================================================================
            ' Traitement actions spécifiques liées à cette composante
            '================================================================
            rs = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, StrBookmarksNames)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x4907_PreTest_Error)
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc

        Finally

            'mettre à nothing la variable du document
            oDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only reached when all four checks returned Ok.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Scores the active document and writes the outcome into result. Score 0 with Html_Response_A
    ''' when the protection type is anything other than wdAllowOnlyComments. Score 0 with
    ''' Html_Response_A when the protection is comments-only but at least one editable range exists.
    ''' Score 100 with HtmlWellDone when it is comments-only and has no editable ranges. Every path
    ''' that does not throw returns an Ok ReadyState; pass or fail is carried by result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' Gestion trace Enter
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        '=================================
        ' 013 - Premier test, classeur protégé
        '=================================

        result = New Result()

        ' Récupération du document actif
        Dim odocument As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument
        ' Assigned from Application.Selection inside the else branch. Its Range bounds are used
        ' after SelectAllEditableRanges to choose the range that is re-selected.
        Dim oSelection As Microsoft.Office.Interop.Word.Selection = Nothing

        ' The early Returns inside this Try still run the Finally block that clears both
        ' references.
        Try

            ' Example: a document protected for tracked changes or forms fails here, before any
            ' range is looked at.
            If odocument.ProtectionType <> Microsoft.Office.Interop.Word.WdProtectionType.wdAllowOnlyComments Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else


                ' Si zones de saisies trouvées
                '=================================
                ' 014 - Second test, zones disponibles
                '=================================

                ' Récupérations des bornes de la sélection
                oSelection = My.Component.ApplicationManager.Application.Selection


                ' Mettre les étendues des champs autorisés en saisie dans la collection editors
                ' Cette collection livre les étendues des champs autorisés en saisie
                odocument.SelectAllEditableRanges()


                ' SelectAllEditableRanges fills Selection.Editors with the editors of the editable
                ' ranges. Any non-zero count means part of the document can still be edited, which
                ' fails the exercise.
                If My.Component.ApplicationManager.Application.Selection.Editors.Count <> 0 Then
                    ' Si des zones saisissables existent, sélection de la zone saisie par 
                    ' l'utilisateur et message d'erreur de saisie

                    odocument.Range(oSelection.Range.Start, oSelection.Range.End).Select()

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                Else
                    ' Sélection de la zone saisie par l'utilisateur
                    odocument.Range(oSelection.Range.Start, oSelection.Range.End).Select()

                    ' This is the only branch that falls through to the final Return after the Try
                    ' block; the two failing branches return early.
                    result.Score = 100
                    result.Message = Resources.HtmlWellDone

                End If

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x4907_Test_Error)
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exc

        Finally

            'mettre à nothing la variable du document
            odocument = Nothing
            oSelection = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test does not call a base implementation.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the common completion tasks, then restores the document settings and closes the working
    ''' file. It closes other files, restores the application settings, and closes every file in the
    ''' working and template folders. The first non-Ok ReadyState stops the sequence and is
    ''' returned, so later restorations are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        ' Gestion trace Enter
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        ' RestoreParamApplication runs only after CloseOtherFiles succeeds.
        Try
            '=================================
            ' Mode admin 
            '=================================
            '' Si l'exercice est validé
            ' Alors
            ' Les changements officiels sont effectués
            ' Fermeture Classeuraffectée de validation
            ' Restauration userprofils
            ' Sinon
            ' Ce sont des changements effectués hors de l'exo 
            ' uniquement
            '=================================

            'Commun
            Dim rs As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok result from the common tasks ends the phase without restoring any settings.
            If (rs.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                ' Only the None state triggers a cleanup of the working and template folders
                ' before returning. If that cleanup fails, its own ReadyState is returned in place
                ' of rs.
                If (rs.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim rs1 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (rs1.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rs1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

            ' Uses the settings captured in PreInit, so these restorations depend on PreInit
            ' having reached SaveParamApplication.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (rs.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If


            '===========================
            ' 02 - Restauration UserProfils
            '===========================
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '=================================
            ' 03 - Fermeture de tous les fichiers
            '=================================
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' The same closing call used in the None branch above also runs here, on the normal
            ' path.
            If (rs.ReadyState <> ReadyState.EnuReadyState.Ok) Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU3x4907_TestComplete_Error)
            Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing and restoring step returned Ok.
        Return MyBase.TestComplete()


    End Function

#End Region

End Class
#End Region
