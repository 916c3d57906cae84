' Grades one Excel exercise inside a plugin lifecycle. PreInit validates the host application and
' saves the user's settings into a field. Init copies the exercise files and prepares Excel, and
' InitComplete saves the active workbook. PreTest checks that Excel is ready, Test scores the
' user's workbook, and TestComplete closes files and restores the saved settings. Each lifecycle
' method returns the first non-Ok state a helper gives, otherwise the base class result; other
' exceptions are wrapped with a number from the nested enum.
Option Strict On
Option Explicit On 
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop

Friend Class AU4x4123
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Properties"
    ''' <summary>
    ''' Set only in PreInit and handed back to RestoreParamUser in TestComplete, so TestComplete
    ''' relies on PreInit having already run on this same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Id
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Paths propertie
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' Casts the paths object stored by the base class to the component's own Paths type;
            ' CType raises InvalidCastException if the stored object cannot be converted.
            Return CType(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Procedure"
    ''' <summary>
    ''' One error number per method, placed on wrapped exceptions so a caller can tell which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4123_PreInit_Error = 2004959
        AU4x4123_Init_Error = 2004960
        AU4x4123_InitComplete_Error = 2004961
        AU4x4123_PreTest_Error = 2004962
        AU4x4123_Test_Error = 2004963
        AU4x4123_TestComplete_Error = 2004964
        AU4x4123_isTemplateWorkbook_Error = 2004965
    End Enum

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Validation of the host application comes first; a non-Ok state returns before the
            ' common tasks run or the user settings are saved.
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' In a single-line If, every colon-joined statement belongs to Then, so the trace is
            ' closed and the method returns only when the state is not Ok.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Return oReadyState


            ' *************************
            ' Code propre à l'UA ici
            ' *************************

            ' appel des taches communes à toutes les Uas d'une catégorie
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Snapshot of the user's settings, taken against the source file path; TestComplete
            ' restores from this field.
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch exApp As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the plugin's type are rethrown unchanged with a bare Throw,
            ' keeping their own error number and stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw

        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new plugin exception, so the
            ' underlying cause stays reachable.
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_PreInit_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw exApp

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Once the unit's own steps succeed, the state returned is whatever the base class PreInit
        ' yields.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim ofi As Client.Plugin.Base.Component.FileInfos
        Dim ofo As Client.Plugin.Base.Component.FolderInfos
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try


            ' *************************
            ' Code propre à l'UA ici
            ' *************************

            ofo = New Client.Plugin.Base.Component.FolderInfos
            ofo.SourceFolder = Me.Paths.SourceFilePath
            ofo.DestinationFolder = Me.Paths(Me.Resources)
            ' Copies the exercise source folder into the destination folder that the indexed Paths
            ' property yields for these resources.
            Client.Plugin.Base.Component.FileSystem.FileCopy(ofo)


            ' DisplayCommentIndicator is an Application-level setting, so comment markers are
            ' hidden in every open workbook, not only the exercise file.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' appel des taches communes à toutes les Uas d'une catégorie
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))


        Catch exApp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw

        Catch ex As Exception
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_Init_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init") : Throw exApp

        Finally
            ' Libération de la mémoire
            oWorkbook = Nothing
            ofi = Nothing
            ofo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' *************************
            ' Code propre à l'UA ici
            ' *************************
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' ActiveWorkbook is Nothing when no workbook is open, so the Count guard keeps
                ' Save from being called on Nothing.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch exApp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw

        Catch ex As Exception
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_InitComplete_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete") : Throw exApp

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


#Region "Test"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Checks run in this order and the first non-Ok state is returned; Excel is activated
            ' only after the common tasks pass.
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            My.Component.ApplicationManager.Activate()


            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, "")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Return oReadyState

        Catch exApp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw

        Catch ex As Exception
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_PreTest_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest") : Throw exApp

        Finally
            oWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWbk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWbk2 As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' Assigned before the Try, so the caller's variable always receives a fresh Result object,
        ' even if an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' *************************
            ' Code propre à l'UA ici
            ' *************************

            For Each oWbk In My.Component.ApplicationManager.Application.Workbooks
                ' Path is empty for a workbook never saved to disk; after the loop oWbk2 holds the
                ' last such workbook, and only whether it is Nothing is used afterwards.
                If oWbk.Path = "" Then oWbk2 = oWbk
            Next
            ' With no unsaved workbook open the answer is response C with score 0; every
            ' wrong-answer branch still returns Ok, because a wrong answer is a scored result, not
            ' an error.
            If oWbk2 Is Nothing Then
                ' ==> Réponse C
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                ' The third argument records the chosen response in the end-of-method trace.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Sauvefarde du classeur
            If My.Component.ApplicationManager.Application.ActiveWorkbook.Path <> "" Then
                ' ==> Réponse A
                result.Score = 0
                ' Reached when an unsaved workbook exists but the active workbook has a path; for
                ' example, a new workbook is open but a saved file is the active one, giving
                ' response A.
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The active workbook is unsaved at this point; a name that starts with neither
            ' expected prefix gives response B.
            If isTemplateWorkbook(My.Component.ApplicationManager.Application.ActiveWorkbook) Then ' nom du classeur incorrect
                ' ==> Réponse B
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Example: one unsaved active workbook whose lowercased name starts with either
            ' resource prefix passes all three checks and scores 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exApp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw

        Catch ex As Exception
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de test de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_Test_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test") : Throw exApp

        Finally
            oWbk = Nothing
            oWbk2 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' The common tasks gate the rest; a non-Ok state skips the edit-mode check, the later
            ' closing steps and the settings restore.
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only NotReady gets this attempt to close the files. If the close succeeds,
                ' the NotReady state is returned below, without restoring the user settings
                ' or calling MyBase.TestComplete.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Closes files in the destination folder and the template folder before
                    ' returning; a failing close state takes precedence over the state from the
                    ' common tasks.
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState
            End If

            ' Reuses the PreTest edit-mode check before any file is closed.
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState

            ' No state is read from this call, so it cannot stop the sequence; only an exception
            ' can.
            My.Component.TestComplete.CloseNewFiles()

            ' Other files are closed before the user settings are restored, and the final close of
            ' the exercise folders comes after the restore.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState

            ' Restauration de la configuration utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Same close call as on the early path, run last so that the settings restore has
            ' already happened before files in the destination and template folders are closed.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then _
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Return oReadyState

        Catch exApp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw

        Catch ex As Exception
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_TestComplete_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete") : Throw exApp

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns True when the workbook's lowercased name starts with neither of the two prefixes
    ''' stored in resources, each compared over the length given by its own length resource.
    ''' </summary>
    Private Function isTemplateWorkbook(ByVal oworkbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isTemplateWorkbook")
        Try

            ' And evaluates both sides, so both length resources are parsed on every call; a
            ' non-numeric value throws and is wrapped with this method's error number, and Left
            ' throws on a negative length. Left returns the whole name when the length exceeds it;
            ' for example, with a length of 3, a workbook named Book1 is compared as boo,
            ' case-sensitively against the resource text.
            If Left(oworkbook.Name.ToLower, Convert.ToInt32(Me.Resources.GetStringValue("Var_LenNewNameWorkbook"))) <> Me.Resources.GetStringValue("Var_NewNameWorkbook") And _
                Left(oworkbook.Name.ToLower, Convert.ToInt32(Me.Resources.GetStringValue("Var_LenNewNameWorkbook1"))) <> Me.Resources.GetStringValue("Var_NewNameWorkbook1") Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTemplateWorkbook", "True")
                Return True
            End If
        Catch exApp As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTemplateWorkbook") : Throw

        Catch ex As Exception
            Dim exApp As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant l'appel de la fonction isTemplateWorkbook de la classe : " & _
                Me.GetType.ToString, ex)
            exApp.ErrorNumber = CInt(enuExceptionNumber.AU4x4123_isTemplateWorkbook_Error)
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTemplateWorkbook") : Throw exApp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTemplateWorkbook", "False")
        ' A name that matches either prefix ends up here and counts as correctly named.
        Return False
    End Function


#End Region


#End Region


End Class
