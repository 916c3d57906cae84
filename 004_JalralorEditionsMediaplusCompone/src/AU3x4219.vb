' Runs a Word-based unit through the plugin base lifecycle of PreInit, Init, InitComplete, PreTest
' and TestComplete. Each override does its own steps and then returns the matching base method's
' result. When a helper returns a ready state other than Ok, that state is returned at once and
' the base method is skipped. PreInit stores the user's application preferences in
' pioUserParameters, which Init and TestComplete later read, so PreInit must run first. Init
' copies the files that PreTest reopens and TestComplete closes. A WindowsApplicationException is
' rethrown unchanged; any other exception is wrapped with this phase's number from
' enuExceptionNumber.
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

''' <summary>
''' Supplies the Word-specific steps for each lifecycle phase, while the inherited Manager supplies
''' Resources, ApplicationManager, the pioPaths field and the base checks.
''' </summary>
Friend Class AU3x4219
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Constantes"
    ''' <summary>
    ''' Only the first member has an explicit value, so each later member is one higher: Init_Error
    ''' is 2021517, and TestComplete_Error is 2021521.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4219_PreInit_Error = 2021516
        AU3x4219_Init_Error
        AU3x4219_InitComplete_Error
        AU3x4219_PreTest_Error
        AU3x4219_Test_Error
        AU3x4219_TestComplete_Error
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Set only at the end of a successful PreInit. It stays unset if PreInit returns early or
    ''' throws, and Init and TestComplete pass it on without checking it.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters


#End Region

#Region "Propriétés"

