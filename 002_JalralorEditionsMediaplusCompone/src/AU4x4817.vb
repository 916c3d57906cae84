' Drives one Excel exercise through the host's lifecycle phases. PreInit checks the running
' application and saves the user parameters. Init copies the exercise workbook into the
' destination folder, opens it and shapes its window, and InitComplete saves it. PreTest chains
' state checks on that workbook, Test grades it by its Final flag, and TestComplete closes files
' and restores the parameters saved in PreInit, so PreInit has to run before TestComplete. Every
' phase except Test returns the first non-Ok state from its checks, or else the base class result;
' unexpected exceptions are wrapped with a per-phase error number.
Option Strict On
Option Explicit On

Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Relies on the inherited Resources and pioPaths members for every file name, folder and message
''' used below.
''' </summary>
Friend Class AU4x4817
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des variables"
    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early or failed before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' One number per lifecycle phase, put on the WindowsApplicationException that wraps an
    ''' unexpected error, so a caller can tell from ErrorNumber which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4817_PreInit_Error = 2005734
        AU4x4817_Init_Error = 2005735
        AU4x4817_InitComplete_Error = 2005736
        AU4x4817_PreTest_Error = 2005737
        AU4x4817_Test_Error = 2005738
        AU4x4817_TestComplete_Error = 2005739
    End Enum
#End Region

#Region "Propriétés publiques"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

#Region "Propriétés protégées"
    ''' <summary>
    ''' Typed view over the inherited pioPaths. CType gives Nothing when pioPaths is Nothing and
    ''' throws InvalidCastException when it holds an incompatible type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes publiques"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit below, whether a return or a throw, calls FinTrace first, so each DebutTrace
        ' gets a matching end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Verifie si c'est bien la bonne Application qui est chargé
            oReturn = My.Component.PreInit.IsValidApplication(Resources)
            ' When the application is not valid, PreInit ends here with that state and skips the
            ' common tasks, the parameter save and the base PreInit.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If

            ' Tache commune de pre_initialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Sauvegarde des Paramètres Utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Me.Paths.SourceFilePath)

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of this type are rethrown untouched and keep their own
            ' ErrorNumber and message.
            Throw

        Catch err As Exception
            ' Any other exception becomes the inner exception of a new one, which carries the
            ' PreInit number and is logged before it is thrown.
            Dim myNewExpception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), err)

            myNewExpception.ErrorNumber = enuExceptionNumber.AU4x4817_PreInit_Error
            Trace.TraceError("Error : " & myNewExpception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myNewExpception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class then supplies the final state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myFolderInfos As FolderInfos
        Dim myFileInfos As FileInfos
        ' Starts as Nothing so the Finally block and the IsNot Nothing test can read it even when
        ' the copy or Open throws first.
        Dim moWorkingFile As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            myFolderInfos = New FolderInfos
            ' Copy du fichier de travail dans le dossier de l'élève
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest rebuilds the same path from Paths(Resources) and File_DestinationName_1 to
            ' find this workbook, so both phases must keep using the same folder and resource key.
            myFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' One FileInfos pairs a source name with a destination name, so the copy can rename
            ' the file: File_SourceName_1 in SourceFilePath ends up as File_DestinationName_1 in
            ' the destination folder.
            myFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)

            ' The copy has to finish before the Open below, which reads the file from the
            ' destination folder, not from the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos)

            '//Ouverture du fichier de traVail, en vue de la suite du traitement
            moWorkingFile = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(myFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Activate the workbook to be sure that xlapp is active
            moWorkingFile.Activate()


            'Remove these settings for showing the comments and the changes
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            '//Modifications de la taille de la fenetre

            If moWorkingFile IsNot Nothing Then
                ' ActiveWindow refers to the workbook activated above, so the window that gets
                ' maximised is the copied exercise file.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tache commune de fin d'initialisation
            My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch err As Exception
            Dim myNewExpception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), err)

            myNewExpception.ErrorNumber = enuExceptionNumber.AU4x4817_Init_Error
            Trace.TraceError("Error : " & myNewExpception.ToString())


            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myNewExpception

        Finally
            ' Only the local references are cleared; the workbook itself is not closed and stays
            ' open in Excel.
            moWorkingFile = Nothing
            myFileInfos = Nothing
            myFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Save is skipped when no workbook is open, since ActiveWorkbook then has no workbook
            ' to return.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch err As Exception
            ' The message text is the same as Init's, so only ErrorNumber tells an InitComplete
            ' failure apart from an Init failure.
            Dim myNewExpception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), err)

            myNewExpception.ErrorNumber = enuExceptionNumber.AU4x4817_InitComplete_Error
            Trace.TraceError("Error : " & myNewExpception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myNewExpception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim moWorkingFile As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tache commune de pre_test
            oReturn = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below runs only when all earlier ones returned Ok. The first failing
            ' state is returned as is, and the base PreTest is then not called.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' Active l'application
            My.Component.ApplicationManager.Activate()

            ' Verification de la position du fichier
            oReturn = My.Component.PreTest.IsInEditMode(Resources)
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' Verification du nom du fichier
            oReturn = My.Component.PreTest.GetWorkBook(Resources, moWorkingFile, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The same moWorkingFile variable given to GetWorkBook is then passed to the
            ' active-workbook, sheet-count, sheet-name and comment checks below.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' Verifie si le workbook qui nous interesse est present et visible.
            oReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' Verifie si le workbook est bien actif
            oReturn = My.Component.PreTest.IsWorkBookActive(Resources, moWorkingFile)
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Vérification du nombre de feuilles du classeur 
            oReturn = My.Component.PreTest.IsSheetNumberOK(Resources, moWorkingFile)
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Vérification du nom des feuilles du classeur 
            oReturn = My.Component.PreTest.IsSheetsNameOK(Resources, moWorkingFile, 0)
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If


            ' Vérifier si le commentaire de la cellule L13 a bien été supprimé
            oReturn = My.Component.PreTest.IsCommentOK(Resources, moWorkingFile, 1, "L13")
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            ' Vérifier si le commentaire de la cellule J16 a bien été supprimé
            oReturn = My.Component.PreTest.IsCommentOK(Resources, moWorkingFile, 2, "J16")
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If



        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch err As Exception
            Dim myNewExpception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), err)

            myNewExpception.ErrorNumber = enuExceptionNumber.AU4x4817_PreTest_Error
            Trace.TraceError("Error : " & myNewExpception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myNewExpception

        Finally
            ' Only the local reference is dropped; nothing here closes the workbook.
            moWorkingFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all checks above passed; the base class then supplies the final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades on the workbook's Final flag alone: 100 with the well-done message when it is set,
    ''' otherwise 0 with Html_Response_A. result is replaced by a new object on every call, whatever
    ''' the caller passed in.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim moWorkingFile As Microsoft.Office.Interop.Excel.Workbook = Nothing

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' The graded workbook is whichever one Excel reports as active at this moment; no path or
        ' name is checked here.
        moWorkingFile = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' If no workbook is active, moWorkingFile is Nothing and this access throws inside the
            ' Try, so the error comes out wrapped with the Test number.
            If Not moWorkingFile.Final Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A score of 0 still returns Ok, because a wrong answer is a graded result and not
                ' a failure of the phase.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
                'Finalisation du traitement
            End If

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch err As Exception
            Dim myNewExpception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), err)

            myNewExpception.ErrorNumber = enuExceptionNumber.AU4x4817_Test_Error
            Trace.TraceError("Error : " & myNewExpception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myNewExpception

        Finally
            moWorkingFile = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns its own Ok state and never calls the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The later steps run only when the common tasks return Ok.
            oReturn = My.Component.TestComplete.CommonTasks(Resources)
            ' On any non-Ok state from the common tasks, TestComplete stops here: the working file
            ' is not closed through CloseWorkingFile and the user parameters are not restored.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a NotOk state closes the files in the Jalralor folders before returning.
                ' Other non-OK states return with files left open. If closing fails, its state is
                ' returned instead of the original.
                If oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermeture de tous les fichiers présents dans les dossiers de Jalralor.
                    Dim oCloseReturn As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If Not oCloseReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReturn
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            ' Verification de la position du fichier
            oReturn = My.Component.PreTest.IsInEditMode(Resources)
            ' A non-Ok edit-mode state stops TestComplete before any file is closed or any
            ' parameter is restored.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            ' Termine l'application.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Ferme tout les fichiers ouverts
            oReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If the other files fail to close, the user parameters are not restored and the files
            ' in the Jalralor folders stay open.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            ' Restauration des Paramètres Utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Fermeture de tous les fichiers Jalralor
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' This check runs after the restore, so a failure here leaves the user parameters
            ' already restored.
            If Not oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

        Catch err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch err As Exception
            Dim myNewExpception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), err)

            ' Tags the wrapped exception with the TestComplete number so it can be told apart from
            ' the other phases' failures.
            myNewExpception.ErrorNumber = enuExceptionNumber.AU4x4817_TestComplete_Error
            Trace.TraceError("Error : " & myNewExpception.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myNewExpception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and the restore succeeded; the base class then supplies
        ' the final state.
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
