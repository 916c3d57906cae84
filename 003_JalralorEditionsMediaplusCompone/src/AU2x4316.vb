' Grades a PowerPoint exercise about aligning three tagged squares. It does this by overriding the
' assigned-unit steps of the base manager: PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. Fields shared between steps make their order matter. PreInit fills
' pioUserParameters, which Init and TestComplete later pass back to helpers. InitComplete records
' the second square's top in fTop, which Test reads. Each step returns the first non-Ok ReadyState
' from its checks, or the base result on success, and Test reports its grade through the result
' argument.
#Region " Imports "

Imports Jalralor.Editions.Common


#End Region

''' <summary>
''' Holds state that carries across steps, so one instance must serve a whole run: pioUserParameters
''' is set in PreInit, and nI and fTop are set in InitComplete.
''' </summary>
Friend Class AU2x4316
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ' User oParameters
    Private pioUserParameters As Tools.UserParameters

    '----------------------------------------------------------------------
    ' Defining Variables for Test
    '----------------------------------------------------------------------
    Dim nI As Integer
    ''' <summary>
    ''' Top of the tagged second square, read in InitComplete before the alignment command runs.
    ''' Test requires the square to still sit at this top, comparing both after rounding to three
    ''' decimals. It stays at its old value, 0 on a fresh instance, when InitComplete finds no open
    ''' presentation.
    ''' </summary>
    Dim fTop As Single

#Region " Members "

    ''' <summary>
    ''' 2x1316 constants
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' When a catch block wraps an unexpected exception, it stores one of these in ErrorNumber,
        ''' so the number identifies the failing step; the values run consecutively.
        ''' </summary>
        AU2x1316_PreInit_Error = 2031612
        AU2x1316_Init_Error = 2031613
        AU2x1316_InitComplete_Error = 2031614
        AU2x1316_PreTest_Error = 2031615
        AU2x1316_Test_Error = 2031616
        AU2x1316_TestComplete_Error = 2031617
        AU2x1316_OptionOK_Error = 2031618
        AU2x1316_SquareOK_Error = 2031619
    End Enum

#End Region

#Region " Constructor "

#End Region

