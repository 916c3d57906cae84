Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports wd = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component

''' <summary>
''' Notice d'utilisation de chaque unité
''' </summary>
''' <remarks></remarks>
Class AU3x4611
    Inherits V1.AssignedUnit.Manager

#Region " Declaration des variables "

    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Constante "
    Enum enuExceptionNumber
        ''' <summary>
        ''' Values count up by one from this base, so Init_Error is 2021745, TestComplete_Error
        ''' is 2021749 and AnalyseDocument_Error is 2021750. Inserting or reordering members
        ''' renumbers everything after them.
        ''' </summary>
        AU3x4611_PreInit_Error = 2021744
        AU3x4611_Init_Error
        AU3x4611_InitComplete_Error
        AU3x4611_PreTest_Error
        AU3x4611_Test_Error
        AU3x4611_TestComplete_Error
        AU3x4611_AnalyseDocument_Error
    End Enum
#End Region

#Region " Property "
    ''' <summary>
    ''' GUID de l'unité (Indispensable)
    ''' Utiliser l'outil guidgen pour le générer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base member. This view casts the shared pioPaths field, so CType
    ''' throws if that field holds some other Paths type.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Phases "

#Region " PreInit "
    Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim objReadyState As AssignedUnit.ReadyState

        ' Every return and throw path below calls FinTrace exactly once to match this
        ' DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Verifie si l'application est installée
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' When the application is not ready, PreInit returns before the template folder is
            ' emptied, Word is closed or settings are saved.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
            'Vide le répertoire template de l'application Common
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Fermeture de l'application Ms Word v14 si elle est ouverte
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            'Sauvegarde les paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch exp As WindowsApplicationException
            ' The application exception is rethrown unchanged so that its own ErrorNumber
            ' reaches the caller. Only other exceptions are wrapped with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On remonte l'exception applicative
            Throw
        Catch exp As Exception
            ' The original exception is kept as the inner exception. Only the message and the
            ' phase number are added.
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            objException.ErrorNumber = enuExceptionNumber.AU3x4611_PreInit_Error

            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This is reached only when every step succeeded, and the base class decides the final
        ' state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    Overrides Function Init() As AssignedUnit.ReadyState
        Dim objFileInfos As FileInfos
        Dim objFolderInfos, objFullTemplateFolderInfos As FolderInfos
        Dim objDocument As wd.Document

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Copier le fichier test dans l'application Common
            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths(Resources)

            ' Source and destination names come from separate resources, so the copied file
            ' can be renamed.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            FileSystem.FileCopy(objFolderInfos)
            'Copier les fichiers templates dans l'application Common Template
            objFullTemplateFolderInfos = New FolderInfos
            objFullTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
            objFullTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)

            FileSystem.FileCopy(objFullTemplateFolderInfos)
            'Ouvrir les documents templates ou fichiers tests
            objDocument = ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objDocument.Activate()
            If objDocument IsNot Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = wd.WdWindowState.wdWindowStateMaximize
            'Sauvegarde les paramètres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)
            'Effectue les actions communes de fin de phase
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On remonte l'exception applicative
            Throw
        Catch exp As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            objException.ErrorNumber = enuExceptionNumber.AU3x4611_Init_Error

            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException
        Finally
            ' Only the local references are cleared. The opened document stays open in Word
            ' for the test.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objFullTemplateFolderInfos = Nothing
            objDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " PreTest "
    ''' <summary>
    ''' Verifie que l'application Microsoft Word V14 est ouverte, que le document demandé est ouvert  et actif, 
    ''' ainsi que les signets ancres et les types des shapes pour contrôler l'intégrité du document.
    ''' </summary>
    ''' <returns>le statut de l'unité</returns>
    ''' <remarks>Microsoft Word V14</remarks>
    Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objDocument As wd.Document = Nothing
        Dim objReadyState As AssignedUnit.ReadyState
        Dim sBookmarkOf As String()

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Verifie si l'application Ms Word V14 est ouverte
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'Activer l'application Ms Word  v14 
            ApplicationManager.Activate()
            'Activer l'application MS Word V14 si nécessaire
            objReadyState = My.Component.PreTest.GetDocument(Resources, objDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'Teste qu'il n'y ait pas d'autre document qui soit actif 
            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, objDocument)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'Verifie les signets ancres
            sBookmarkOf = New String() {"e01", "s01"}
            objReadyState = My.Component.PreTest.IsBookmarkOK(Resources, objDocument, sBookmarkOf)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
            'Test les shapes
            objReadyState = My.Component.PreTest.isShapesOk(Resources, objDocument)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On remonte l'exception applicative
            Throw
        Catch exp As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            objException.ErrorNumber = enuExceptionNumber.AU3x4611_PreTest_Error

            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException
        Finally
            ' Only the local reference is cleared. The document itself is left open.
            objDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Testcomplete"

    ''' <summary>
    ''' Remise en état initial de l'application
    ''' - Restaure tous les paramètres initiaux
    ''' - Fermer le fichier de travail, sans sauvegarde
    ''' - Fermer tout autre document ouvert, sans sauvegarde
    ''' - Vide le dossier qui contient le document ouvert par l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim objReadyState As AssignedUnit.ReadyState
        Dim objFolderReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A No state still empties the unit's folders before it is returned. Any other
                ' non-Yes state is returned without cleanup. If the cleanup itself fails, its
                ' state is returned in place of the CommonTasks state.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les documents ouverts + Empty le repertoire template si demandé
                    objFolderReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If objFolderReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objFolderReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If
            'Réinstalle les paramètres sauvegardés pour le document actif
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermer tout autre document ouvert, sans sauvegarde
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'N'a pas pu fermer tous les documents ouverts
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If
            'Réinstalle les paramètres sauvegardés pour l 'application ouvert par le document actif
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            'Vide le dossier temporaire
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ferme tous les documents ouverts + empty le repertoire template si demandé
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On remonte l'exception applicative
            Throw
        Catch exp As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            objException.ErrorNumber = enuExceptionNumber.AU3x4611_TestComplete_Error

            Trace.TraceError("Error : " & objException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region " Sub ou fonction "

#End Region

End Class
