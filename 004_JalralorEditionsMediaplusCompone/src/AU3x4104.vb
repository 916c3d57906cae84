' Prepares a Word working document for a test, checks it before the test, and closes and restores
' everything afterwards, following the base Manager lifecycle of PreInit, Init, InitComplete,
' PreTest and TestComplete. PreInit must run first, because it fills pioUserParameters, which Init
' applies to the document, PreTest uses for the numbering check and TestComplete restores. In each
' phase, a helper that returns a state other than Ok ends the phase at once with that state. The
' base class result is returned only after every step succeeds. Each phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception in a new one that carries
' that phase's error number.
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Partial Class AU3x4104
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' The catch blocks set these values as WindowsApplicationException.ErrorNumber, so a logged
    ''' error can be traced back to the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4104_PreInit_Error = 2021157
        AU3x4104_Init_Error = 2021158
        AU3x4104_InitComplete_Error = 2021159
        AU3x4104_PreTest_Error = 2021160
        AU3x4104_Test_Error = 2021161
        AU3x4104_TestComplete_Error = 2021162
        AU3x4104_BookmarkStart_Error = 2022117
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Holds the configuration captured by SaveParamApplication in PreInit and is Nothing until
    ''' that call succeeds. Init, PreTest and TestComplete all read this same instance, so the
    ''' phases share the saved settings only through this field.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base class member of the same name, so code that calls Paths through a
    ''' base-typed reference does not reach this property. Paths(Resources) elsewhere in the class
    ''' calls the default property of the Component.Paths object returned here.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Management Methods"

#Region "PreInit"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The steps run in order: check that the application is installed, empty the template
        ' folder, run the common tasks, then save the user configuration. If the installation
        ' check is not Ok, that state is returned before the folder is emptied or any settings are
        ' saved.
        Try
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            'Empty the folder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Execute common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres de configurations
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and stack, so it is only traced and rethrown.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original exception as its inner exception,
            ' numbered as a PreInit error, logged, and then thrown.
            Dim WinEx As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4104_PreInit_Error
            Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinEx
        End Try
        ' This line is reached only when every step above completed without an early return, and
        ' the final ready state comes from the base class.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the source file into the working folder under its destination name and copies from
    ''' the source folder into the template folder. It then opens the copied file in Word, maximises
    ''' the window, applies the saved configuration to the document and runs the final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioSingleDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fi As Client.Plugin.Base.Component.FileInfos
        Dim infos, infos2copy As Client.Plugin.Base.Component.FolderInfos
        Try
            ' 1 - Copie du fichier source dans le répertoire de travail
            infos = New Client.Plugin.Base.Component.FolderInfos
            infos.SourceFolder = Paths.SourceFilePath
            infos.DestinationFolder = Paths(Resources)
            ' The file named by File_SourceName_1 is copied as File_DestinationName_1. PreTest
            ' later looks for the document under this same destination name in Paths(Resources).
            fi = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            infos.FileInfosList.Add(fi)

            Client.Plugin.Base.Component.FileSystem.FileCopy(infos)

            ' 2 - copy
            infos2copy = New Client.Plugin.Base.Component.FolderInfos
            infos2copy.SourceFolder = Paths.SourceFilePath
            infos2copy.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(infos2copy)

            ' 2 - Vérification de OpenInit
            Dim ioDocuments As Documents = My.Component.ApplicationManager.Application.Documents
            ' The full path is built from the working folder and the destination name, the same
            ' location the first FileCopy wrote to. GetFullPath turns it into an absolute path
            ' before Documents.Open receives it.
            ioSingleDocument = ioDocuments.Open(System.IO.Path.GetFullPath( _
                System.IO.Path.Combine(infos.DestinationFolder, _
                Resources.GetStringValue("File_DestinationName_1"))))
            ioSingleDocument.Activate()
            If (Not (ioSingleDocument Is Nothing)) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'Modifications des configurations
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' FinalTasks receives both Resources and the Paths object, so it works on the same
            ' folders that the copies above used.
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WinEx As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4104_Init_Error
            Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinEx
        Finally
            ' These assignments run after both success and failure. Setting ioSingleDocument to
            ' Nothing only drops this local reference, so the document stays open in Word for the
            ' later phases.
            infos = Nothing
            fi = Nothing
            infos2copy = Nothing
            ioSingleDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Saves the active document only when Word has at least one document open. With zero documents
    ''' nothing is saved and the base result is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Save the current Document
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinEx As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4104_InitComplete_Error
            Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#End Region

#Region "Test Methods"

#Region "PreTest"
    ''' <summary>
    ''' Runs the checks in a fixed order (common tasks, activating the application, getting the
    ''' document, document active, paragraph numbering, bookmarks present, bookmark start) and stops
    ''' at the first state that is not Ok. ioDoc is passed into GetDocument and then handed to every
    ''' later check.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioDoc As Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Execute common tasks
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Activate the application
            My.Component.ApplicationManager.Activate()

            ' get document : service : GetDocument
            ioReadyState = My.Component.PreTest.GetDocument(Resources, ioDoc, System.IO.Path.GetFullPath( _
                System.IO.Path.Combine(Paths(Resources), _
                Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If



            'Activer document
            ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDoc)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test de la numérotation automatique des chapitres sans les niveaux
            ioReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, ioDoc, pioUserParameters)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Test de la présence des 3 signets contenu dans ce tableau
            Dim s01() As String = {"e01", "s01", "s02"}
            ioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioDoc, s01)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Seize avant la position du signet s01
            ioReadyState = Me.BookmarkStart(Resources, ioDoc, "s01")
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WinEx As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4104_PreTest_Error
            Trace.TraceError("Error " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinEx
        Finally
            ' Drops the local document reference whether the checks passed, returned early or
            ' threw.
            ioDoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after the test. When the common tasks succeed, it restores the document settings,
    ''' closes the working file and the other files, restores the application settings, and finally
    ''' closes every file in the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Execute common tasks
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Dans le cas d'une annulation, fermer les fichiers
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Restauration des paramètres de configurations
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Restauration des paramètres de configurations
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Close All FilesPath and FullTemplatePath or TemplatePath
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WinEx As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU3x4104_TestComplete_Error
            Trace.TraceError("Error : " & WinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' This line is reached only when every close and restore step above passed, and the final
        ' ready state comes from the base class.
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

#End Region

End Class
