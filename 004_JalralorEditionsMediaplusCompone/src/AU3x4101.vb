' Runs one Word-based unit through the phase sequence inherited from the base Manager: PreInit
' checks that the application is installed, clears the full template folder and captures the
' application settings; Init copies the source file into a working folder, opens it and records
' the document settings; InitComplete saves it; PreTest checks the document; TestComplete restores
' the settings and closes files. The field pioUserParameters is filled in PreInit and then used by
' Init and TestComplete, so the phases must run in that order. Each phase passes
' WindowsApplicationException through unchanged and wraps any other exception with that phase's
' error number. A non-Ok ReadyState returns early and skips the base class call.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Friend Class AU3x4101
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " DECLARATIONS "

    ''' <summary>
    ''' One error number per phase, set on the wrapping WindowsApplicationException in that phase's
    ''' catch block so the failing phase can be found from the number alone.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4101_PreInit_Error = 2021127
        AU3x4101_Init_Error = 2021128
        AU3x4101_InitComplete_Error = 2021129
        AU3x4101_PreTest_Error = 2021130
        AU3x4101_Test_Error = 2021131
        AU3x4101_TestComplete_Error = 2021132
    End Enum

#End Region

#Region " God Object Implementation "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Stays Nothing until PreInit reaches SaveParamApplication, so Init and TestComplete pass
    ''' Nothing if PreInit returned early or threw.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Typed view of the inherited pioPaths field; the getter's CType throws InvalidCastException
    ''' if that field holds some other type, and the setter writes to the same shared field.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ioReadyState As ReadyState

            ' The install check comes first so that a missing application returns its state before
            ' any folder is emptied or setting is saved.
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If


            ' Empties the full template folder so that the copy made in Init starts from an empty
            ' folder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' These saved application settings are put back by RestoreParamApplication in
            ' TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Already-typed exceptions are rethrown as they are, keeping the error number given
            ' where they were raised; only other exceptions reach the wrapping branch below.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4101_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString())
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oFullTemplateFolderInfos As FolderInfos
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Copie des fichiers dans les répertoires de traitement
            oFolderInfos = New FolderInfos
            ' Copies File_SourceName_1 from the source folder into the working folder under the
            ' name File_DestinationName_1; that renamed copy is the file opened below and looked
            ' up again in PreTest.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            oFileInfos = New FileInfos( _
                            Resources.GetStringValue("File_SourceName_1"), _
                            Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)


            'Copie des fichiers dans le répertoire FullTemplate
            oFullTemplateFolderInfos = New FolderInfos
            ' Unlike the first copy, no FileInfos entry is added to this list, so FileCopy
            ' receives only the source and destination folders.
            oFullTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
            oFullTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFullTemplateFolderInfos)


            'Ouverture du document
            ioDocument = My.Component.ApplicationManager.Application.Documents.Open( _
                System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, _
                                           Resources.GetStringValue("File_DestinationName_1"))))

            ioDocument.Activate()

            If ioDocument IsNot Nothing Then
                ' Maximizes Word's active window, which at this point is the window of the
                ' document just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Records the document-level settings in pioUserParameters; RestoreParamDocument in
            ' TestComplete reverses them.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4101_Init_Error
            Trace.TraceError("Error : " & oEx.ToString())
            FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally
            ' Clears the local references on every exit path; this does not close the document,
            ' which stays open in Word for the later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFullTemplateFolderInfos = Nothing
            ioDocument = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As ReadyState

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' ActiveDocument raises an error when Word has no open document, so the save happens
            ' only when at least one document is open.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If



        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4101_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#Region " PreTest "

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok state; the base PreTest runs only when
    ''' all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")

        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Try

            Dim ioReadyState As ReadyState

            'Common Tasks : TaskPane / Errors / Simulation
            ioReadyState = My.Component.PreTest.CommonTasks((Resources))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If


            ' Brings Word forward before the document is looked up and its activation is checked.
            My.Component.ApplicationManager.Activate()


            ' Looks for the document at the same working-folder path Init opened; the result is
            ' used by the two checks that follow.
            ioReadyState = My.Component.PreTest.GetDocument(Resources, ioDocument, _
                                                System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDocument)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsCheckBoxOK(Resources, ioDocument, 4)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4101_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString())
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            ' Drops the local reference only; the document itself is left open.
            ioDocument = Nothing

        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


#End Region

    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ioReadyState As ReadyState

            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report None, the folder cleanup still runs: if that
                ' cleanup fails, its state is returned; otherwise the None state is returned. Any
                ' other non-Ok state returns at once without cleanup.
                If ioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ioReadyStateFileInfos As ReadyState
                    ioReadyStateFileInfos = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioReadyStateFileInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyStateFileInfos
                    End If

                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Document settings are restored before the working file is closed. Application
            ' settings are restored only after the other files have closed.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' The ReadyState of this close is not checked, so the sequence goes on to close the
            ' other files whatever it reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' The last step closes files left in both the working folder and the full template
            ' folder; the base TestComplete runs only if this returns Ok.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4101_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx

        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
