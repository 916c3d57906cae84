' Drives one Word-based unit through its lifecycle phases, each overriding the base Manager.
' PreInit checks that the application is installed, empties the template folder, runs the common
' setup and stores the user's settings in pioUserParameters. Init copies the working document and
' templates, then opens and maximizes the document. InitComplete saves it, PreTest checks that it
' is still open and valid, and TestComplete restores the settings and checks that the working
' folders are closed. pioUserParameters is set only in PreInit and read by the later phases, so
' PreInit must run first. Each phase traces its start and end, rethrows
' WindowsApplicationException unchanged, wraps any other error with a phase-specific number, and
' returns the base result on success.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4201
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " NOMENCLATURE "

    'FONCTIONS
    'InitComplete		Tâches finales

#End Region

#Region "Propriétés Privées"
    'Sauvegarde l'état des paramètres utilisateur
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Enumérations"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, so a logged error shows which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU3x4201_PreInit_Error = 2021285
        AU3x4201_Init_Error = 2021286
        AU3x4201_InitComplete_Error = 2021287
        AU3x4201_PreTest_Error = 2021288
        AU3x4201_Test_Error = 2021289
        AU3x4201_TestComplete_Error = 2021290
        AU3x4201_HasFirstLineIndent_Error = 2021291
        AU3x4201_HasLeftIndent_Error = 2021296
    End Enum

#End Region

