' Runs one graded PowerPoint exercise through the plugin's phase methods, which are called in
' order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit checks the machine and
' saves the user's application settings into pioUserParameters. Init and InitComplete copy the
' exercise file, open it and tag a notes shape on slide 3. PreTest checks the opened presentation,
' and Test grades it by that tag. TestComplete restores the saved settings and closes the files.
' Each phase traces its start and end, and wraps unexpected errors in a
' WindowsApplicationException that carries its own error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base


Friend Class AU2x4113
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then passed to Init and TestComplete, so
    ''' PreInit must run first or those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' The loop in Test declares its own local of the same name, so that loop does not change this
    ''' field.
    ''' </summary>
    Private iStartTag As Integer

#Region "Activity"

    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base class field, so the base class and this class share one object.
    ''' The getter casts with CType, which throws InvalidCastException if the base field holds some
    ''' other type of object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Enum"

    ''' <summary>
    ''' One consecutive number per phase, used only by that phase's catch-all handler. For example,
    ''' a COM error raised inside Init reaches the caller as a WindowsApplicationException with
    ''' ErrorNumber 2031380.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4113_PreInit_Error = 2031379
        AU2x4113_Init_Error = 2031380
        AU2x4113_InitComplete_Error = 2031381
        AU2x4113_PreTest_Error = 2031382
        AU2x4113_Test_Error = 2031383
        AU2x4113_TestComplete_Error = 2031384
    End Enum

#End Region

#Region "Phase Management"

    ''' <summary>
    ''' Runs three checks in order: the application is installed, no dialog box is open, and the
    ''' common tasks. The first check that returns a state other than Ok is returned unchanged. The
    ''' template folder is emptied only after the install check passes, and the user's settings are
    ''' saved last.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Commons

            PreInit = My.Component.PreInit.isApplicationInstalled(Resources)
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Runs between the two checks, so an earlier failure leaves the template folder
            ' untouched.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            PreInit = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Saved here and restored in TestComplete by RestoreParamApplication, so the learner's
            ' settings return after grading.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim MyException As Common.Exceptions.WindowsApplicationException
            MyException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x4113_PreInit_Error
            Trace.TraceError("Error : " & MyException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw MyException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check above returned Ok. Each check that fails exits with
        ' its own state instead.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder under its destination name and opens that
    ''' copy in PowerPoint. It then records the presentation settings and runs the final tasks with
    ''' the saved user parameters.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim MyFolder As Client.Plugin.Base.Component.FileInfos
        Dim MyDataFolder As Client.Plugin.Base.Component.FolderInfos
        Dim DestinationFolder As Client.Plugin.Base.Component.FolderInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'Commons : copy files

            MyDataFolder = New Client.Plugin.Base.Component.FolderInfos()
            MyDataFolder.SourceFolder = Me.Paths.SourceFilePath
            MyDataFolder.DestinationFolder = Me.Paths(Resources)

            MyFolder = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            MyDataFolder.FileInfosList.Add(MyFolder)

            ' The copy must finish before Open below, which reads the file from DestinationFolder
            ' under the same File_DestinationName_1 name.
            Client.Plugin.Base.Component.FileSystem.FileCopy(MyDataFolder)

            My.Component.ApplicationManager.Application.Activate()

            ' In PowerPoint's Open, the three flags mean not read-only, not untitled, and shown in
            ' a window. The learner therefore edits and saves the copy itself, which PreTest later
            ' finds by the same path.
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(MyDataFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If oPres IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Both calls run after the presentation is open and take the parameters saved in
            ' PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim MyException As Common.Exceptions.WindowsApplicationException
            MyException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x4113_Init_Error
            Trace.TraceError("Error : " & MyException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw MyException
        Finally
            ' Only the local references are cleared here. The opened presentation stays open in
            ' PowerPoint for the learner.
            MyDataFolder = Nothing
            MyFolder = Nothing
            DestinationFolder = Nothing
            oPres = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Does nothing when no presentation is open. Otherwise it switches to Normal view on slide 3,
    ''' tags shape 2 of that slide's notes page and saves the file. A presentation with fewer than
    ''' three slides, or fewer than two notes shapes, raises a COM error that is reported with
    ''' InitComplete_Error.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Customer code

            'set a tag on the second shape of the notes page of slide 3
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

                ' The tag name and value must match the value Test searches for ("JALRALOR2").
                ' Test looks at every notes shape, not only index 2, so the tag still counts
                ' if shapes are reordered. If the learner deletes this shape, the result is
                ' Html_Response_E.
                My.Component.ApplicationManager.Application.ActivePresentation.Slides(3).NotesPage.Shapes(2).Tags.Add("Identite", "JALRALOR2")   'set the tag

                ' Saves the presentation so the tag is stored in the file the learner then works
                ' on.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim MyException As Common.Exceptions.WindowsApplicationException
            MyException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x4113_InitComplete_Error
            Trace.TraceError("Error : " & MyException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw MyException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs five checks in a fixed order: common tasks, finding the presentation, whether it is
    ''' active, its tag, and its slides. The first state other than Ok is returned at once. The base
    ''' result is returned only when all five pass.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            PreTest = My.Component.PreTest.CommonTasks(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            My.Component.ApplicationManager.Activate()
            ' Builds the same path Init opened: the working folder from Paths(Resources) joined
            ' with File_DestinationName_1.
            PreTest = My.Component.PreTest.GetPresentation(Resources, myPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsPresentationActive(Resources, myPresentation)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.TagOk(Resources, myPresentation)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' This helper receives the presentation and the number 5. If it returns a state other
            ' than Ok, PreTest returns that state unchanged.
            PreTest = My.Component.PreTest.SlidesOk(Resources, myPresentation, 5)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MyException As Common.Exceptions.WindowsApplicationException
            MyException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x4113_PreTest_Error
            Trace.TraceError("Error : " & MyException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw MyException
        Finally
            myPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the active presentation and always creates a new Result, so callers never see an
    ''' earlier score. The checks run in order: B (a comment remains on slide 3), E (no notes shape
    ''' carries the tag), C (the tagged shape has no text), F (the text starts or ends with a space
    ''' or tab). The first check that fails sets the score to 0 and its message key.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        'The shape holding the notes text
        Dim myShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        'The tag used in the exercice
        Dim myTag As New Tools.Tag

        'Begin trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Instantiate the result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Get the Presentation Object.
        myPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Is there a comment on the third slide (which has to be deleted)
            If myPresentation.Slides(3).Comments.Count <> 0 Then
                ' A failing grade still returns Ok, because the phase itself completed.
                ' Only the score and the message carry the failure.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'find the correct shape, to test its content
            For iStartTag As Integer = 1 To myPresentation.Slides(3).NotesPage(1).Shapes.Count
                ' The loop stops at the first notes shape that passes CheckTag, so if two shapes
                ' carry the tag, only the lower-indexed one is graded.
                If myTag.CheckTag(myPresentation.Slides(3).NotesPage(1).Shapes(iStartTag), "JALRALOR2") = True Then
                    myShape = myPresentation.Slides(3).NotesPage(1).Shapes(iStartTag)
                    Exit For
                End If
            Next

            'Is there a shape with the correct tag
            If myShape Is Nothing Then
                ' Example: if the learner deleted the tagged notes placeholder, the loop finds
                ' nothing, myShape stays Nothing and the response is E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Is there some text in the shape?
            If myShape.TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'is there a space or a tabulation at the beginning or at the end of the sentence
            If myShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(0, 1) = " " Or myShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(0, 1) = ControlChars.Tab Or myShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(Len(myShape.TextFrame.TextRange.Lines(1, -1).Text) - 1, 1) = " " Or myShape.TextFrame.TextRange.Lines(1, -1).Text.Substring(Len(myShape.TextFrame.TextRange.Lines(1, -1).Text) - 1, 1) = ControlChars.Tab Then
                ' Reached when the first or last character of the text from Lines(1, -1) is a
                ' space or a tab. VB's Or evaluates all four comparisons. Example: " Bonjour"
                ' fails on its first character and "Bonjour\t" on its last, while "Bonjour" passes
                ' to the full score.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all four checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim MyException As Common.Exceptions.WindowsApplicationException
            MyException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x4113_Test_Error
            Trace.TraceError("Error : " & MyException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw MyException
        Finally
            myPresentation = Nothing
            myShape = Nothing
            myTag = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the presentation settings while the working file is still open. It then closes the
    ''' working file and any other files, restores the application settings, closes everything in
    ''' the working and template folders, and finally quits the hidden presentation. After the first
    ''' step, each step that returns a state other than Ok ends the phase with that state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report None, the working folders are still closed.
                ' The None state is returned unless the closing itself fails, in which case
                ' that state is returned instead.
                If TestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim tmpState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If tmpState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return tmpState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' The number 1 is passed to CloseWorkingFile. Its meaning is defined inside that
            ' helper.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            ' Closes every file left in the working and template folders. A state other than
            ' Ok stops the phase before QuitAppForHiddenPresentation runs.
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Runs only after every earlier step returned Ok or completed without raising an
            ' error.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim MyException As Common.Exceptions.WindowsApplicationException
            MyException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            MyException.ErrorNumber = enuExceptionNumber.AU2x4113_TestComplete_Error
            Trace.TraceError("Error : " & MyException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw MyException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

End Class
