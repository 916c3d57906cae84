' Runs one graded PowerPoint exercise through the base manager's six phases: preparing the
' application, copying and opening a working presentation, seeding it, checking that it is still
' usable, grading the learner's formatting, and cleaning up. The user parameters captured in
' PreInit are kept in a field and handed back in Init and TestComplete, so PreInit has to run
' before either of them. Init copies the source file into the destination folder, and InitComplete
' tags shapes on slides 3 to 5 and saves the file. Test then reads those tagged shapes and scores
' 100 only when the target word on slide 3 has the expected format and the target words on slides
' 4 and 5 match it. Every phase wraps unexpected errors in a WindowsApplicationException that
' carries its own number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

''' <summary>
''' Inherits the phase methods and the pioPaths field from the base manager. Each override does its
''' own work and then returns the base result, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU2x4211
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Constructeur et Finaliseur "


#End Region

#Region " Membres Privées "
    ''' <summary>
    ''' Settings returned by SaveParamApplication in PreInit. Init passes the same object to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores both sets from it. It stays
    ''' Nothing if PreInit returned early or threw, because it is assigned only on PreInit's last
    ''' step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gives the base field pioPaths the PowerPoint-specific Paths type through a cast, and the
    ''' setter writes back to that same field, so both views share one value. CType on a reference
    ''' type throws InvalidCastException if pioPaths holds another type, and the calling phase would
    ''' then wrap that error with its own number.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return CType(MyBase.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes Publiques "
    ''' <summary>
    ''' Stops at the first check that is not Ok and returns that state instead of throwing. The
    ''' first check is whether the application is installed; the second, made after the template
    ''' folder is emptied, is whether a dialog box is closed. The common tasks run and the user
    ''' settings are saved only when both checks pass, after which the base PreInit result is
    ''' returned.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim p_Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsApplicationInstalled(Resources)
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return p_Result
            End If
            ' The template folder is emptied before the dialog check, so it is cleared even when
            ' that check then returns a state that is not Ok.
            Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            p_Result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return p_Result
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw p_NewWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise source file into the destination folder under the destination name taken
    ''' from Resources. It then opens that copy, maximizes its window, stores presentation settings
    ''' in the object PreInit filled and runs the final tasks. The presentation is held only in a
    ''' local variable; it is not closed here, so the copy remains open for the later phases.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim p_Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim p_FolderInfos As Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim p_FiChapter As Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim p_FolderInfosCou As Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try
            p_FolderInfos = New Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from SourceFilePath to Paths(Resources). PreTest rebuilds the path
            ' from Paths(Resources) and File_DestinationName_1, so those keys must keep naming the
            ' same file in both places.
            p_FolderInfos.SourceFolder = Paths.SourceFilePath
            p_FolderInfos.DestinationFolder = Paths(Resources)
            p_FiChapter = New Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            p_FolderInfos.FileInfosList.Add(p_FiChapter)
            Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(p_FolderInfos)
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy with ReadOnly and Untitled set to msoFalse and WithWindow set to
            ' msoTrue, so edits are saved back to the copied file under its own name and a
            ' document window exists for the maximize step. GetFullPath makes a relative
            ' destination folder absolute before the open.
            p_Presentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(p_FolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            If Not p_Presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Runs after the working file is open and before FinalTasks; TestComplete later hands
            ' the same object to RestoreParamPresentation.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_Init_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw p_NewWindowsApplicationException
        Finally
            ' Clears the locals on both success and error. This only drops references and leaves
            ' the opened presentation as it is.
            p_FolderInfos = Nothing
            p_FiChapter = Nothing
            p_FolderInfosCou = Nothing
            p_Presentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' When no presentation is open, only traces and returns the base result. Otherwise it prepares
    ''' the active presentation, shows slide 3 in normal view, and tags the shapes of slides 3, 4
    ''' and 5 so that Test can find them again. It then alters the target word on slide 3 and saves
    ''' the file.
    ''' </summary>
    Public Overrides Function InitComplete() As Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim p_TextFrame2Managers As Tools.Common = New Tools.Common()
        Dim p_TextFrame2 As Microsoft.Office.Interop.PowerPoint.TextFrame2 = Nothing
        Dim p_LWordPos1 As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 5, False)
                ' Reaches shape 2 of slide 3 directly by its 1-based index, whereas Test locates
                ' the shape on each slide through its tag.
                p_TextFrame2 = My.Component.ApplicationManager.Application.ActivePresentation.Slides.Item(3).Shapes.Item(2).TextFrame2
                ' GetTextPosition is asked for the first occurrence (third argument 1) of the
                ' Var_WordCopy1 text and returns a word index for Words; Test treats an index of 0
                ' as not found.
                p_LWordPos1 = p_TextFrame2Managers.GetTextPosition(p_TextFrame2.TextRange, Resources.GetStringValue("Var_WordCopy1"), 1)
                ' Kerning 11 is the exact value Test later requires on the slide 3 word, so the
                ' two numbers must be changed together.
                p_TextFrame2.TextRange.Words(p_LWordPos1).Font.Kerning = 11.0F
                ' Saves through the FileSave command, which acts on the presentation that is
                ' active at that moment.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw p_NewWindowsApplicationException
        Finally
            p_TextFrame2Managers = Nothing
            p_TextFrame2 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks and returns the first state that is not Ok, leaving the
    ''' caller to act on it; only when all five pass does it return the base PreTest result. The
    ''' checks look up the working file by the full path Init opened, confirm it is the active
    ''' presentation, confirm the tags set by InitComplete, and call SlidesOk with 5, the highest
    ''' slide index Test reads.
    ''' </summary>
    Public Overrides Function PreTest() As Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim p_Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim p_Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return p_Result
            End If
            ' Activates the application before the presentation lookup and the later checks run
            ' against it.
            My.Component.ApplicationManager.Activate()
            p_Result = My.Component.PreTest.GetPresentation(Resources, p_Presentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return p_Result
            End If
            p_Result = My.Component.PreTest.IsPresentationActive(Resources, p_Presentation)
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return p_Result
            End If
            p_Result = My.Component.PreTest.TagOk(Resources, p_Presentation)
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return p_Result
            End If
            p_Result = My.Component.PreTest.SlidesOk(Resources, p_Presentation, 5)
            If p_Result.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return p_Result
            End If
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw p_NewWindowsApplicationException
        Finally
            p_Presentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the working file and always fills result. Each failed check sets score 0 and a
    ''' message from Resources, then returns an Ok state, so a wrong answer is not an error and only
    ''' exceptions are. The checks run in a fixed order and the first failure decides the message.
    ''' Slides 3, 4 and 5 each need a tagged shape and a FindText count no higher than 1. All three
    ''' words must then be found, the slide 3 word must have the required format, and the words on
    ''' slides 4 and 5 must match it.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim p_Com As Tools.Common = New Tools.Common()
        Dim p_Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim p_Tag As Tools.Tag = New Tools.Tag()
        Dim p_ISTag As Tools.Tag.ShapeState = New Tools.Tag.ShapeState()
        Dim p_LIndexObject1 As Integer
        Dim p_LIndexObject2 As Integer
        Dim p_LIndexObjec3 As Integer
        Dim p_TextFrame2Slide3 As Microsoft.Office.Interop.PowerPoint.TextFrame2
        Dim p_TextFrame2Slide4 As Microsoft.Office.Interop.PowerPoint.TextFrame2
        Dim p_TextFrame2Slide5 As Microsoft.Office.Interop.PowerPoint.TextFrame2
        Dim p_LWordPos1 As Integer
        Dim p_LWordPos2 As Integer
        Dim p_LWordPos3 As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' The result object is created before the Try, so the caller's reference is replaced even
        ' if a later step throws.
        result = New Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' The active presentation is graded; PreTest confirmed that it is the working file.
        p_Presentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' CheckPresentationShape searches slide 3 for the shape carrying the given tag.
            ' LessShape True sends response D; otherwise ShapeIndex names the shape to read.
            p_ISTag = p_Tag.CheckPresentationShape(p_Presentation, 3, "JALRALOR2", False)
            If p_ISTag.LessShape = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' ShapeIndex is used at once because p_ISTag is overwritten by the lookup for the next
            ' slide.
            p_TextFrame2Slide3 = p_Presentation.Slides.Item(3).Shapes.Item(p_ISTag.ShapeIndex).TextFrame2
            p_LIndexObject1 = p_Com.FindText(p_TextFrame2Slide3.TextRange, Resources.GetStringValue("Var_WordCopy1"), False)
            ' A FindText result above 1 ends the test with response E. Slides 4 and 5 repeat the
            ' same pair of checks with responses F and G, and J and K, and slide 5 searches for
            ' Var_WordCopy2 instead.
            If p_LIndexObject1 > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            p_ISTag = p_Tag.CheckPresentationShape(p_Presentation, 4, "JALRALOR2", False)
            If p_ISTag.LessShape = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            p_TextFrame2Slide4 = p_Presentation.Slides.Item(4).Shapes.Item(p_ISTag.ShapeIndex).TextFrame2
            p_LIndexObject2 = p_Com.FindText(p_TextFrame2Slide4.TextRange, Resources.GetStringValue("Var_WordCopy1"), False)
            If p_LIndexObject2 > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Test Objet 3
            p_ISTag = p_Tag.CheckPresentationShape(p_Presentation, 5, "JALRALOR2", False)
            If p_ISTag.LessShape = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_J")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            p_TextFrame2Slide5 = p_Presentation.Slides.Item(5).Shapes.Item(p_ISTag.ShapeIndex).TextFrame2
            p_LIndexObjec3 = p_Com.FindText(p_TextFrame2Slide5.TextRange, Resources.GetStringValue("Var_WordCopy2"), False)
            If p_LIndexObjec3 > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_K")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_K")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Each position is the first occurrence of the word. Slides 3 and 4 share
            ' Var_WordCopy1, while slide 5 uses Var_WordCopy2.
            p_LWordPos1 = p_Com.GetTextPosition(p_TextFrame2Slide3.TextRange, Me.Resources.GetStringValue("Var_WordCopy1"), 1)
            p_LWordPos2 = p_Com.GetTextPosition(p_TextFrame2Slide4.TextRange, Me.Resources.GetStringValue("Var_WordCopy1"), 1)
            p_LWordPos3 = p_Com.GetTextPosition(p_TextFrame2Slide5.TextRange, Me.Resources.GetStringValue("Var_WordCopy2"), 1)
            ' A zero for any of the three means that word was not found, which gives response A
            ' before any Words call receives index 0.
            If (p_LWordPos1 = 0) Or (p_LWordPos2 = 0) Or (p_LWordPos3 = 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The slide 3 word must use exactly the font name and size from Resources, be neither
            ' bold nor italic, have no visible shadow or underline, and keep the kerning of 11 set
            ' by InitComplete. CSng parses the size with the current culture: for example, "14"
            ' becomes 14.0 and must equal Font.Size exactly. Or does not short-circuit, so all
            ' seven properties are read even when the first one differs.
            If (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.Name <> Resources.GetStringValue("Var_NewFont")) Or _
               (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.Size <> CSng(Resources.GetStringValue("Var_NewSize"))) Or _
               (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.Bold <> Microsoft.Office.Core.MsoTriState.msoFalse) Or _
               (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.Italic <> Microsoft.Office.Core.MsoTriState.msoFalse) Or _
               (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.Shadow.Visible <> Microsoft.Office.Core.MsoTriState.msoFalse) Or _
               (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.UnderlineStyle <> Microsoft.Office.Core.MsoTextUnderlineType.msoNoUnderline) Or _
               (p_TextFrame2Slide3.TextRange.Words(p_LWordPos1).Font.Kerning <> 11.0F) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Slide 4 is compared with slide 3 rather than with the resource values, so once slide
            ' 3 passes, a match means the expected format as well. For example, if the slide 3
            ' word has Bold msoFalse and the slide 4 word has Bold msoTrue, CompareTextFormat
            ' returns False and the message is B; a slide 5 mismatch gives I.
            If Not Me.CompareTextFormat(p_TextFrame2Slide3, p_TextFrame2Slide4, p_LWordPos1, p_LWordPos2) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not Me.CompareTextFormat(p_TextFrame2Slide3, p_TextFrame2Slide5, p_LWordPos1, p_LWordPos3) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_I")
                Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when every check has passed; the Ok state is returned after Finally has
            ' run.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_Test_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw p_NewWindowsApplicationException
        Finally
            ' Clears only the reference; the presentation stays open for TestComplete.
            p_Presentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the session in the reverse order of setup when CommonTasks is Ok. It restores the
    ''' presentation settings saved in Init, closes working file 1 and the other files, restores the
    ''' application settings saved in PreInit, closes files in the destination and template folders,
    ''' and quits the application for a hidden presentation. Any step that returns a state other
    ''' than Ok stops the sequence and that state is returned, so the later restores do not run.
    ''' </summary>
    Public Overrides Function TestComplete() As Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim p_ReadyState As Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Only the None state triggers closing every file in both folders. If that close
            ' fails, its state is returned; otherwise the original state is returned and no
            ' settings are restored.
            If p_ReadyState.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On ferme tous les fichiers si la popup d'information est animée
                If p_ReadyState.ReadyState = Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim p_CloseReadyState As Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If p_CloseReadyState.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return p_CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return p_ReadyState
            End If
            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            p_ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If p_ReadyState.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return p_ReadyState
            End If
            ' Application settings are restored only after the working and other files have been
            ' closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            p_ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If p_ReadyState.ReadyState <> Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return p_ReadyState
            End If
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw p_NewWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Méthodes Privées "
    ' Cette fonction permet de comparer 2 formats de text
    Private Function CompareTextFormat(ByVal oTextFrame1 As Microsoft.Office.Interop.PowerPoint.TextFrame2, _
                                       ByVal oTextFrame2 As Microsoft.Office.Interop.PowerPoint.TextFrame2, _
                                       ByVal iWordPos1 As Integer, _
                                       ByVal iWordPos2 As Integer) As Boolean
        ' Compares eight Font properties of one word in each frame, each word given by its 1-based
        ' index: name, size, bold, italic, shadow visibility, underline style, fill colour RGB and
        ' kerning. It returns False if any of them differs and True otherwise, reading every
        ' property because Or does not short-circuit. Fill colour is checked here but not in
        ' Test's fixed slide 3 check, so the colour only has to be the same across the slides.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CompareTextFormat")
        Try
            If (oTextFrame1.TextRange.Words(iWordPos1).Font.Name <> oTextFrame2.TextRange.Words(iWordPos2).Font.Name) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.Size <> oTextFrame2.TextRange.Words(iWordPos2).Font.Size) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.Bold <> oTextFrame2.TextRange.Words(iWordPos2).Font.Bold) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.Italic <> oTextFrame2.TextRange.Words(iWordPos2).Font.Italic) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.Shadow.Visible <> oTextFrame2.TextRange.Words(iWordPos2).Font.Shadow.Visible) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.UnderlineStyle <> oTextFrame2.TextRange.Words(iWordPos2).Font.UnderlineStyle) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.Fill.ForeColor.RGB <> oTextFrame2.TextRange.Words(iWordPos2).Font.Fill.ForeColor.RGB) Or _
               (oTextFrame1.TextRange.Words(iWordPos1).Font.Kerning <> oTextFrame2.TextRange.Words(iWordPos2).Font.Kerning) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat", "True")
            Return True
        Catch p_WindowsApplicationException As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat")
            Throw
        Catch p_Exception As Exception
            Dim p_NewWindowsApplicationException As Common.Exceptions.WindowsApplicationException = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction CompareTextFormat", p_Exception)
            p_NewWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x4211_CompareTextFormat_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", p_NewWindowsApplicationException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "CompareTextFormat")
            Throw p_NewWindowsApplicationException
        End Try
    End Function

#End Region

#Region " Enumérations "
    ''' <summary>
    ''' Each member is used by exactly one catch block in this class, so the ErrorNumber on a
    ''' wrapped exception identifies the phase or helper where it was raised.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4211_PreInit_Error = 2031657
        AU2x4211_Init_Error = 2031658
        AU2x4211_InitComplete_Error = 2031659
        AU2x4211_PreTest_Error = 2031660
        AU2x4211_Test_Error = 2031661
        AU2x4211_TestComplete_Error = 2031662
        AU2x4211_CompareTextFormat_Error = 2031663
    End Enum
#End Region

End Class