#Region "Propriétés publiques"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Propriétés protégés"
    ''' <summary>
    ''' Used in two ways: its members give the source and template folders, and calling it with
    ''' Resources gives the working folder that holds the copied document.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Fonctions publiques"

    ''' <summary>
    ''' Returns early with a non-Ok state when the application is missing, so the folder cleanup and
    ''' settings capture only happen once installation is confirmed.
    ''' </summary>
    Public Overrides Function PreInit() As [AssignedUnit].ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            '--------------------------------------------------------------------
            '----------- Objectif : Vérifier la version de Word ------------
            '--------------------------------------------------------------------

            'Vérifie si l'application existe sur le poste utilisateur
            Dim vioPreInitReadyState As [AssignedUnit].ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' On this path pioUserParameters stays unset, and the later phases that read it should
            ' not proceed.
            If vioPreInitReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return vioPreInitReadyState
            End If

            '------------------------------------------------------------------------------
            '----------- Les tâches communes a toutes les Assigned unit -------------
            '-----------------------------------------------------------------------------
            'Supprime les fichiers de travail 
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Ajoute Word a la collection et prépare l'interface (mode commun a toutes les Assigned Units)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '------------------------------------------------------------------------------
            '----------- Les tâches propres a l'Assigned Unit (spécifique) -------------
            '-------------------------------------------------------------------------------
            'Sauvegarde les paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch Excp As WindowsApplicationException
            ' Already a WindowsApplicationException, so it is rethrown as is rather than wrapped a
            ' second time, which keeps its original error number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Any other error is wrapped with the PreInit number and logged before being thrown;
            ' FinTrace runs first so every DebutTrace has a matching end.
            Dim Cex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, e)
            Cex.ErrorNumber = enuExceptionNumber.AU3x4201_PreInit_Error
            Trace.TraceError("Error : " & Cex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Cex
        End Try
        ' Reached only when no early return or exception occurred; the base class then gives the
        ' final ready state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'actions post traitement
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the working document under a name from resources, copies the templates, opens the
    ''' copy in Word and leaves it open for the test phases.
    ''' </summary>
    Public Overrides Function Init() As [AssignedUnit].ReadyState
        Dim vioDestDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim voioFileInfos As FileInfos
        Dim vioFolInfos As FolderInfos
        Dim vioFolderPathInfo As FolderInfos
        Try
            '----------------------------------------
            '----------- Initialisation  -----------
            '----------------------------------------

            vioFolInfos = New FolderInfos
            ' The working document goes from the source folder to the working folder returned by
            ' Paths(Resources), the same folder PreTest and TestComplete read.
            vioFolInfos.SourceFolder = Paths.SourceFilePath
            vioFolInfos.DestinationFolder = Paths(Resources)

            ' Source and destination names are separate resource values, so the file can be
            ' renamed as it is copied.
            voioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            vioFolInfos.FileInfosList.Add(voioFileInfos)

            'Copie le document de travail
            FileSystem.FileCopy(vioFolInfos)

            'Copie les fichiers de Templates
            vioFolderPathInfo = New FolderInfos
            ' Unlike the first copy, no FileInfos entry is added to this list; the destination is
            ' the template folder that PreInit emptied.
            vioFolderPathInfo.SourceFolder = Paths.SourceFilePath
            vioFolderPathInfo.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(vioFolderPathInfo)

            'ouvre le document de travail
            With My.Component.ApplicationManager.Application.Documents
                ' Built from the same folder and destination name used for the copy, so Word opens
                ' the file that was just copied.
                vioDestDoc = .Open(Path.GetFullPath(Path.Combine(vioFolInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            End With

            'activer le document de travai
            vioDestDoc.Activate()

            'maximise la fenêtre de l'application 
            If Not vioDestDoc Is Nothing Then
                ' Maximizes ActiveWindow, which is this document's window because Activate ran
                ' just before.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            '-----------------------------------------------------------------------------
            '----------- Les taches propres à l'Assigned Unit (spécifique) ------------
            'Sauvegarde les paramètres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            '----------------------------------------------------------------------------
            '----------- Les Taches finales communes à toutes les Assigned Units -------------
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch Excp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim Cex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            Cex.ErrorNumber = enuExceptionNumber.AU3x4201_Init_Error
            Trace.TraceError("Error : " & Cex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Cex
        Finally
            ' Only the local references are cleared; the document itself is not closed and stays
            ' open in Word for PreTest.
            vioFolInfos = Nothing
            voioFileInfos = Nothing
            vioFolderPathInfo = Nothing
            vioDestDoc = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active document, which after Init is normally the working copy.
    ''' </summary>
    Public Overrides Function InitComplete() As [AssignedUnit].ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'Déclarations
        Try
            '----------------------------------------------
            '----------- Les tâches finales -----------
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The Count check ensures ActiveDocument is read only when at least one document
                ' is open in Word.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch Excp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim Cex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            Cex.ErrorNumber = enuExceptionNumber.AU3x4201_InitComplete_Error
            Trace.TraceError("Error : " & Cex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Cex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in order and stops at the first one that is not Ok, returning that state so
    ''' the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As [AssignedUnit].ReadyState
        Dim vioDocumentToTest As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '-----------------------------------------------------------
            '----------- Les tâches communes à toutes les Assigned Units -------------
            'Initialise les parares de connexion à MSWORD pour tests
            Dim vioReadyState As [AssignedUnit].ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The common connection step must succeed before the application is activated and the
            ' document is looked up.
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If
            'Active l'application et mise en premier plan
            My.Component.ApplicationManager.Activate()

            '------------------------------------------------------------------------------
            '----------- Les tâches propres à l'Assigned Unit (spécifique) -------------
            'Récupère le document de travail
            vioReadyState = My.Component.PreTest.GetDocument(Resources, vioDocumentToTest, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The document is looked up by its full path in the working folder, combining that
            ' folder with the destination name that Init used.
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            'Contrôle si le document est actif
            vioReadyState = My.Component.PreTest.IsDocumentActive(Resources, vioDocumentToTest)
            ' Fails when the working document is not the active one.
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            'Vérification de la numérotation
            vioReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, vioDocumentToTest, pioUserParameters)
            ' The numbering check is given the settings saved in PreInit, so it depends on that
            ' phase having stored them.
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' Fixed list of seven bookmark names passed to the bookmark check.
            Dim vioBookmarkNames() As String = New String() {"e01", "s01", "s02", "s03", "s04", "s05", "s06"}
            vioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, vioDocumentToTest, vioBookmarkNames)
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If


        Catch Excp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim Cex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, e)
            Cex.ErrorNumber = enuExceptionNumber.AU3x4201_PreTest_Error
            Trace.TraceError("Error : " & Cex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Cex
        Finally
            ' Clears the local reference only; the document stays open for the test and
            ' TestComplete phases.
            vioDocumentToTest = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Order matters: document settings are restored before the working file is closed, and
    ''' application settings are restored after other files are closed. The final check then
    ''' confirms that nothing is still open in the working or template folder.
    ''' </summary>
    Public Overrides Function TestComplete() As [AssignedUnit].ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        'Déclarations
        Try

            '-----------------------------------------------------------
            '----------- Les tâches communes à toutes les Assigned Unit-------------
            Dim vioReadyState As [AssignedUnit].ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            'Avec vérification de l'Output
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers the folder check, and a
                ' failing check returns its own state instead of None.
                If vioReadyState.ReadyState = [AssignedUnit].ReadyState.EnuReadyState.None Then
                    'Vérification de l'absence de fichiers
                    Dim vioCloseReadyState As [AssignedUnit].ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If vioCloseReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return vioCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok common state returns here, so none of the unit-specific restore or
                ' close steps run.
                Return vioReadyState
            End If

            '------------------------------------------------------------------------------
            '----------- Les tâches propres à l'Assigned Unit (specifique) -------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres fichiers actifs 
            vioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other open files cannot be closed, application settings are left unrestored and
            ' the folder check is skipped.
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vioReadyState
            End If

            'Restaurer les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Vérification de l'absence de fichiers
            vioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Last step; a non-Ok state here means a file in the working or template folder is
            ' still open.
            If vioReadyState.ReadyState <> [AssignedUnit].ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vioReadyState
            End If

        Catch Excp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim Cex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, e)
            Cex.ErrorNumber = enuExceptionNumber.AU3x4201_TestComplete_Error
            Trace.TraceError("Error : " & Cex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Cex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step returned Ok; the base class gives the final state.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