#Region "Accesseurs"
    ''' <summary>
    ''' Gives a typed view of the inherited pioPaths field. Indexing it with Resources gives the
    ''' working folder, and FullTemplatePath gives the template folder.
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
    ''' The Debug and Release branches return the same fixed value, so the unit has one identity in
    ''' both builds. Each read creates a new Guid instance.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
#If CONFIG = "Debug" Then
            Get
                Return New System.Guid("19e3a10b-2eab-4525-bb23-d2ac6d989def")
            End Get
#End If

#If CONFIG = "Release" Then

            Get
                Return New System.Guid("19e3a10b-2eab-4525-bb23-d2ac6d989def")
            End Get
#End If

        End Property

#End Region

#End Region

#Region "Constructeurs"
#End Region

#Region "Méthodes Public"
    ''' <summary>
    ''' Steps run in this order: check that the application is installed, empty the template folder,
    ''' run the common tasks, then save the user's application preferences.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim poReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


            'L'application est elle installée
            poReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips the base PreInit and leaves pioUserParameters unset.
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return poReadyState
            End If

            ' The template folder is cleared before Init copies files into it, so files from an
            ' earlier run do not remain beside the new ones.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Appel des taches en commun 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)


            'Sauvegarde des préferences de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch loEx As WindowsApplicationException

            ' A WindowsApplicationException from a helper already has its own error number, so the
            ' plain Throw keeps it and its stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch loEx As Exception
            Dim loWeEx As WindowsApplicationException
            ' Any other failure is wrapped with number 2021516 and logged, with the original
            ' exception kept as the inner exception.
            loWeEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, loEx)
            loWeEx.ErrorNumber = enuExceptionNumber.AU3x4219_PreInit_Error
            Trace.TraceError("Error : " + loWeEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loWeEx
        End Try

        'Appel de la méthode d'initialisation de la classe parente (Contient les appels aux Checks)
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Copies the two named files into the working folder and the source folder into the template
    ''' folder. It then opens the first copied file in Word, maximizes its window and applies the
    ''' saved document preferences before the final common tasks.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim poDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Both FileInfos pair a source name with a destination name taken from Resources under the
        ' keys File_SourceName_n and File_DestinationName_n.
        Dim poFileInfos1, poFileInfos2 As Client.Plugin.Base.Component.FileInfos
        Dim poFolderInfos, poFoldersInfos As Client.Plugin.Base.Component.FolderInfos

        Try

            'Création de la liste des propriétés des fichiers JALRALOR
            poFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            ' The first copy job reads from the source path and writes into the working folder
            ' given by indexing Paths with Resources.
            poFolderInfos.SourceFolder = Paths.SourceFilePath
            poFolderInfos.DestinationFolder = Paths(Resources)

            'On copie le fichier dans le dossier MSO_landscape

            poFileInfos1 = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                                Resources.GetStringValue("File_DestinationName_1"))
            poFileInfos2 = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_2"), _
                                                                              Resources.GetStringValue("File_DestinationName_2"))
            ' The copy job carries exactly these two file pairs.
            poFolderInfos.FileInfosList.Add(poFileInfos1)
            poFolderInfos.FileInfosList.Add(poFileInfos2)
            Client.Plugin.Base.Component.FileSystem.FileCopy(poFolderInfos)

            'On copie le fichier dans le dossier \\MAT_UNITEASSIGNEE\Template\MSO_Landscape
            poFoldersInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The second copy job has no FileInfos added. It points at the template folder that
            ' PreInit emptied.
            poFoldersInfos.SourceFolder = Paths.SourceFilePath
            poFoldersInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(poFoldersInfos)
            'Ouverture du document et ajustement du mode d'affichage
            poDoc = ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(poFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The document opened from the working folder with File_DestinationName_1 becomes the
            ' active document. InitComplete saves the active document, and PreTest checks that
            ' this document is active.
            CType(poDoc, Microsoft.Office.Interop.Word._Document).Activate()

            'On vérifie si un document a été ouvert
            If Not poDoc Is Nothing Then
                'On défini l'état de la fenetre principale
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            'Enregistrer les preferences de l'utilisateur pour les documents appelés par l'application
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Appel des taches en commun
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch loEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch loEx As Exception
            Dim loWeEx As WindowsApplicationException
            loWeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, loEx)
            loWeEx.ErrorNumber = enuExceptionNumber.AU3x4219_Init_Error
            Trace.TraceError("Error : " + loWeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loWeEx
        Finally
            ' These references are cleared on success and on failure alike. The document itself
            ' stays open in Word for the later phases.
            poFolderInfos = Nothing
            poFileInfos1 = Nothing
            poFileInfos2 = Nothing
            poFoldersInfos = Nothing
            poDoc = Nothing
        End Try
        ' Reached only when no exception was thrown. The base Init result becomes the phase
        ' result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'Appel de la méthode d'initialisation de la classe parente (Contient les appels aux Checks)
        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Saves whichever document is active in Word, which is normally the one opened in Init.
    ''' Nothing is saved when no document is open.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Sauvegarde le document créé à partir du FTV remplis de l'image
            If ApplicationManager.Application.Documents.Count > 0 Then
                ' The Count check above avoids reading ActiveDocument when no document is open.
                CType(ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()
            End If

        Catch loEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch loEx As Exception
            Dim loWeEx As WindowsApplicationException
            loWeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, loEx)
            loWeEx.ErrorNumber = enuExceptionNumber.AU3x4219_InitComplete_Error
            Trace.TraceError("Error : " + loWeEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loWeEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'Appel de la méthode d'initialisation de la classe parente (Contient les appels aux Checks)
        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Runs three checks in order: the common pre-test tasks, finding the working document, and
    ''' checking that it is active. It stops at the first check that is not Ok.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim poDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' poDoc starts as Nothing and is passed to GetDocument and then to IsDocumentActive.
        Try
            Dim poReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Appel des taches en commun
            poReadyState = My.Component.PreTest.CommonTasks(Resources)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poReadyState
            End If

            'Activer l'application
            ApplicationManager.Activate()


            ' The path is built the same way as the file Init opened, from the working folder and
            ' File_DestinationName_1, so the same document is looked up.
            poReadyState = My.Component.PreTest.GetDocument(Me.Resources, poDoc, _
                                   System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))


            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poReadyState
            End If

            ' This check uses the poDoc passed to GetDocument above.
            poReadyState = My.Component.PreTest.IsDocumentActive(Resources, poDoc)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return poReadyState
            End If

        Catch loEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch loEx As Exception
            Dim loWeEx As WindowsApplicationException
            loWeEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, loEx)
            loWeEx.ErrorNumber = enuExceptionNumber.AU3x4219_PreTest_Error
            Trace.TraceError("Error : " + loWeEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loWeEx
        Finally
            ' Only this local reference is released; the document stays open.
            poDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'Appel de la méthode d'initialisation de la classe parente (Contient les appels aux Checks)
        Return MyBase.PreTest()

    End Function
    ''' <summary>
    ''' Returns Word to the user's earlier state. It restores the document preferences, closes the
    ''' working file, closes other unsaved files, restores the application preferences and closes
    ''' any file left open in the working or template folder.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim poReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' The state from the common tasks decides whether the cleanup below runs at all.
            poReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still closes every file in the working and template folders. If
                ' that close fails, its own state is returned; otherwise the original None is
                ' returned.
                If poReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' The argument order here matches the closing call at the end of the method:
                    ' working folder, then template folder, then resources.
                    Dim poCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    If poCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return poCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any state other than Ok is returned without restoring preferences.
                Return poReadyState
            End If


            'Restaurer les parametres utilisateur définis avant le lancement de l'application
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            'Fermer tous les document 
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            'Fermer tous les documents ayant une réference > 2 non enregistrés
            poReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' At this point the document preferences are already restored and the working file
            ' closed. If closing other files fails, the application preferences are not restored
            ' and the folders are not cleared.
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

            'Restaurer les parametres utilisateur applicatifs
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Fermer tous les document qui sont stockés dans le dossier MEDIAPLUS_Production, MEDIAPLUS_Export, et DossierTemplates
            poReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This is the last step, so a failure here leaves everything else already restored.
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

        Catch loEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch loEx As Exception
            Dim loWeEx As WindowsApplicationException
            loWeEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, loEx)
            loWeEx.ErrorNumber = enuExceptionNumber.AU3x4219_TestComplete_Error
            Trace.TraceError("Error : " + loWeEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loWeEx
        End Try
        ' Reached only when every step succeeded, so the base TestComplete runs after the cleanup.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Appel de la méthode finalisation de la classe parente (Contient les appels aux Checks)
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
