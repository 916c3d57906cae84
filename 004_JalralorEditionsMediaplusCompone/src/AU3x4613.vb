' Runs one assigned unit based on a Word document through the phases of a test procedure; each
' phase overrides the base manager and returns a ReadyState. PreInit checks that Word is
' installed, empties the template folder and stores the user's application settings in
' pioUserParameters. Init copies the unit's document into its working folder, opens and maximizes
' it, and saves document settings into that same field. PreTest checks Word, the document, its
' bookmarks and its shapes before a test, and TestComplete restores both kinds of settings and
' closes the files. Every phase pairs DebutTrace with a FinTrace on each exit path, and the shared
' field means PreInit must run before Init and TestComplete.
#Region "Imports"
#End Region
#Region "Class AU3x4613"
Partial Friend Class AU3x4613
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables"
    'sauvegarde des paramètres utilisateurs
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and reads and writes the base field pioPaths directly.
    ''' Paths(Resources) is the working folder that Init copies the document into and that PreTest
    ''' rebuilds the document path from, while FullTemplatePath(Resources) is the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region


#Region "Phases qui n'existent qu'une fois par Procedure de Test"


    ''' <summary>
    ''' Returns a non-Ok ReadyState from the installation check as soon as it fails; otherwise it
    ''' returns the base class's PreInit result once the folder cleanup, common tasks and settings
    ''' save have all succeeded.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'On vérifie si Word est installé
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here happens before EmptyTheFolder, so the template folder is emptied only
            ' after Word is confirmed as installed.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ioReadyState
            End If

            'Je vide le répertoire Template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'On réalise les taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'On sauvegarde les paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Throw without an operand passes the exception on unwrapped with its stack trace, so
            ' its own ErrorNumber is kept rather than replaced by this phase's number.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, tagged with the
            ' PreInit number from enuExceptionNumber, logged through Trace and thrown; the same
            ' pattern is repeated in every phase with its own number.
            Dim exAU3 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exAU3.ErrorNumber = enuExceptionNumber.AU3x4613_PreInit_Error
            Trace.TraceError("Error : " & exAU3.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exAU3
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base class has the last word on the ready state when every step above succeeded.
        Return MyBase.PreInit()
    End Function ' PreInit


    ''' <summary>
    ''' Copies, opens and maximizes the unit's document, then saves document settings into
    ''' pioUserParameters, which PreInit must already have filled.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfos, ioFolder As Client.Plugin.Base.Component.FolderInfos

        Try
            'Copie du document Bases de l'unité
            ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths(Resources)
            ' The source file is copied under a different name, File_DestinationName_1, and that
            ' name is what both Open below and GetDocument in PreTest look for.
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            'Pour les armoires
            ioFolder = New Client.Plugin.Base.Component.FolderInfos
            ioFolder.SourceFolder = Paths.SourceFilePath
            ' This second copy goes to the template folder that PreInit emptied, and unlike the
            ' first it adds no FileInfos entry to its list.
            ioFolder.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolder)

            'Ouvre le document Bases dans Word
            'Définit l'objet Document (une variable unique pour l'ensemble de la méthode, elle peut être factorisée en mode base)
            With My.Component.ApplicationManager.Application.Documents
                ' The full path is built from the destination folder and destination name, which
                ' is the same path PreTest rebuilds from Paths(Resources), so both phases address
                ' the same file.
                ioDoc = .Open(FileName:=IO.Path.GetFullPath(IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                ioDoc.Activate()
            End With

            'Cette action sert à maximiser la fenêtre associée
            If Not (ioDoc Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde les paramètres document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'On réalise les tâches finales
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exAU3 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exAU3.ErrorNumber = enuExceptionNumber.AU3x4613_Init_Error
            Trace.TraceError("Error : " & exAU3.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exAU3
        Finally
            ' Only the local references are cleared here; the document itself is left open in Word
            ' for PreTest and is closed later by CloseWorkingFile in TestComplete.
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            ioFolder = Nothing
            ioDoc = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function ' Init


    ''' <summary>
    ''' Runs a chain of checks before a test, and each one returns its non-Ok ReadyState at once so
    ''' that later checks never run on a missing or inactive document.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDoc As Microsoft.Office.Interop.Word.Document = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Met à jour l'objet Document
            'Vérifie qu'aucun message d'erreur n'est actif. Utilise la même variable que celle utilisée par la méthode Init
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioReadyState
            End If

            'Force l'activation de l'application Word
            My.Component.ApplicationManager.Activate()

            'Récupère l'objet Document sur le fichier de l'unité
            ioReadyState = My.Component.PreTest.GetDocument(Resources, ioDoc, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' ioDoc starts as Nothing and is handed to GetDocument; the window, bookmark and shape
            ' checks below all work on whatever it holds after this call.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioReadyState
            End If

            'Vérifie si une fenêtre est active
            ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDoc)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioReadyState
            End If

            'Vérifie si les marque-pages sont présents dans le document
            Dim astrBookmarksNames() As String

            ' The document must contain both the e01 and s01 bookmarks or the phase stops with the
            ' state returned by IsBookmarkOK.
            astrBookmarksNames = {"e01", "s01"}
            ioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioDoc, astrBookmarksNames)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioReadyState
            End If

            'Présence des Shapes pba613, lev613, cim613 et 180a613 
            ioReadyState = isShapes613Ok(ioDoc)
            ' isShapes613Ok has a matching isShapes613Ok_Error value in enuExceptionNumber.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ioReadyState
            End If

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exAU3 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exAU3.ErrorNumber = enuExceptionNumber.AU3x4613_PreTest_Error
            Trace.TraceError("Error : " & exAU3.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exAU3
        Finally
            ' Only the local reference is dropped; the document stays open for the test.
            ioDoc = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function ' PreTest


    ''' <summary>
    ''' Restores document settings, closes the working file, closes other files, restores
    ''' application settings and finally closes every file in the unit and template folders,
    ''' stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Fin du test de la fonctionnalité
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'On réalise les tâches communes
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers the folder cleanup. If that cleanup
                ' fails, its own state is returned; otherwise the original None is returned. Any
                ' other non-Ok state is returned with no cleanup.
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme tous les fichiers
                    'pour éviter que Word nous demande le nom des fichiers à sauvegarder 
                    Dim ioReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' The same pair of folders, the working folder and the template folder, is
                    ' used here and in the closing step at the end of the method.
                    ioReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ioReadyState2
                    End If
                End If
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ioReadyState
            End If

            'On restaure les paramètres documents
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'On ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'On ferme tous les autres fichiers étrangers à l'unité
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The document settings restore comes before CloseWorkingFile so it runs while the
            ' working file is still open, and the application settings restore waits until the
            ' other files are closed.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ioReadyState
            End If

            'On restaure les paramètres applicatifs
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'On ferme tous les fichiers
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure at this last step is still returned even though settings have already been
            ' restored and the working file closed.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ioReadyState
            End If

        Catch exWindowsApplication As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exAU3 As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exAU3.ErrorNumber = enuExceptionNumber.AU3x4613_TestComplete_Error
            Trace.TraceError("Error : " & exAU3.ToString())
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exAU3
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function ' TestComplete

#End Region

#Region "Enumérations"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase or helper. Each catch block
    ''' above sets the value matching its own phase, and the values are not contiguous.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4613_PreInit_Error = 2021788
        AU3x4613_Init_Error = 2021789
        AU3x4613_InitComplete_Error = 2021790
        AU3x4613_PreTest_Error = 2021791
        AU3x4613_Test_Error = 2021792
        AU3x4613_TestComplete_Error = 2021794
        AU3x4613_isShapes613Ok_Error = 2021795
    End Enum
#End Region


End Class ' AU3x4613
#End Region
