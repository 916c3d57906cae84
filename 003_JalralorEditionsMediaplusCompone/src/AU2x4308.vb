' Runs one PowerPoint exercise through the framework's six ordered phase overrides, with PreInit,
' Init and InitComplete preparing the exercise, PreTest and Test checking and scoring it, and
' TestComplete restoring settings and closing files. PreInit confirms PowerPoint is installed and
' no dialog is open, empties the template folder and captures the application settings. Init
' copies the exercise file into the working folder, opens it and records presentation settings,
' and InitComplete tags slide 1 and saves. PreTest validates the opened copy, Test scores the
' tagged shape on slide 1, and TestComplete restores the captured settings and closes everything.
' The settings object captured in PreInit is the only state shared across phases, so PreInit must
' run before Init and TestComplete. Each phase passes WindowsApplicationException through
' unchanged, wraps any other exception with a phase-specific error number, and defers to the base
' implementation only when every step succeeds.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component

Friend Class AU2x4308
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declarations "

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then handed to SaveParamPresentation and
    ''' FinalTasks in Init and read back by both restore calls in TestComplete. It stays Nothing if
    ''' PreInit returns early or throws before its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

    ''' <summary>
    ''' One value per phase, assigned to ErrorNumber only when a phase wraps an exception that was
    ''' not already a WindowsApplicationException, so the failing phase can be told apart in the
    ''' logs.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1308_PreInit_Error = 2031521
        AU2x1308_Init_Error = 2031523
        AU2x1308_InitComplete_Error = 2031524
        AU2x1308_PreTest_Error = 2031525
        AU2x1308_Test_Error = 2031526
        AU2x1308_TestComplete_Error = 2031527
    End Enum

