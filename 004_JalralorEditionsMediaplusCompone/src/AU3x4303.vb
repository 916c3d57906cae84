' Runs the lifecycle of a Word-based assigned unit, one phase per override. PreInit checks that
' the application is installed, empties the template folder and stores the user's application
' settings in pioUserParameters. Init copies the working file and the other source files, then
' opens the working copy in Word. InitComplete saves it, PreTest runs a chain of checks on it, and
' TestComplete restores the settings and closes the files. Every phase rethrows
' WindowsApplicationException unchanged, wraps other exceptions with a phase-specific error
' number, and ends each trace opened with DebutTrace through FinTrace before returning or
' throwing.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word

Friend Class AU3x4303
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "'Var'"

    ''' <summary>
    ''' Set only by PreInit, and only after the install check passes. Init, PreTest and TestComplete
    ''' then read it, so PreInit must have run successfully before them or they receive Nothing.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#End Region

#Region "'OverRides'"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "'Properties'"

    ''' <summary>
    ''' Narrows the inherited pioPaths to the Word component's Paths type. CType throws
    ''' InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Property Paths() As V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, V2007.Word.Component.Paths)
        End Get
        Set(ByVal Value As V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "'Lifecycle'PreInit'"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     la meethode est appelé avant 'Init'
    ''' </summary>
    ''' <returns>.ReadyState=Success/Failed;.Message = Textuel
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim rs As ReadyState
            ' When the application is missing, this non-Ok result is returned as is and
            ' MyBase.PreInit is skipped, so no folder is emptied and no settings are saved.
            rs = My.Component.PreInit.isApplicationInstalled(Resources)
            If rs.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            Else
                ' The template folder is cleared before anything else, so leftover files from an
                ' earlier run cannot mix with the copies Init makes into it later.
                Call FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
                Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
                ' The user's application settings are captured here so that TestComplete can put
                ' them back with RestoreParamApplication.
                pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and avoids wrapping an already-wrapped
            ' error a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name, and the enum value gives it an
            ' error number tied to this phase.
            Dim boEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            boEx.ErrorNumber = CType(enuExceptionNumber.AU3x4303_PreInit_Error, Integer)
            Trace.TraceError("Error : " & boEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw boEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' MyBase.PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "'Life-Cycle'Init'"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     la méthode d\'initialisation de l'unité associée (ouverture de fichier etc....
    ''' </summary>
    ''' <returns>.ReadyState=Success/Failed;.Message = Textuel
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Dim doWord As Microsoft.Office.Interop.Word.Document = Nothing 'ce document soare on conserve l'objet doc qui est ouvert avec word pour vérification de contenu
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FileInfos As FileInfos
        Dim DestinationFolder As FolderInfos
        Dim SourceFolder As FolderInfos
        Try


            ' The first copy handles the one named file. It is taken from SourceFilePath and
            ' copied to Paths(Resources) under the destination name, which may differ from the
            ' source name held in the resources.
            DestinationFolder = New FolderInfos
            DestinationFolder.SourceFolder = Paths.SourceFilePath
            DestinationFolder.DestinationFolder = Paths(Resources)

            FileInfos = New FileInfos(CType(Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            DestinationFolder.FileInfosList.Add(FileInfos)

            Call FileSystem.FileCopy(DestinationFolder)

            ' No FileInfos entry is added to this folder, so this is the generic copy of the
            ' remaining source files into the template folder.
            SourceFolder = New FolderInfos
            SourceFolder.SourceFolder = Paths.SourceFilePath
            SourceFolder.DestinationFolder = Paths.FullTemplatePath(Resources)

            'fonciton generique pour parous les fihcier ou le nom n'est pas defini
            'pour definir un NOM personnalisée, cf le building block qui crant un rapport

            Call FileSystem.FileCopy(SourceFolder)

            ' Opens the renamed copy that was just placed in the destination folder, not the file
            ' in the template folder.
            doWord = My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(DestinationFolder.DestinationFolder, CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
            doWord.Activate()
            If doWord IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            ' Uses the settings saved in PreInit, so it depends on PreInit having run first.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim boEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            boEx.ErrorNumber = CType(enuExceptionNumber.AU3x4303_Init_Error, Integer)
            Trace.TraceError("Error : " & boEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw boEx
        Finally
            ' Clearing doWord only drops this reference. The document stays open in Word, which
            ' lets InitComplete save it and PreTest find it.
            DestinationFolder = Nothing
            FileInfos = Nothing
            SourceFolder = Nothing
            doWord = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "'Life-Cycle'InitComplete'"
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Word raises an error from ActiveDocument when no document is open, hence the count
            ' check. The active document is normally the one Init activated.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim boEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            boEx.ErrorNumber = CType(enuExceptionNumber.AU3x4303_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & boEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw boEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Life-Cycle'Pre_Test'"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Les controles et verifications avant insertion
    ''' </summary> 
    ''' <returns>.ReadyState=Success/Failed;.Message = Textuel
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState

        ' Starts as Nothing. It is handed to GetDocument with the working file's path, and the
        ' same variable then goes to each later check. It is cleared in Finally.
        Dim DocTest As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim RS As ReadyState
            'Vérification TaskPane
            RS = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order, and the first non-Ok result is returned at once.
            ' The later checks and MyBase.PreTest are then skipped.
            If RS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If
            'fin Vérification TaskPane

            'Verification aplication
            My.Component.ApplicationManager.Activate()


            RS = My.Component.PreTest.GetDocument(Resources, DocTest, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
            If RS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If
            'Verification aplication

            'doc actif
            RS = My.Component.PreTest.IsDocumentActive(Resources, DocTest)
            If RS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If
            'doc actif

            'numerotation 
            RS = My.Component.PreTest.IsNumberparagraphOK(Resources, DocTest, pioUserParameters)

            If RS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If
            'numerotation
            'Verif Signets
            Dim arrSignets(0) As String
            ' A one-element array means only this single bookmark name is checked.
            arrSignets(0) = "e01"

            RS = My.Component.PreTest.IsBookmarkOK(Resources, DocTest, arrSignets)
            If RS.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RS
            End If
            'Verif Signets
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim boEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            boEx.ErrorNumber = CType(enuExceptionNumber.AU3x4303_PreTest_Error, Integer)
            Trace.TraceError("Error : " & boEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw boEx
        Finally
            DocTest = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "'Life-Cycle'TestComplete'"
    Public Overrides Function TestComplete() As ReadyState
        Dim rs As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A result of None is handled differently from other failures. For example, if
            ' CommonTasks returns None and the folder cleanup returns Ok, the None result is
            ' returned. If the cleanup fails, its result is returned instead. Either way
            ' MyBase.TestComplete is not called.
            rs = My.Component.TestComplete.CommonTasks(Resources)
            If rs.ReadyState <> ReadyState.enuReadyState.Ok Then
                If rs.ReadyState = ReadyState.enuReadyState.None Then
                    Dim rs1 As ReadyState
                    rs1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rs1.ReadyState <> ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rs1
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If
            ' Document settings are restored before the working file (index 1) is closed, since
            ' they apply to that open document. Application settings follow only after the other
            ' files have been closed.
            Call My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rs.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs

            End If
            Call My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Finally closes whatever remains open in both the destination folder and the template
            ' folder. A non-Ok result here skips MyBase.TestComplete.
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rs.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim boEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            boEx.ErrorNumber = CType(enuExceptionNumber.AU3x4303_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & boEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw boEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "'enuException'"
    ''' <summary>
    ''' Each later member takes the next integer after the one before it: Init is 2021346,
    ''' InitComplete 2021347, PreTest 2021348, Test 2021349 and TestComplete 2021350. Inserting or
    ''' reordering members changes the error numbers that follow.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4303_PreInit_Error = 2021345
        AU3x4303_Init_Error
        AU3x4303_InitComplete_Error
        AU3x4303_PreTest_Error
        AU3x4303_Test_Error
        AU3x4303_TestComplete_Error
    End Enum

#End Region

End Class
