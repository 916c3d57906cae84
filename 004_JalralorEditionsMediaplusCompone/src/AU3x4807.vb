' Drives one Word exercise through its lifecycle phases: it checks that Word is installed, copies
' a working document into place, opens it, verifies it before the test and tidies up afterwards.
' PreInit stores the user's application settings in pioUserParameters. Init adds the document
' settings to that same object, and TestComplete restores both, so PreInit must run first. Each
' phase stops at the first check that is not OK and returns that state. Otherwise it returns the
' base class result. A WindowsApplicationException passes through unchanged, and any other
' exception is wrapped with the phase's number from enuExceptionNumber.
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4807
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the user settings captured by SaveParamApplication in PreInit. It is then handed to
    ''' SaveParamDocument in Init and to both Restore calls in TestComplete. If PreInit returned
    ''' early or failed before the save, it is still Nothing when those calls run.
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Error numbers that the Catch blocks put on the wrapped exception, so a logged error shows
    ''' which phase failed; the values run consecutively from 2021845.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU3x4807_PreInit_Error = 2021845

        AU3x4807_Init_Error = 2021846

        AU3x4807_InitComplete_Error = 2021847

        AU3x4807_PreTest_Error = 2021848

        AU3x4807_Test_Error = 2021849

        AU3x4807_TestComplete_Error = 2021850

    End Enum


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#Region "Propriétés"
    ''' <summary>
    ''' Shadows the inherited Paths member and reads and writes pioPaths. It is used both through
    ''' its members (SourceFilePath, FullTemplatePath) and in the Paths(Resources) form, which gives
    ''' the folder that holds the working file.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim lpeReadyState As AssignedUnit.ReadyState

            ' If the application is not reported Ok, the state is returned as is, so the template
            ' folder is not emptied and no settings are saved.
            lpeReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            'Uniquement si le composant est installable
            If lpeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return lpeReadyState
            End If

            ' The template folder is emptied here, before Init copies into it, so files left from
            ' an earlier run do not stay beside the new copy.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The settings are captured after the common tasks. TestComplete later restores
            ' whatever this call returns.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim lopEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lopEx.ErrorNumber = enuExceptionNumber.AU3x4807_PreInit_Error
            Trace.TraceError("Error : " & lopEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw lopEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step succeeded; the local ready state is then dropped and the
        ' base implementation decides the result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim lopDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim lopFilesInfos As Client.Plugin.Base.Component.FileInfos
        Dim lopFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim lopTemplateFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Try
            lopFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            lopFoldersInfos.SourceFolder = Paths.SourceFilePath
            lopFoldersInfos.DestinationFolder = Paths(Resources)

            ' One source and destination pair, both named from resources, so the file can be
            ' renamed as it is copied into the working folder.
            lopFilesInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lopFoldersInfos.FileInfosList.Add(lopFilesInfos)

            ' copy file to location
            Client.Plugin.Base.Component.FileSystem.FileCopy(lopFoldersInfos)

            ' copy file to template location
            lopTemplateFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            ' A second copy from the same source folder into the template folder, built with no
            ' FileInfos of its own.
            lopTemplateFoldersInfos.SourceFolder = Paths.SourceFilePath
            lopTemplateFoldersInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lopTemplateFoldersInfos)

            ' The path is built from the same destination folder and destination name as the first
            ' copy, so the freshly copied file is the one that opens.
            lopDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lopFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            lopDoc.Activate()

            If Not (lopDoc Is Nothing) Then
                ' Maximizes Word's active window, which is the document just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Adds the document-level settings to the object PreInit filled, so TestComplete can
            ' restore them before the working file closes.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Restauration des fichiers interdits par défaut
            'Modification du dossier par défaut ( uniquement si au moins un appel au dossier "mes documents"
            'Pas de bug explicable mais configuration par défaut inamvible

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lopEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lopEx.ErrorNumber = enuExceptionNumber.AU3x4807_Init_Error
            Trace.TraceError("Error : " & lopEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw lopEx
        Finally
            ' Only the local references are cleared, on success or failure alike; the document
            ' opened above stays open in Word.
            lopFoldersInfos = Nothing
            lopFilesInfos = Nothing
            lopTemplateFoldersInfos = Nothing
            lopDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Runs a chain of checks, common tasks, then finding the document, then checking it is active,
    ''' then checking its bookmarks, and returns the first state that is not OK.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim lopDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim lopRetour As AssignedUnit.ReadyState
            Dim listeSignet() As String

            lopRetour = My.Component.PreTest.CommonTasks(Resources)

            'CONTINUE SEULEMENT SI LE RESULTAT EST OK
            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lopRetour
            End If

            ' Word is activated before the document lookup and the active-document check that
            ' follow.
            My.Component.ApplicationManager.Activate()

            ' Looks for the same path that Init opened: the Paths(Resources) folder joined with
            ' the File_DestinationName_1 name.
            lopRetour = My.Component.PreTest.GetDocument(Resources, lopDoc, System.IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lopRetour
            End If

            lopRetour = My.Component.PreTest.IsDocumentActive(Resources, lopDoc)

            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lopRetour
            End If

            'Créer liste signets attendus
            ReDim listeSignet(2)
            listeSignet(0) = "e01"
            listeSignet(1) = "s01"
            listeSignet(2) = "t01"

            ' The document passes only if IsBookmarkOK reports OK for these three names; any other
            ' state is returned to the caller.
            lopRetour = My.Component.PreTest.IsBookmarkOK(Resources, lopDoc, listeSignet)
            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return lopRetour
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lopEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lopEx.ErrorNumber = enuExceptionNumber.AU3x4807_PreTest_Error
            Trace.TraceError("Error : " & lopEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw lopEx
        Finally
            lopDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Restores the user's settings and closes files once the test is over. Closing all files in
    ''' the working and template folders comes last.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim lopRetour As AssignedUnit.ReadyState

            lopRetour = My.Component.TestComplete.CommonTasks(Resources)

            'Continue que si le retour est = 1 
            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                'Si retour = 0 Continue en fermant tous les fichiers dans les dossier Jalralor
                If lopRetour.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim lopRetourFermeture As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' A failed closing takes priority, and its state replaces the one from
                    ' CommonTasks.
                    If lopRetourFermeture.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        '== Ferme tous les fichiers 
                        Return lopRetourFermeture
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                'Quoi qu'il arrive RETOURNE le resultat Abort.
                Return lopRetour
            End If

            'Restauratiion des paramètres par défauts
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Ferme le fichier de travail
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres fichiers Word
            lopRetour = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return lopRetour
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same closing call as the None branch above, run here at the end of the normal
            ' path.
            lopRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If lopRetour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                '== Ferme tous les fichiers 
                Return lopRetour
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lopEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lopEx.ErrorNumber = enuExceptionNumber.AU3x4807_TestComplete_Error
            Trace.TraceError("Error : " & lopEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw lopEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every closing step returned OK.
        Return MyBase.TestComplete()
    End Function


End Class
