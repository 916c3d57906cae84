' Runs one automated Word test unit through the lifecycle phases PreInit, Init, InitComplete,
' PreTest and TestComplete that it overrides from the manager base class. PreInit checks that the
' application is installed, empties the template folder, runs shared preparation and saves the
' user's Word settings into pioUserParameters. Init then copies two files into the working and
' template folders and opens a new maximized document, and TestComplete restores the saved
' settings, closes files and quits Word. Because pioUserParameters is filled in PreInit and read
' in Init and TestComplete, PreInit must run first. Every phase rethrows
' WindowsApplicationException unchanged, wraps any other exception with a phase-specific error
' number, and on success returns the base class's result.
Imports System.Resources
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU3x4412
    Inherits V1.AssignedUnit.Manager

#Region "Constantes propres aux AU"
    ''' <summary>
    ''' Each phase's catch block assigns its own value from this enum, so the ErrorNumber of a
    ''' logged or rethrown exception shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4412_PreInit_Error = 2021573
        AU3x4412_Init_Error = 2021574
        AU3x4412_InitComplete_Error = 2021575
        AU3x4412_PreTest_Error = 2021576
        AU3x4412_Test_Error = 2021577
        AU3x4412_TestComplete_Error = 2021578
    End Enum
#End Region

#Region "Proprietes privees"

    '****************************************************************************
    'Objet	      : Propriétés privées
    '****************************************************************************

    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Proprietes"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Accès aux informations générales sur les chemins
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' The path settings live in a field the class does not declare, so it comes from the
            ' base class. They are cast to the Word-specific Paths type on every read, and CType
            ' throws if that field holds an incompatible type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            ' The setter writes back into the same inherited field, so the base class and this
            ' class always see one shared Paths object.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methodes"

#Region "Methodes de test"
    '****************************************************************************
    'Objet	     : PreInit
    'Description :
    '****************************************************************************
    Public Overrides Function PreInit() As ReadyState

        ' Each exit path of this method, including the early return and both catch blocks, calls
        ' FinTrace exactly once to close this trace.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim lioReadyState As ReadyState

        Try

            ' A non-Ok state returns at once, before the folder is emptied and the settings are
            ' saved. pioUserParameters then stays unset, and later phases that read it receive it
            ' in that state.
            lioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioReadyState
            End If

            'Cette tache est a executer dans chacune des sous VU du CAS
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres word pour pouvoir les positioner correctement
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch aioExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace and stops an exception that is already
            ' wrapped from being wrapped a second time.
            Throw

        Catch aoExcept As Exception
            Dim lioAppException As WindowsApplicationException
            ' Any other failure is wrapped with the class name in the message and the original
            ' exception kept as the inner exception, so the root cause is still available.
            lioAppException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), aoExcept)
            lioAppException.ErrorNumber = enuExceptionNumber.AU3x4412_PreInit_Error
            Trace.TraceError("Error : " + lioAppException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lioAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit runs only after the checks and preparation above succeed, and its
        ' result becomes this phase's result.
        Return MyBase.PreInit()

    End Function

    '****************************************************************************
    'Objet	     : Init
    'Description :
    '****************************************************************************
    Public Overrides Function Init() As ReadyState

        ' Declared before the Try and set to Nothing so the Finally block can clear it even if Add
        ' fails.
        Dim lioDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim lioFolderInfos As FolderInfos
        Dim lioFileInfos As FileInfos
        Dim lioFolderInfos2 As FolderInfos
        Dim lioFileInfos2 As FileInfos
        Try
            '******************************************************************* 
            'Initialisation du fichier à utiliser pour le test 
            '******************************************************************* 
            lioFolderInfos = New FolderInfos
            ' The first copy sends File_SourceName_2 to the folder returned by the Paths default
            ' property for these Resources, renamed to File_DestinationName_2.
            lioFolderInfos.SourceFolder = Paths.SourceFilePath
            lioFolderInfos.DestinationFolder = Paths(Resources)

            lioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            lioFolderInfos.FileInfosList.Add(lioFileInfos)
            FileSystem.FileCopy(lioFolderInfos)

            ' The second copy sends File_SourceName_1 into the template folder that PreInit
            ' emptied, renamed to File_DestinationName_1.
            lioFolderInfos2 = New FolderInfos
            lioFolderInfos2.SourceFolder = Paths.SourceFilePath
            lioFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)

            lioFileInfos2 = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lioFolderInfos2.FileInfosList.Add(lioFileInfos2)
            FileSystem.FileCopy(lioFolderInfos2)

            ' Création d'un nouveau document à l'aide des modèles normaux "normal.dot" et de la frappe automatique (autotext) fournis par défaut avec Word
            'Instanciation d'un nouveau document 
            lioDocument = ApplicationManager.Application.Documents.Add
            ' Activating the new document first makes ActiveWindow refer to its window, so the
            ' maximize on the next line targets that window.
            lioDocument.Activate()

            'Position maximisée de la fenetre Office 
            If (Not lioDocument Is Nothing) Then ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            ' Uses the settings saved in PreInit, which is why PreInit has to run before Init.
            ' FinalTasks then receives both Resources and the Paths object.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch aioExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch aoExcept As Exception
            Dim lioAppException As WindowsApplicationException
            lioAppException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), aoExcept)
            lioAppException.ErrorNumber = enuExceptionNumber.AU3x4412_Init_Error
            Trace.TraceError("Error : " + lioAppException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw lioAppException

        Finally
            ' This block runs on success and on both exception paths, so the local references are
            ' always released before the method returns or rethrows.
            lioFolderInfos = Nothing
            lioFileInfos = Nothing
            lioFolderInfos2 = Nothing
            lioFileInfos2 = Nothing
            lioDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' The base Init result is returned only when both file copies and the document setup
        ' finished without throwing.
        Return MyBase.Init()

    End Function

    '****************************************************************************
    'Objet	     : InitComplete
    'Description :
    '****************************************************************************
    Public Overrides Function InitComplete() As ReadyState


        ' The Try block is empty, so the only work done here is tracing, the error-wrapping
        ' pattern and the call to the base InitComplete.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

        Catch aioExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch aoExcept As Exception
            Dim lioAppException As WindowsApplicationException
            lioAppException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), aoExcept)
            lioAppException.ErrorNumber = enuExceptionNumber.AU3x4412_InitComplete_Error
            Trace.TraceError("Error : " + lioAppException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw lioAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    '****************************************************************************
    'Objet	     : PreTest
    'Description :
    '****************************************************************************
    Public Overrides Function PreTest() As ReadyState

        Dim lioDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim lioReadyState As ReadyState
        Try
            ' Any non-Ok state from the shared pre-test tasks returns right away and skips
            ' bringing the application to the front with ApplicationManager.Activate.
            lioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

            'Cette tache est a executer dans toutes les sous VU du CAS
            ApplicationManager.Activate()

        Catch aioExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch aoExcept As Exception
            Dim lioAppException As WindowsApplicationException
            lioAppException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), aoExcept)
            lioAppException.ErrorNumber = enuExceptionNumber.AU3x4412_PreTest_Error
            Trace.TraceError("Error : " + lioAppException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lioAppException

        Finally
            lioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    '****************************************************************************
    'Objet	     : TestComplete 
    'Description :
    '****************************************************************************
    Public Overrides Function TestComplete() As ReadyState

        Dim lioReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            'Cette tache est a executer dans toutes les sous VU du CAS
            lioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks returns None, the files in both folders are closed first, and a
            ' non-Ok close result is returned in its place. For example, None followed by an Ok
            ' close returns None. Any other non-Ok state is returned without trying to close
            ' anything.
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                If lioReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim lioCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
                    If lioCloseState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lioCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

            'Cette tache est a executer dans chacune des sous VU du CAS
            '   Restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du document du dossier Documents And Settings 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            ' The result of CloseNewFiles is not checked. A non-Ok result from CloseOtherFiles
            ' returns early, which skips restoring the application settings, quitting Word and the
            ' final folder cleanup.
            My.Component.TestComplete.CloseNewFiles()
            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

            'Cette tache est a executer dans chacune des sous VU du CAS
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture du logiciel
            ApplicationManager.QuitApplication()

            ' After Word has quit, files that are still open in the working folder and the
            ' template folder, the two destinations Init copied to, are closed. A non-Ok result
            ' here is returned instead of the base result.
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Me.Resources)
            If lioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If

        Catch aioExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch aoExcept As Exception
            Dim lioAppException As WindowsApplicationException
            lioAppException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), aoExcept)
            lioAppException.ErrorNumber = enuExceptionNumber.AU3x4412_TestComplete_Error
            Trace.TraceError("Error : " + lioAppException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lioAppException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only when every cleanup step above reported Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
