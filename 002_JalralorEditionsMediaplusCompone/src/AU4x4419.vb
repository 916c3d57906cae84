' Drives one Excel exercise through the plugin's assigned-unit lifecycle. PreInit checks the
' application and saves the user's parameters, and Init copies the template workbook and opens it
' maximised. InitComplete saves the active workbook, PreTest runs a chain of readiness checks,
' Test grades a named shape on the first sheet, and TestComplete closes the files and restores the
' saved parameters. Each phase stops at the first non-Ok ReadyState from a helper and returns that
' state unchanged; it falls through to the base class method only when every step succeeds. The
' pioUserParameters field is written in PreInit and read in TestComplete, so PreInit has to run
' before TestComplete.
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit

''' <summary>
''' Overrides each lifecycle phase of the base Manager. Every phase opens with a DebutTrace entry
''' and writes a FinTrace entry before each Return or Throw, so the start and end trace entries stay
''' paired on every exit path.
''' </summary>
Friend Class AU4x4419
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enums "
    ''' <summary>
    ''' One distinct ErrorNumber per lifecycle phase. A phase assigns it only to exceptions that it
    ''' wraps itself, so a WindowsApplicationException raised inside a helper keeps whatever number
    ''' it already carried.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4419_PreInit_Error = 2005329
        AU4x4419_Init_Error = 2005330
        AU4x4419_InitComplete_Error = 2005331
        AU4x4419_PreTest_Error = 2005332
        AU4x4419_Test_Error = 2005333
        AU4x4419_TestComplete_Error = 2005334
    End Enum
#End Region

#Region " Private attributs "
    ''' <summary>
    ''' Holds the value returned by SaveParamUser in PreInit, which TestComplete hands back to
    ''' RestoreParamUser. It is never assigned if PreInit returned early on a failed
    ''' IsValidApplication or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Implementing Client.Plugin.Inherits "

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#End Region

#Region " Constructors "

#End Region

#Region " Public methods "

#End Region

#Region " Protected attributs "
    ''' <summary>
    ''' Declared Shadows rather than Overrides, so these accessors, which read and write pioPaths,
    ''' are used only when the member is reached through an AU4x4419 reference; calls made through a
    ''' base-typed reference reach the base member instead.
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

    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">Catch if any error</exception>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        '-----
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        '-----
        Try
            ' IsValidApplication runs before CommonTasks and the parameter save, so a non-Ok state
            ' returns before anything is recorded in pioUserParameters.
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            '-----
            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            '-----
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return objReadyState
            End If
            '-----
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            '-----
            'Saving Param User
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
            '-----
        Catch objWinAppEx As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, which keeps its stack trace and error number; only the closing trace entry is
            ' added.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception

            ' Any other exception is wrapped with the original as its inner exception, stamped
            ' with this phase's number, logged through Trace.TraceError and thrown, so callers see
            ' one exception type from every phase.
            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4419_PreInit_Error
            '-----
            Trace.TraceError("Error : " + objWinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw objWinAppEx
        End Try
        '-----
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only after every step has succeeded; on that path PreInit returns the base class
        ' result, not objReadyState.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialization part of education
    ''' </summary>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">Catch if any error</exception>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Declared outside the Try so that the Finally block can clear them on every exit.
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim opdFullFilePath As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            ' The folder descriptor pairs the source path with the template folder resolved from
            ' Resources. The single FileInfos maps the resource entry File_SourceName_1 to the
            ' name File_DestinationName_1.
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            '-----
            objFolderInfos.DestinationFolder = Me.Paths.TemplateFolder(Me.Resources)

            '-----
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            ' The copy has to complete before Workbooks.Open below, because the workbook is opened
            ' from the destination folder under File_DestinationName_1, not from the source
            ' folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)
            '-----
            ' je dois ouvrir le classeur Workbook
            opdFullFilePath = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(objFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            '-----
            'Activation du fichier 
            opdFullFilePath.Activate()
            '---
            'Ne pas afficher les commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' The maximise targets ActiveWindow, which is this workbook's window because of the
            ' Activate call just above. DisplayCommentIndicator, set just before, is an
            ' application-wide setting, so comment markers are hidden in every open workbook.
            If Not (opdFullFilePath Is Nothing) Then
                'Maximisation de la fenêtre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '-----
            ' On copie le fichier de travail dans le dossier d'exercice
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
            '-----
        Catch objWinAppEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception

            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4419_Init_Error
            '-----
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw objWinAppEx
        Finally
            ' Clearing the COM references runs on success and on failure alike. Nothing here
            ' closes the workbook, so it stays open in Excel for the exercise.
            opdFullFilePath = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">Catch if any error</exception>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        '-----
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        '-----
        Try
            '-----
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count check ensures ActiveWorkbook is read only when at least one workbook
                ' is open. When one is, whichever workbook is active gets saved, which is the
                ' workbook Init activated unless another has become active since.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            '-----
        Catch objWinAppEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception

            ' This message text is the same as the one Init uses, so only the error number tells a
            ' wrapped InitComplete failure apart from an Init failure.
            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4419_InitComplete_Error
            '-----
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw objWinAppEx
        Finally

        End Try
        '-----
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#Region " IAssignedUnit Implementation "
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">Catch if any error</exception>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' opdFullFilePath starts as Nothing. It is passed first to GetWorkBook and then to each
        ' later check, so GetWorkBook must stay ahead of the checks that take it.
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim opdFullFilePath As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        ' The checks run in a fixed order, and the first non-Ok state is returned at once, so the
        ' user is given one reason at a time. For example, if IsInEditMode reports a problem, the
        ' workbook, sheet, comment (cell I9) and text box checks are never reached.
        Try
            '-----
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            ' for re set the focus
            My.Component.ApplicationManager.Activate()
            '-----
            'Mode
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            'on test le workbook avant le sheet 
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, opdFullFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.TemplateFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            ' on test si le workbook est bien en cachée
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, opdFullFilePath)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            'SheetNumber
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, opdFullFilePath)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            'SheetsName
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, opdFullFilePath, 0)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            'Verifier la presence d'un commentaire
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, opdFullFilePath, 1, "I9")
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
            'Textbox
            objReadyState = My.Component.PreTest.IsTextBoxOK(Me.Resources, opdFullFilePath, 1)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If
            '-----
        Catch objWinAppEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4419_PreTest_Error
            '-----
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw objWinAppEx
        Finally
            opdFullFilePath = Nothing

            ' The Finally block runs on every exit, including each early Return and each Throw, so
            ' this unindent and end-of-function line are written on every path in addition to the
            ' FinTrace calls.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString & ".PreTest")
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' On the success path, the base PreTest result is returned rather than the last
        ' objReadyState.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test part of education
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">Catch if any error</exception>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Test grades ActiveWorkbook, not the variable that PreTest checked, so it evaluates
        ' whichever workbook is active at the moment it is called.
        Dim objWorksheet As Worksheet = Nothing
        Dim objShape As Shape = Nothing 'aussi appelee textbox

        Dim Workbook As Workbook = Nothing

        ' result is replaced before anything else, so even if a later step throws, the caller
        ' never sees a Result left over from an earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This read sits before the Try, so an exception raised here does not pass through the
        ' Test_Error wrapping below.
        Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        ' Shapes.Item looks up the shape by the name stored in Var_NameTextBox. If no shape has
        ' that name, the exception it raises is wrapped as a Test_Error instead of being scored.
        Try

            '-----
            ' on recupere la premiere worksheet
            objWorksheet = CType(Workbook.Sheets(1), Worksheet)
            '-----
            ' on recupere la forme(textBox)
            objShape = objWorksheet.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))
            '------
            'Evaluation de l'exercice 
            '-----
            'Evaluation de la forme de la textBox
            If objShape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow Then
                ' The checks run in order: shape type, then fill colour, then 3D camera. The first
                ' mismatch sets a score of 0 with its own message and stops. Example: a notched
                ' right arrow whose Fill.ForeColor.RGB equals 16777215 receives Html_Response_B,
                ' and its camera is never read.
                result.Score = 0
                '-----
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                ' The ReadyState is Ok even when the score is 0. It reports that grading ran; pass
                ' or fail is carried only in result.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '-----
            '-----
            'Evaluation du remplissage de la textBox 
            If objShape.Fill.ForeColor.RGB = 16777215 Then
                ' The fill fails only when it equals the single literal 16777215; any other fore
                ' colour passes this check.
                result.Score = 0
                '-----
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '-----
            '-----
            'Evaluation de l'effet 3D de la textBox 
            If objShape.ThreeD.PresetCamera <> Microsoft.Office.Core.MsoPresetCamera.msoCameraIsometricLeftDown Then
                ' Only the exact preset msoCameraIsometricLeftDown passes; any other camera preset
                ' scores 0 with Html_Response_C.
                result.Score = 0
                '-----
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '-----

            result.Score = 100
            '-----
            result.Message = Me.Resources.HtmlWellDone
            '-----
        Catch objWinAppEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception

            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4419_Test_Error
            '-----
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw objWinAppEx
        Finally
            ' Nulling only drops the references; Test neither closes nor modifies the workbook or
            ' the shape.
            Workbook = Nothing
            objWorksheet = Nothing
            objShape = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Only a shape that passed all three checks reaches this line, with a score of 100 and the
        ' HtmlWellDone message. Ok is returned directly here instead of through MyBase.Test.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">Catch if any error</exception>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        '-----
        Try
            Dim objReadyState As Base.AssignedUnit.ReadyState
            '-----
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the template
                ' folder, which is passed as both folder arguments. If that close is not Ok, its
                ' state is returned; otherwise the original None is returned.
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseReadyState As Base.AssignedUnit.ReadyState
                    objCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.TemplateFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    '/////
                    If objCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return objCloseReadyState
                    End If


                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                ' Any non-Ok state other than None returns without closing files or restoring the
                ' user's parameters.
                Return objReadyState
            End If
            '-----
            'Mode
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' This is the same IsInEditMode check that PreTest uses. A failure here returns
                ' before the working file is closed.
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If
            '-----
            ' fermer le fichier de l'utilisateur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' No result is read from CloseWorkingFile, so CloseOtherFiles runs whatever happened
            ' there. The state from CloseOtherFiles is what can stop the phase before the
            ' parameters are restored.
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If
            '-----
            ' on doit restaurière les paramètre de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)
            '-----
            ' fermer le fichier template
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.TemplateFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            '/////
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The template files are closed only after RestoreParamUser has received the value
                ' saved in PreInit. A non-Ok state from this close is the last early exit before
                ' the base TestComplete runs.
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If
            '-----
        Catch objWinAppEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim objWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            objWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4419_TestComplete_Error
            '-----
            Trace.TraceError("Error : " & objWinAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw objWinAppEx
        End Try
        '-----
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when CommonTasks, the edit-mode check and both close steps all returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region
End Class
