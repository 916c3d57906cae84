' Runs one Word exercise through the host's lifecycle phases and keeps the user's Word settings
' intact around it. PreInit checks that the application is installed, empties the template folder
' and stores the user parameters in pioUserParameters. Init copies the exercise file into the
' working folder and the source folder into the template folder, then opens the copied document.
' InitComplete and PreTest prepare and check that document, and TestComplete restores the saved
' parameters, closes the files and runs the save-as step. Each phase rethrows
' WindowsApplicationException unchanged, wraps any other exception with its own error number, and
' ends its trace on every exit path.
#Region "Imports"

Imports System.IO
Imports Jalralor.Editions.Common

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Microsoft.Office.Interop.Word
Imports Office = Microsoft.Office.Interop

#End Region

Partial Friend Class AU3x4601
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enum"

    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException, one per phase. They run
    ''' consecutively from PreInit to TestComplete, and a seventh value covers isShapesOk601.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4601_PreInit_Error = 2021595
        AU3x4601_Init_Error = 2021596
        AU3x4601_InitComplete_Error = 2021597
        AU3x4601_PreTest_Error = 2021598
        AU3x4601_Test_Error = 2021599
        AU3x4601_TestComplete_Error = 2021600
        AU3x4601_isShapesOk601_Error = 2021601
    End Enum

#End Region

#Region "Identification de l'unité d'assemblage"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Path component"

    ''' <summary>
    ''' Shadows gives the base field pioPaths a typed view, and the getter and setter both use that
    ''' field. CType returns Nothing when the field is Nothing and throws InvalidCastException if it
    ''' holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Set only in PreInit. Init passes it to SaveParamDocument, and TestComplete passes it to both
    ''' restore calls, so those calls receive Nothing if PreInit failed before the assignment.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "PreInit"

    'Etape 1 : Répertorier les dossiers JALRALOR (Création des dossiers JALRALOR si non existants). 

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Any state other than Ok is returned as is, before the template folder is emptied or
            ' the parameters are saved, so a missing application leaves the disk untouched.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState

            End If

            'effacement du dossier template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Receives the process name from Resources along with the Resources themselves.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Save user parameters
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'il faut le faire dans cette méthode
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch AppEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ' An exception that is already wrapped is rethrown with Throw, which keeps its stack
            ' and error number; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch Ex As Exception

            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' carrying this phase's number, and it is logged before it is thrown.
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), Ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x4601_PreInit_Error
            Trace.TraceError("Error : " + AppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw AppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' On success the base class's ready state becomes this phase's result.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    'Etape 2 : Copier les fichiers contenus dans les répertoires JALRALOR du support dans les répertoires JALRALOR de l'ordinateur (réseau + sambas)
    'Etape 4 : Ouverture des fichiers Word

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim FileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim FolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim FolderInfostemplate As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim LocalDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            FolderInfos = New Client.Plugin.Base.Component.FolderInfos

            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The default property of Paths, called with Resources, is the working folder. PreTest
            ' and TestComplete call it the same way, so the three phases agree on where the
            ' document lives.
            FolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' A single source-to-destination pair, so the copy can rename the file. The
            ' destination name is read again when the file is opened here and in PreTest.
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            'copie du repertoire _source dans le repertoire _template pour pouvoir faire un enregistrement sous
            FolderInfostemplate = New Client.Plugin.Base.Component.FolderInfos

            ' This second copy adds no file list, unlike the first. It fills the template
            ' folder emptied in PreInit, which TestComplete passes to
            ' CloseAllFilesInJalralorFolders.
            FolderInfostemplate.SourceFolder = Me.Paths.SourceFilePath
            FolderInfostemplate.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            ' The first copy is always the working file, and this copy only feeds the template
            ' folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfostemplate)

            ' Builds the path from the same destination folder and name that were just copied to.
            ' GetFullPath makes it absolute before it is passed to Word.
            LocalDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating first makes ActiveWindow on the next lines refer to this document, and
            ' InitComplete relies on the same active document.
            LocalDocument.Activate()

            ' The Open method accepts only passed by reference (ByRef) arguments.
            ' Normally, the LocalDocument variable is created with the correct value when the Open method is called. So, if LocalDocument is not null when the Open method returns, there is no need to expilicitly set its value again.
            If LocalDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'Save Document Parameters
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tâches finalies communes
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch AppEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch Ex As Exception

            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), Ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x4601_Init_Error
            Trace.TraceError("Error : " + AppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw AppEx

        Finally
            ' Clearing these only drops the local references. The Word document stays open for
            ' InitComplete and PreTest.
            FolderInfos = Nothing
            FileInfos = Nothing
            FolderInfostemplate = Nothing
            LocalDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Reached only when no exception occurred.
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' With zero open documents, ActiveWindow and ActiveDocument are not touched and the
            ' phase just returns the base result.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = WdViewType.wdPrintView
                ' Saves the document in place in the working folder, after the view change.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()


            End If


        Catch AppEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch Ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), Ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x4601_InitComplete_Error
            Trace.TraceError("Error : " + AppEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw AppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim LocalDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            ' The checks below run in a fixed order and stop at the first state that is not Ok:
            ' common tasks, document lookup, active document, bookmark, then shapes.
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Brings Word forward before the document is looked up and checked for being active.
            My.Component.ApplicationManager.Activate()

            ' Rebuilds the same full path that Init opened, from the working folder and the
            ' destination file name.
            ReadyState = My.Component.PreTest.GetDocument(Me.Resources, LocalDocument, Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, LocalDocument)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Dim with upper bound 0 makes a one-element array, so exactly one bookmark name is
            ' checked.
            Dim WordBookmarkList(0) As String
            WordBookmarkList(0) = "e01"

            ReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, LocalDocument, WordBookmarkList)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The last check in the chain; only if it is Ok does the base PreTest decide the
            ' result.
            ReadyState = isShapesOk601(LocalDocument)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

        Catch AppEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw


        Catch Ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), Ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x4601_PreTest_Error
            Trace.TraceError("Error : " + AppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw AppEx

        Finally
            ' Drops only the local reference. The document itself is not closed here.
            LocalDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' The result of the common tasks decides the path taken. Ok runs the full cleanup
            ' below, None runs only the save-as step, and any other state returns at once.
            Dim ReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' For example, if CommonTasks returns None and the save-as step returns Ok, the
                ' method still returns None. If the save-as step fails, its own state is returned
                ' instead.
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Enregistrement sous
                    Dim SaveAsReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    ' A failed save-as replaces the None state as the result.
                    If SaveAsReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return SaveAsReadyState
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' States that are neither Ok nor None reach this line with no save-as and no
                ' parameter restore.
                Return ReadyState
            End If


            'Restauration des paramètres utilisateurs
            'pour le document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'fermer le fichier de travail                
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'fermer les autres Fichiers si il y en a
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Stops before the application parameters are restored and before the save-as step, so
            ' both are skipped when other files fail to close.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            'Restauration des paramètres utilisateurs
            'pour l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Enregistrement sous
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

            ' The save-as step runs last, after every file has been closed and both sets of
            ' parameters have been restored.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If



        Catch AppEx As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch Ex As Exception
            Dim AppEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), Ex)
            AppEx.ErrorNumber = enuExceptionNumber.AU3x4601_TestComplete_Error
            Trace.TraceError("Error : " + AppEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw AppEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Only a complete cleanup reaches the base TestComplete.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