#Region " Methods / Functions "

    ''' <summary>
    ''' Get the guid of the assigned unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member so reads and writes go to pioPaths. Paths(Resources) gives the
    ''' working folder, and Paths.FullTemplatePath(Resources) gives the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region " PreInit Step "

    ''' <summary>
    ''' Try to satisfy each condition required to run the Init() step. Once PreInit() has returned a success,
    ''' the student shouldn't be able to make any changes that could cause loss of initial conditions. This method is
    ''' optional, but makes Init() more robust by eliminating some causes of Init() failure.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const METHOD_NAME As String = "PreInit"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        ' Checks run in a fixed order and the first non-Ok state is returned at once, so a missing
        ' application stops the step before the template folder is emptied or any settings are
        ' saved.
        Try
            'Check if the application is installed
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Delete all files in the template folder
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'If presentation Dialog Box closed
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            'Check if there is any unsaved file
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Save user prameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch principalException As Exceptions.WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown untouched so its own
            ' error number survives; only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            ' Any other exception is wrapped with this step's number, logged through Trace, and
            ' then thrown, so callers only ever see WindowsApplicationException.
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_PreInit_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
        ' Reached only when every check returned Ok; pioUserParameters now holds the settings that
        ' Init and TestComplete hand back to the helpers.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init Step "

    ''' <summary>
    ''' Copy the new file in the working folder
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const METHOD_NAME As String = "Init"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        Dim FileInfo As Client.Plugin.Base.Component.FileInfos
        Dim AppFolders, TemplateFolders As Client.Plugin.Base.Component.FolderInfos
        ' Starts as Nothing so the Finally block can clear it even when Open never ran or failed.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            '-------------------------------------------------------------------------------------
            ' Copy the file in the JalralorFolderSource in the JalralorFolderDestination
            '-------------------------------------------------------------------------------------
            AppFolders = New Client.Plugin.Base.Component.FolderInfos()
            ' The source file is copied under the name in File_DestinationName_1, and PreTest
            ' later finds the working copy through that same resource key and folder.
            AppFolders.SourceFolder = Paths.SourceFilePath
            AppFolders.DestinationFolder = Paths(Resources)

            FileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            AppFolders.FileInfosList.Add(FileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(AppFolders)
            '-------------------------------------------------------------------------------------

            'Open File in Powerpoint application
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy by its full path. In the PowerPoint Open signature, ReadOnly and
            ' Untitled get 0 (msoFalse) and WithWindow gets True, which VB stores as -1, the value
            ' of msoTrue.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(IO.Path.GetFullPath(IO.Path.Combine(AppFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), 0, 0, True)

            ' The window is maximized only when Open returned a presentation object.
            If oPresentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Save user parameters
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Initialize the assigned unit
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch principalException As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_Init_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        Finally
            ' Finally runs before the trailing trace and base call, so these references are
            ' dropped on both success and failure.
            AppFolders = Nothing
            FileInfo = Nothing
            TemplateFolders = Nothing
            oPresentation = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
        ' Call to MyBase.Init is always required
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete Step "

    ''' <summary>
    ''' Set the participant active slide and shape in order to make it easier to test and grade a specific component
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const METHOD_NAME As String = "InitComplete"
        Dim sqShape As Tools.Tag.ShapeState
        Dim tagShape As New Tools.Tag()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        Try

            ' With no presentation open the whole block is skipped, fTop keeps its previous value,
            ' and the step still falls through to the base result.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                ' Define active slide
                My.Component.InitComplete.CommonTasks(oPresentation)

                ' Display slides
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                '-----------------------------------------------------------------------------------------------------
                ' Tag squares on slides
                '-----------------------------------------------------------------------------------------------------
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                '-----------------------------------------------------------------------------------------------------
                ' Determine rank of second square by viewing its tag
                '-----------------------------------------------------------------------------------------------------
                sqShape = tagShape.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), False)
                ' CheckPresentationShape finds the slide-1 shape whose tag matches Var_TagSquare2.
                ' Its ShapeIndex is the position in the Shapes collection, used to read that
                ' square's Top into fTop before anything is moved.
                nI = sqShape.ShapeIndex

                'Save the top of the second square
                fTop = My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(nI).Top

                ' Selects the shapes at positions 2 and 3 of slide 1 by fixed index, not by tag,
                ' then runs the Office command ObjectsAlignSelectedSmart on that selection.
                My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes.Range(New Object() {2, 3}).Select(Microsoft.Office.Core.MsoTriState.msoTrue)
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ObjectsAlignSelectedSmart")

                My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()

                ' FileSave runs after the alignment command, so the working copy saved to disk
                ' holds the shapes as they stand after that command.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch principalException As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_InitComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        Finally
            tagShape = Nothing
            sqShape = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
        ' Call to MyBase.InitComplete is always required
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest Step "

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const METHOD_NAME As String = "PreTest"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        ' GetPresentation receives this variable along with the expected full path of the working
        ' copy. The later checks are passed the same variable.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'Is objet open
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns at once on a non-Ok state, so the order decides which state is
            ' reported: object open, presentation found, presentation active, tags intact, then
            ' slides.
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            'Activate MOM application (when Mediaplus is returning to foreground)
            My.Component.ApplicationManager.Activate()

            ' Récupère la présentation
            ReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Test if Powerpoint is the active application
            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Test if tags are OK
            ReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Test if the assisted slides are present
            ReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If ReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

        Catch principalException As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_PreTest_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        Finally
            ' Only the local reference is cleared; setting it to Nothing does not close the
            ' presentation.
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
        ' VB allows a parameterless function to be called without parentheses; the base result is
        ' reached only when all five checks returned Ok.
        Return MyBase.PreTest

    End Function

#End Region

#Region " Test Step "

    ''' <summary>
    ''' Verify the correct placement of the shapes
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const METHOD_NAME As String = "Test"
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim sqShape1 As Tools.Tag.ShapeState
        Dim sqShape2 As Tools.Tag.ShapeState
        Dim sqShape3 As Tools.Tag.ShapeState
        Dim tagShape As New Tools.Tag()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        ' Initialize the result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Get application object
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        ' ActivePresentation is read before the Try, so a failure there escapes without being
        ' wrapped with the Test error number. Inside, the three squares are located on slide 1 by
        ' their tags.
        Try
            '-----------------------------------------------------------------------------------------------------
            ' Get position of shapes by viewing tags on first slide
            '-----------------------------------------------------------------------------------------------------
            sqShape1 = tagShape.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare1"), True)
            sqShape2 = tagShape.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare2"), True)
            sqShape3 = tagShape.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagSquare3"), True)

            ' Verdicts are checked in a fixed order, and the first failure sets score 0 and its
            ' message: A if a tagged square is missing, Z if any ShapeLevel is above 0, B if a
            ' shape is not a square of the set side, D if the second square moved vertically, C if
            ' the tops differ.
            If sqShape1.LessShape Or sqShape2.LessShape Or sqShape3.LessShape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "Html_Response_A")
                ' A failed grade still counts as a completed run: the returned state is Ok, and
                ' the outcome lives only in result.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If sqShape1.ShapeLevel > 0 Or sqShape2.ShapeLevel > 0 Or sqShape3.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "Html_Response_Z")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' VB Or does not short-circuit, so SquareOK runs on all three shapes even when the
            ' first already fails, and an exception from any of them aborts the test.
            If (SquareOK(oPresentation.Slides(1).Shapes(sqShape1.ShapeIndex)) = False) Or (SquareOK(oPresentation.Slides(1).Shapes(sqShape2.ShapeIndex)) = False) Or (SquareOK(oPresentation.Slides(1).Shapes(sqShape3.ShapeIndex)) = False) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The second square must keep the top saved in fTop. Both values are rounded to three
            ' decimals: a saved 100.0004 and a current 99.9996 both become 100.0 and pass, while
            ' 100.0 against 100.002 fails.
            If CDbl(Math.Round(oPresentation.Slides(1).Shapes(sqShape2.ShapeIndex).Top, 3)) <> CDbl(Math.Round(fTop, 3)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Bon placement des carrés
            If (oPresentation.Slides(1).Shapes(sqShape2.ShapeIndex).Top <> oPresentation.Slides(1).Shapes(sqShape1.ShapeIndex).Top) Or (oPresentation.Slides(1).Shapes(sqShape2.ShapeIndex).Top <> oPresentation.Slides(1).Shapes(sqShape3.ShapeIndex).Top) Then
                ' Unlike the fTop check, the condition above compares the tops as raw Single
                ' values with no rounding, so the first and third squares must match the second
                ' square's top exactly.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only after all five checks pass; the message comes from the
            ' HtmlWellDone property rather than a keyed resource string.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch principalException As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_Test_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        Finally
            ' Finally also runs on the early Return statements above, so every exit clears these
            ' references.
            oPresentation = Nothing
            tagShape = Nothing
            sqShape1 = Nothing
            sqShape2 = Nothing
            sqShape3 = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete Step "

    ''' <summary>
    ''' Close all files used for the execution of this assigned unit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const METHOD_NAME As String = "TestComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        Try

            ' CommonTasks decides whether cleanup may proceed at all; any non-Ok state ends the
            ' step inside this branch.
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On None the working folders are still closed before returning, and the
                    ' original state is returned unless that close itself fails. Other non-Ok
                    ' states return without closing anything. No settings are restored on either
                    ' path.
                    Dim ReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                        Return ReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Restore parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Presentation settings are restored and the working file closed before other files
            ' are checked. If CloseOtherFiles fails, the step returns with presentation settings
            ' already restored but RestoreParamApplication not yet run.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Restore parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The working and template folders are closed only after application settings are
            ' restored; a failure here returns before QuitAppForHiddenPresentation runs.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
                Return ReadyState
            End If

            ' Runs only when every earlier close step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch principalException As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_TestComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)

        ' The base result is returned only after the full cleanup sequence finished without an
        ' early return.
        Return MyBase.TestComplete()

    End Function

#End Region

    ''' <summary>
    ''' Returns True only for a rectangle auto shape whose height and width both equal the
    ''' Var_SideSquare resource after rounding to three decimals. Test relies on it to reject shapes
    ''' of the wrong type or size.
    ''' </summary>
    Private Function SquareOK(ByVal oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Const METHOD_NAME As String = "SquareOK"
        Dim objCommon As New Tools.Common()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, METHOD_NAME)

        Try

            ' A shape of any other auto shape type fails before its size is read.
            If oShape.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "False")
                Return False
            End If

            If (CDbl(Math.Round(oShape.Height, 3)) <> System.Convert.ToDouble(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_SideSquare")))) Or (CDbl(Math.Round(oShape.Width, 3)) <> System.Convert.ToDouble(objCommon.convertDecimalSeparator(Resources.GetStringValue("Var_SideSquare")))) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "False")
                Return False
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME, "True")
            Return True

        Catch principalException As Exceptions.WindowsApplicationException
            ' A WindowsApplicationException passes up unchanged to Test, whose own catch rethrows
            ' it again, so it keeps its original number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw

        Catch fatalException As System.Exception
            ' Other exceptions get the SquareOK number. Test then rethrows this exception as is,
            ' so the reported number points at this check rather than at Test.
            Dim windowsApplicationException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SquareOK du point : " & Me.GetType.ToString(), fatalException)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x1316_SquareOK_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, METHOD_NAME)
            Throw windowsApplicationException

        Finally
            objCommon = Nothing

        End Try

    End Function

#End Region

End Class
