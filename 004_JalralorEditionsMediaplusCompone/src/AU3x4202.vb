#Region "Options"
REM ------------------------------------------------------------------------------
REM File Name : AU3x4202.vb
REM Component : CP3x4202
REM Modules   : CP0x4202.vb module 
REM $Header: 29/07/09 14:17 $
REM ------------------------------------------------------------------------------
#End Region
#Region "Historique"
REM ------------------------------------------------------------------------------
REM - Date       : $Date: 29/07/09 14:17 $
REM - Version    : $Revision: 1.1 $
REM - Role       : Version initiale
REM ------------------------------------------------------------------------------
#End Region

#Region "Imports"
Imports System
Imports Microsoft.Office.Interop
Imports System.Diagnostics
imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component
Imports System.IO
#End Region

''' <summary>
''' Ouverture d'un document word avec smartstyles et numéroteur. Insertion d'un renvoi
''' </summary>
Friend Class AU3x4202 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    ''' <summary>
    ''' Filled by PreInit and read by Init, PreTest and TestComplete, so the unit must run its
    ''' phases on one instance in that order. If PreInit returns early or fails before
    ''' SaveParamApplication, this stays Nothing for the later phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number per phase, so a logged error shows which phase raised it.
        ''' </summary>
        AU3x4202_PreInit_Error = 2021306
        AU3x4202_Init_Error = 2021307
        AU3x4202_InitComplete_Error = 2021308
        AU3x4202_PreTest_Error = 2021309
        AU3x4202_Test_Error = 2021310
        AU3x4202_TestComplete_Error = 2021311
    End Enum
    
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property
    
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths   
        Get
            ' CType on a reference type throws InvalidCastException if pioPaths holds a Paths of
            ' another type, so the base field must be set with this component's Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    
    '#Region "PRE-INIT"
    ''' <summary>
    ''' Traitement de Pré-initialisation de l'unité
    ''' </summary>
    ''' <returns>retourne l'état de préparation de l'unité</returns>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path calls FinTrace before returning or throwing, so each DebutTrace has a
        ' matching end.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState 'Utilisée pour le test REET_CODE
            
            ' On va donc rechercher la version de word utilisé
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreInit.isApplicationInstalled(Resources)
            ' Stops before any folder is emptied or any settings are saved when Word is not ready,
            ' so nothing is changed on this path.
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If
                        
            'Dans le PreInit, on vide le dossier TPL_EditionInformatique
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
                        
            'Dans le PreInit, on ferme tous les fichiers dans le dossier EditionInformatique
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des parametres generaux
            pioUserParameters = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreInit.SaveParamApplication(Resources)
           
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Composant
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Component exceptions are rethrown unchanged so their own ErrorNumber survives. Only
            ' other exceptions are wrapped with this phase's number below.
            Throw
        Catch ex As Exception
            Dim pioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            pioException.ErrorNumber = enuExceptionNumber.AU3x4202_PreInit_Error

            ' Only wrapped exceptions are logged here. Rethrown component exceptions are not
            ' logged by this class.
            Trace.TraceError("Error : " & pioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function
    '#End Region 'PRE-INIT
    
    '#Region "INIT"
    ''' <summary>
    ''' Traitement d'Initialisation de l'unité
    ''' </summary>
    ''' <returns>retourne l'état de préparation de l'unité</returns>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioCopy As FileInfos
        Dim pioOriginDestinationFolder As FolderInfos
        Dim pioFolderCreationTemplateFolder As FolderInfos
        Try
            'Creation d'un Folder info qui contient les informations sur les fichiers à copier
            pioOriginDestinationFolder = New FolderInfos
            pioOriginDestinationFolder.SourceFolder = Paths.SourceFilePath
            pioOriginDestinationFolder.DestinationFolder() = Paths.Item(Resources)
                               
            'Crée un objet fileInfos avec les parametres = nom fichier Source et un nom destination
            pioCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'On ajoute l'objet fileInfos crée et rempli dans le folderInfos
            pioOriginDestinationFolder.FileInfosList.Add(pioCopy)
            
            ' Copies File_SourceName_1 from the source folder into the working folder under
            ' File_DestinationName_1, so the opened file carries the destination name.
            FileSystem.FileCopy(pioOriginDestinationFolder)
            
            'de la source vers le creation de Template
            pioFolderCreationTemplateFolder = New FolderInfos
            ' This copy targets the template folder that PreInit emptied, so PreInit must run
            ' before Init.
            pioFolderCreationTemplateFolder.SourceFolder = Paths.SourceFilePath
            pioFolderCreationTemplateFolder.DestinationFolder = Paths.FullTemplatePath(Resources)
            
            ' Methode permettant la copie d'un fichier
            FileSystem.FileCopy(pioFolderCreationTemplateFolder)
            
            'Ouverture du fichier créé
            Dim pioWordDocumentCollection As Microsoft.Office.Interop.Word.Documents = ApplicationManager.Application.Documents
            ' The path is working folder plus File_DestinationName_1. PreTest rebuilds the same
            ' path to find the document, so the copy destination, this path and the PreTest path
            ' must use the same resource key.
            pioWordDocument = pioWordDocumentCollection.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioOriginDestinationFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            pioWordDocument.Activate()
           
            If Not pioWordDocument Is Nothing Then
                ' Maximises Word's active window, which Activate just set to the exercise
                ' document.
                ApplicationManager.Application.ActiveWindow.WindowState() = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
           
            'Modification des parametres Document Utilisateur
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.Init.SaveParamDocument(pioUserParameters)
            'Récupération de l'identifiant du ticket de la version du document
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths)

            
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Composant
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioException.ErrorNumber = enuExceptionNumber.AU3x4202_Init_Error

            Trace.TraceError("Error : " & pioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioException
        Finally
            ' Only the local references are cleared. The document itself stays open in Word for
            ' the later phases.
            pioOriginDestinationFolder = Nothing
            pioCopy = Nothing
            pioFolderCreationTemplateFolder = Nothing
            pioWordDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base result is reached only after both copies, the open and FinalTasks succeed.
        Return MyBase.Init()
    End Function
    '#End Region 'INIT
    
    '#Region "INIT-COMPLETE"
    ''' <summary>
    ''' Traitement d'Initcomplete complémantant au Init
    ''' </summary>
    ''' <returns>retourne l'état de préparation de l'unité</returns>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Enregistrement du document ouvert
            If Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Saves only when Word has at least one document open. It saves the active
                ' document, which is expected to be the one Init opened and activated.
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
            
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Composant
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pioException.ErrorNumber = enuExceptionNumber.AU3x4202_InitComplete_Error

            Trace.TraceError("Error : " & pioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    '#End Region 'INIT-COMPLETE
    
    '#Region "PRE-TEST"
    ''' <summary>
    ''' Traitement de Pré-Test de l'unité
    ''' </summary>
    ''' <returns>retourne l'état de préparation de l'unité</returns>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim vsuBookmarksName() As String 'Tableau de noms de signet 
            
            'On vérifie que les dossier ne contiennent pas déjà des fichiers Word
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState 'Utilisée pour le test REET_CODE
            ' Each check returns its state on the first non-Ready result, so the later checks
            ' (active document, numbering, bookmarks) run only when all earlier ones pass.
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            
            'Activation de Word
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.ApplicationManager.Activate()
            
            'Recuperation du Document 
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreTest.GetDocument(Resources, pioWordDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            
            'Test Document Actif
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreTest.IsDocumentActive(Resources, pioWordDocument)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            
            'Test du numéroteur
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreTest.IsNumberparagraphOK(Resources, pioWordDocument, pioUserParameters)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
            
            'Test des signets
            vsuBookmarksName = New String() {"e01", "s01", "s02"}
            ' The document must hold the bookmarks e01, s01 and s02. Renaming a bookmark in the
            ' exercise file means changing this list too.
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.PreTest.IsBookmarkOK(Resources, pioWordDocument, vsuBookmarksName)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If
                        
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Composant
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim pioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pioException.ErrorNumber = enuExceptionNumber.AU3x4202_PreTest_Error

            Trace.TraceError("Error : " & pioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioException
        Finally
            pioWordDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    '#End Region 'PRE-TEST
    
    '#Region "TEST-COMPLETE"
    ''' <summary>
    ''' Traitement du Test Complete de l'unité
    ''' </summary>
    ''' <returns>retourne l'état de préparation de l'unité</returns>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                ' On ReadyCancel, the files in the working and template folders are closed first.
                ' If that close fails, its state is returned in place of the original one.
                If pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les documents ouverts
                    Dim pioReadyStateCloseAll As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    pioReadyStateCloseAll = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If pioReadyStateCloseAll.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                        'fin du composant
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioReadyStateCloseAll
                    End If
                End If
                'fin du composant
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' The original non-Ready state is returned even when the close above succeeded, so
                ' the caller still sees the cancel.
                Return pioReadyState
            End If
            
            'Restauration des parametres du document de Travail
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            
            'Fermeture du Fichier Word avec Numérotation
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            
            'Fermeture des autres documents ouverts
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ready result here returns before RestoreParamApplication and before the final
            ' folder close, so the application parameters saved in PreInit are not restored on
            ' this path.
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                'fin du composant
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            
            'Restauration des parametres Application
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            
            'Fermeture de tous les documents ouverts
            pioReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Runs after both parameter restores, so the settings are put back before the working
            ' and template folders are closed.
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then 'retourne une valeur de Statutmanager.EnuStatut
                'fin du composant
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            
            
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            'Composant
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim pioException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pioException.ErrorNumber = enuExceptionNumber.AU3x4202_TestComplete_Error

            Trace.TraceError("Error : " & pioException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base result is reached only when every close and restore returned Ready.
        Return MyBase.TestComplete()
    End Function
    '#End Region 'TEST-COMPLETE
    
End Class