#Region " Membres hérités de Manager "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the inherited member so that code in this class sees the Component.Paths type.
    ''' Paths(Resources) gives the working destination folder, and FullTemplatePath(Resources) gives
    ''' the template folder.
    ''' </summary>
    Shadows Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below, including early returns and both catch branches, calls FinTrace
        ' so that each DebutTrace is matched.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim InitResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' The installation check comes first, so nothing on disk is touched when PowerPoint is
            ' missing. A non-Ok state is returned as is, and MyBase.PreInit is then skipped.
            InitResult = My.Component.PreInit.isApplicationInstalled(Resources)
            If InitResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return InitResult
            End If

            ' The template folder is emptied only after installation is confirmed and before the
            ' dialog check, so a later early return still leaves the folder empty.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            InitResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If InitResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return InitResult
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Settings are captured last, after CommonTasks has run, and become the baseline that
            ' TestComplete restores.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim ex2 As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x1308_PreInit_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim InfosFichier As Client.Plugin.Base.Component.FileInfos
        Dim InfosDossiers As Client.Plugin.Base.Component.FolderInfos
        Dim ListFiles As Client.Plugin.Base.Component.FolderInfos
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Constitution de InfosDossiers
            InfosDossiers = New Client.Plugin.Base.Component.FolderInfos
            ' The file is copied from the shared source folder into the working folder and renamed
            ' from File_SourceName_1 to File_DestinationName_1. That destination name is the one
            ' Init opens and the one PreTest later locates.
            InfosDossiers.SourceFolder = Paths.SourceFilePath
            InfosDossiers.DestinationFolder = Paths(Resources)

            'Constitution de InfosFichier
            InfosFichier = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            'Constitution de la liste des fichiers à copier
            InfosDossiers.FileInfosList.Add(InfosFichier)

            'Copie du fichier
            Client.Plugin.Base.Component.FileSystem.FileCopy(InfosDossiers)

            'Ouverture du fichier
            My.Component.ApplicationManager.Application.Activate()
            ' The path is rebuilt from the destination folder plus the destination name, as the
            ' copy wrote it. The tri-state arguments open the file as not read-only, not untitled
            ' and with a window.
            pioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(InfosDossiers.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Maximising relies on ActiveWindow being the window just opened. When Open returns
            ' Nothing, the window is left as it is and Init carries on.
            If pioPresentation IsNot Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            End If

            ' Presentation settings are recorded only after the file is open, into the same object
            ' that PreInit filled.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x1308_Init_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' Only the local references are dropped; the presentation itself stays open because
            ' the later phases work on it. ListFiles is cleared as well.
            InfosDossiers = Nothing
            InfosFichier = Nothing
            ListFiles = Nothing
            pioPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no presentation open, all preparation is skipped and the method still returns
            ' the base result instead of failing.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' The active presentation is taken to be the working copy opened in Init.
                Dim plioPrésentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(plioPrésentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                ' Shapes on slide 1 are tagged here so that Test can find the learner's shape by
                ' tag even if its index or name changes.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' Saves through the ribbon command so that the tags and view set above are written
                ' to the working file.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim ex2 As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x1308_InitComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' The checks below run in order, and the first non-Ok state is returned without calling
        ' MyBase.PreTest, so later checks never see a presentation that failed an earlier one.
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".PreTest")
        Trace.Indent()
        Dim TestPreResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            TestPreResult = My.Component.PreTest.CommonTasks(Resources)
            If TestPreResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestPreResult
            End If

            My.Component.ApplicationManager.Activate()

            ' The path is built as in Init from Paths(Resources) and File_DestinationName_1, so
            ' the check targets the copied working file rather than the source.
            TestPreResult = My.Component.PreTest.GetPresentation(Resources, pioPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If TestPreResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestPreResult
            End If

            TestPreResult = My.Component.PreTest.IsPresentationActive(Resources, pioPresentation)

            If TestPreResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestPreResult
            End If

            TestPreResult = My.Component.PreTest.TagOk(Resources, pioPresentation)
            If TestPreResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestPreResult
            End If

            ' The last check is the slide check, passed the value 4.
            TestPreResult = My.Component.PreTest.SlidesOk(Resources, pioPresentation, 4)
            If TestPreResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return TestPreResult
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ex2 As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x1308_PreTest_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2

        Finally

            pioPresentation = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is replaced by a new instance. Every scoring outcome returns Ok: a wrong
    ''' answer gives a score, not a phase error. The score is only ever 0 or 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ShapeIndex As Integer
        Dim ActivePresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim TagResult As Tools.Tag.ShapeState
        Dim MyTag As New Tools.Tag
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This read happens outside the Try, so a failure here reaches the caller unwrapped and
        ' without FinTrace.
        ActivePresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Looks for the shape on slide 1 that carries the Var_TagSquare tag. ShapeIndex is
            ' then used to index Slides(1).Shapes in every later check.
            TagResult = MyTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare"), True)
            ShapeIndex = TagResult.ShapeIndex

            ' The checks run from the coarsest to the finest, and the first one that fails chooses
            ' the message. For example, a rectangle filled with a preset-colour gradient other
            ' than Daybreak passes the D and B checks and stops at the last check with
            ' Html_Response_C.
            If TagResult.LessShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any ShapeLevel above zero fails, before the shape's type is examined.
            If TagResult.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If ActivePresentation.Slides(1).Shapes(ShapeIndex).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If ActivePresentation.Slides(1).Shapes(ShapeIndex).Fill.type <> Microsoft.Office.Core.MsoFillType.msoFillGradient Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This check and the next both report Html_Response_C, so a wrong colour type and a
            ' wrong preset give the same feedback.
            If ActivePresentation.Slides(1).Shapes(ShapeIndex).Fill.GradientColorType <> Microsoft.Office.Core.MsoGradientColorType.msoGradientPresetColors Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If ActivePresentation.Slides(1).Shapes(ShapeIndex).Fill.PresetGradientType <> Microsoft.Office.Core.MsoPresetGradientType.msoGradientDaybreak Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all five checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x1308_Test_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
            ' These references are cleared even on the early scoring returns, because Finally runs
            ' before each Return leaves the method.
            ActivePresentation = Nothing
            TagResult = Nothing
            MyTag = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim TestCompleteResult As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When CommonTasks is not Ok, TestComplete stops here, and neither restore call nor
            ' the file-closing sequence runs.
            TestCompleteResult = My.Component.TestComplete.CommonTasks(Resources)

            If TestCompleteResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers a cleanup that closes every file in the working and
                ' template folders. If that cleanup fails, its state is returned; otherwise the
                ' original None state is. Any other non-Ok state is returned with no cleanup.
                If TestCompleteResult.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim TestCompleteResultCloseFile As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    TestCompleteResultCloseFile = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If TestCompleteResultCloseFile.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return TestCompleteResultCloseFile
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult
            End If

            ' Presentation settings are restored while the working file is still open, and before
            ' the call that closes it.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A failure here returns before the application settings are restored, so PowerPoint
            ' keeps the exercise's settings in that case.
            TestCompleteResult = My.Component.TestComplete.CloseOtherFiles(Resources)

            If TestCompleteResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult

            End If

            ' Application settings are restored only after the presentation work is finished, in
            ' the reverse order of their capture in PreInit and Init.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A second sweep of the working and template folders closes anything the earlier close
            ' calls left open, and its failure is returned.
            TestCompleteResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If TestCompleteResult.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteResult
            End If

            ' The last step, reached only when every close and restore above has succeeded.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x1308_TestComplete_Error
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class
