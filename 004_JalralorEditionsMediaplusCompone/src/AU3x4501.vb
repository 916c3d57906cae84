' Drives one Word exercise through the host's lifecycle phases: PreInit checks that the
' application is ready, empties the template folder and captures the user's Word settings. Init
' copies the source file into the working folder, copies into the template folder, then opens and
' maximizes the working copy. InitComplete switches the window to print view and saves. PreTest
' checks the opened document and its "e01" bookmark. TestComplete restores the captured settings
' and closes the files. The settings held in pioUserParameters are set in PreInit and read in Init
' and TestComplete, so PreInit must run first, and every phase turns an unexpected exception into
' a WindowsApplicationException carrying its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word
Imports System.IO

''' <summary>
''' Each phase override returns early with the first non-Ok ReadyState from a helper check and only
''' otherwise falls through to the base implementation, so the base class decides the final state of
''' a successful phase.
''' </summary>
Class AU3x4501
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    'Partie privée clipboard
    Private pioUserParameters As Tools.UserParameters

#Region "Constructeur"
    ''' <summary>
    ''' Constructeur par défault
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Obtient le Guid de l'unité attribuée
    ''' </summary>
    ''' <value>Identifiant unique de l'unité attribuée</value>
    ''' <remarks>Identifiant unique de l'unité attribuée</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Obtient ou définit l'objet Chemins de travail
    ''' </summary>
    ''' <value>chemins de travail(File_Name)</value>
    ''' <remarks>chemins de travail(File_Name)</remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base property and casts the base pioPaths field to Component.Paths,
            ' which exposes FullTemplatePath and the form indexed by Resources; CType throws
            ' InvalidCastException if the base field holds an incompatible type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' The setter writes straight to the base field, so this class and the base class
            ' always see the same Paths instance.
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region " IAssignedUnit "
    ''' <summary>
    ''' Pré - Initialisation de la classe
    ''' </summary>
    ''' <returns>Résultat de la pré - initialisation</returns>
    ''' <remarks>Méthode appelée par l'infrastructure</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below, whether an early return, a rethrow or the normal end, calls
        ' FinTrace exactly once to close this trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' When the application check is not Ok, the method returns before the temp folder is
            ' emptied or settings are saved, so pioUserParameters stays Nothing.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            'Suppression de tous les fichiers dans le dossier temp
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' The process name from Resources is passed along so the common tasks can act on the
            ' Word process.
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These saved settings are reused by SaveParamDocument in Init and by both restore
            ' calls in TestComplete; if PreInit has not reached this line, those calls receive
            ' Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch objEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so that its error number and
            ' message from the lower layer are kept.
            Throw
        Catch objEx As Exception
            ' Any other exception is wrapped, with the original kept as the inner exception, so
            ' callers only ever see WindowsApplicationException from this phase.
            Dim objWinAppEx As New WindowsApplicationException( _
               "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objEx)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4501_PreInit_Error
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check above was Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>Résultat de l'initialisation</returns>
    ''' <remarks>Méthode appelée par l'infrastructure</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try so the Finally block can clear it on every path.
        Dim objDocument As Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos
        Dim objTemplateFolderInfos As FolderInfos

        Try
            'Copie des fichiers sources  dans le dossier de travail
            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The working folder comes from Paths indexed by Resources; PreTest builds the
            ' document path from the same expression.
            objFolderInfos.DestinationFolder = Paths(Resources)

            ' The destination name key "File_DestinationName_1" is also used at the Open call
            ' below and in PreTest, so all three must name the same file.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            Call FileSystem.FileCopy(objFolderInfos)

            'Copie des fichiers dans le dossier template
            objTemplateFolderInfos = New FolderInfos
            objTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
            ' This is the same folder that PreInit empties and that TestComplete passes to
            ' CloseAllFilesInJalralorFolders.
            objTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)

            Call FileSystem.FileCopy(objTemplateFolderInfos)

            ' Path.Combine joins the folder and file name, and GetFullPath turns a relative result
            ' into an absolute one against the current directory, so Word gets a rooted path; for
            ' example "work" and "doc.rtf" become "work\doc.rtf" under the current directory.
            objDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Activation du document
            objDocument.Activate()

            If Not objDocument Is Nothing Then
                ' Maximizes the window that is active after Activate, which is meant to be the
                ' window of the document just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If


            'Sauvegarde des parametres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Tâches finales
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch objEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objEx As Exception
            Dim objWinAppEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4501_Init_Error
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objWinAppEx
        Finally
            ' Clearing these locals only drops the references; the Word document is not closed and
            ' stays open for InitComplete and PreTest.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objTemplateFolderInfos = Nothing
            objDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialisation de la classe complétée
    ''' </summary>
    ''' <returns>Résultat de l'initialisation</returns>
    ''' <remarks>Méthode appelée par l'infrastructure</remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Définir la vue en mode page
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = WdViewType.wdPrintView
                ' Saves whichever document is active, which is expected to be the working copy
                ' opened in Init.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch objEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objEx As Exception
            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4501_InitComplete_Error
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Pré - test de la classe
    ''' </summary>
    ''' <returns>Résultat du test</returns>
    ''' <remarks>Méthode appelée par l'infrastructure</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Filled by GetDocument below, then passed to the active-document and bookmark checks.
        Dim objDocument As Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim objReadyState As AssignedUnit.ReadyState
            Dim lstrBookmark As String()

            'Vérification du document source enregistré en .rtf
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks are ordered; the first one that is not Ok ends PreTest and its state is
            ' returned without running the later checks.
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Activation de l'application, récupération de travailwrite1.rtf
            My.Component.ApplicationManager.Activate()
            ' The working copy is located with the same folder and resource name that Init used to
            ' open it.
            objReadyState = My.Component.PreTest.GetDocument(Resources, objDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If


            '2)  Vérification que le document d'écriture est actif.
            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, objDocument)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            '3)  Vérifier que les signets sont présents et qu'ils sont intacts.
            'Seuls les signets contenus dans le modèle doivent être pris en compte.
            ReDim lstrBookmark(0)
            ' ReDim(0) gives a one-element array, so "e01" is the only bookmark checked.
            lstrBookmark(0) = "e01"
            objReadyState = My.Component.PreTest.IsBookmarkOK(Resources, objDocument, lstrBookmark)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch objEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objEx As Exception
            Dim objWinAppEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objEx)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4501_PreTest_Error
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objWinAppEx
        Finally
            objDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test complet de la classe
    ''' </summary>
    ''' <returns>Résultat du testcomplet</returns>
    ''' <remarks>Méthode appelée par l'infrastructure</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermer les documents restants dans les dossiers et le dossier template
                If (objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' The teardown order matters: document settings are restored first, then working file
            ' 1 is closed, then the other open files, then application settings, and the folder
            ' sweep runs last.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            'fermer le document travail.rtf
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'fermer tous les documents confts
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The application settings are left unrestored when closing the other files fails,
            ' because the method returns here first.
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'rétablir les paramètres de word
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermer les documents restants dans les dossiers et le dossier template
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The same folder sweep as the None branch above, run here after the settings have
            ' been restored.
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch objEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objEx As Exception
            Dim objWinAppEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objEx)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4501_TestComplete_Error
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Only a fully successful teardown falls through to the base TestComplete.
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Liste des codes d'erreur de cette classe
    ''' </summary>
    ''' <remarks>Liste des codes d'erreur de cette classe</remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The codes are consecutive, and each phase puts its own code on the exception it wraps,
        ''' so the number in a log points to the phase that failed.
        ''' </summary>
        AU3x4501_PreInit_Error = 2021109
        AU3x4501_Init_Error = 2021110
        AU3x4501_InitComplete_Error = 2021111
        AU3x4501_PreTest_Error = 2021112
        AU3x4501_Test_Error = 2021113
        AU3x4501_TestComplete_Error = 2021114
    End Enum
End Class
