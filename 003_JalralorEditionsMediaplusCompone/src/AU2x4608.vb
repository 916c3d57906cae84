' Runs one scored PowerPoint exercise through the plugin's fixed phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks that the application is installed
' and that no dialog box is open, then stores the user's application settings in
' pioUserParameters. Init and TestComplete later read that field, so PreInit must finish first.
' Init copies the exercise file into the working folder and opens it, InitComplete selects and
' tags slide 4 and saves, PreTest confirms the same file is open and tagged, Test grades slide 4,
' and TestComplete restores settings and closes files. Every phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
#Region " Imports "
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.Ressources
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

#End Region


''' <summary>
''' Exercise manager whose phase overrides are called by the base manager's lifecycle. Slide 4 of
''' the copied presentation is fixed in InitComplete, PreTest and Test, so any change must be made
''' in all three.
''' </summary>
Friend Class AU2x4608
    Inherits Base.V1.AssignedUnit.Manager


#Region " Properties "

    ''' <summary>
    ''' Return the guid of the class.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Define/Get the paths of the class.
    ''' </summary>
    Protected Overloads Property Paths() As Paths
        Get
            ' Reads the inherited pioPaths field as this project's Paths type, so the base class
            ' and this class share one object. CType throws if the stored object cannot be
            ' converted to Paths.
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set

    End Property


#End Region

#Region "Variables"

    ''' <summary>
    ''' Set only when PreInit reaches its last step. It stays Nothing if either readiness check in
    ''' PreInit returns early, and Init and TestComplete pass it on as it is.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region " Enum"
    '____________________________________________________
    ' method    : Exception Number
    ' out       : number
    ' comment   : enum listing all the properties for the exception management
    '____________________________________________________
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own consecutive number, from PreInit through TestComplete. The number
        ''' is set on the wrapping exception only when the caught exception is not already a
        ''' WindowsApplicationException.
        ''' </summary>
        AU2x4608_PreInit_Error = 2032031
        AU2x4608_Init_Error = 2032032
        AU2x4608_InitComplete_Error = 2032033
        AU2x4608_PreTest_Error = 2032034
        AU2x4608_Test_Error = 2032035
        AU2x4608_TestComplete_Error = 2032036

    End Enum
#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns the first non-Ok state from the readiness checks. Otherwise it returns whatever
    ''' MyBase.PreInit gives, so the base class has the last word on success. Every exit path calls
    ''' FinTrace, which keeps the trace start and end calls paired.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' Runs only after the installation check passes but before the dialog check. A run
            ' stopped by an open dialog has therefore already emptied the template folder.
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Captured after CommonTasks so later phases can restore these settings. Nothing is
            ' saved on any early return above.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4608_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file, opens the copy, maximizes its window, saves presentation settings
    ''' and runs the final setup. The local references are cleared in Finally whether or not an
    ''' error occurs.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFolderInfosSrc As Client.Plugin.Base.Component.FolderInfos
        Dim pioDest As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

#Region " File copy "

            ' One copy job: File_SourceName_1 in SourceFilePath goes to Paths.Item(Resources)
            ' under File_DestinationName_1. PreTest rebuilds the same destination path, so both
            ' places must keep the same folder and name keys.
            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.Item(Me.Resources)
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            Base.Component.FileSystem.FileCopy(pioFolderInfos)

#End Region

            ' Open the presentation from template folder
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copied file, not the source, by joining the destination folder and
            ' destination name and making the result absolute with GetFullPath.
            pioDest = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The window is maximized only when Open returned a presentation object.
            If pioDest IsNot Nothing Then

                ' display the application
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            End If

            ' Presentation settings are saved against the parameters captured in PreInit, before
            ' FinalTasks receives the same object.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' Make final tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4608_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Dropping these references on both success and failure releases the objects this
            ' method held, including the interop presentation.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
            pioFolderInfosSrc = Nothing
            pioDest = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Does nothing but trace when no presentation is open. Otherwise it prepares the active
    ''' presentation in normal view on slide 4 and tags its shapes.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Select the slide to display
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)
                ' Tag the shape(s) of the presentation (in visualisation):
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

                ' Saving through the ribbon's FileSave command writes the tags just applied into
                ' the working file, which PreTest then checks with TagOk.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4608_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first state that is not Ok. Every check after
    ''' GetPresentation receives the same pioPresentation variable. Only when all five checks pass
    ''' does it return MyBase.PreTest's state.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is activated before the presentation is looked up by its full path.
            ' That path is built the same way as the one Init opened.
            My.Component.ApplicationManager.Activate()
            oReadyState = My.Component.PreTest.GetPresentation(Resources, pioPresentation, IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Me.Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, pioPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            oReadyState = My.Component.PreTest.TagOk(Resources, pioPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Requires the same slide 4 that InitComplete selected and Test grades.
            oReadyState = My.Component.PreTest.SlidesOk(Resources, pioPresentation, 4)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4608_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            pioPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades slide 4 in order: tagged shape present, Identite tags, notes text, and finally
    ''' exactly one non-empty comment. The first failing check sets score 0 and its message and
    ''' returns Ok. Passing every check gives 100 and the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim pioState As Tools.Tag.ShapeState
        Dim pioSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim pioTag As New Tools.Tag
        Dim nCountTestIdentityName As Integer = 0
        Dim imShape As Integer
        Dim nLocationNumberOfShapeError As Integer = 0
        pioState = New Tools.Tag.ShapeState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Result is replaced before any check, so the caller never sees a previous run's score or
        ' message.
        result = New Interfaces.AssignedUnit.Result
        pioPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            'recupere la slide a tester
            pioSlide = pioPresentation.Slides(4)

            'Teste si la Shape taguee est presente dans la presentation, sinon pas de test
            pioState = pioTag.CheckPresentationShape(pioPresentation, 4, "JALRALOR1", True)

            ' Html_Response_B is returned when the shape tagged "JALRALOR1" is missing from
            ' slide 4, and nothing else is checked. Every failed check returns Ok with a
            ' score of 0, so a wrong answer is a result, not an error.
            If pioState.ShapeFound = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Teste si toutes les shapes de la slide ont leur tag ''Identite''
            For imShape = 1 To pioSlide.Shapes.Count
                Try
                    If pioSlide.Shapes.Item(imShape).Tags.Item("Identite") = "" Then
                        nCountTestIdentityName = nCountTestIdentityName + 1
                        nLocationNumberOfShapeError = imShape
                    End If
                Catch ex As System.ArgumentOutOfRangeException
                    nCountTestIdentityName = nCountTestIdentityName + 1
                    nLocationNumberOfShapeError = imShape
                End Try
            Next
            'Si une shape n'a pas de nom, pas de Score possible
            If nCountTestIdentityName <> 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verification champs Note
            If pioSlide.NotesPage.Count > 0 Then
                If pioSlide.NotesPage.Item(1).Shapes.Count > 1 Then
                    If pioSlide.NotesPage.Item(1).Shapes.Item(2).TextFrame.TextRange.Text <> "" Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If

            'Verification commentaires
            If pioSlide.Comments.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf pioSlide.Comments.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf pioSlide.Comments.Item(1).Text = "" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the checks above returned early.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4608_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            pioPresentation = Nothing
            pioSlide = Nothing
            pioTag = Nothing
            pioState = Nothing
        End Try
        ' Success returns Ok directly rather than the base class's Test state, the same as every
        ' graded failure above.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Releases what the earlier phases set up. It restores presentation settings, closes the
    ''' working file and other files, restores application settings, closes files in the working and
    ''' template folders, and quits the application for a hidden presentation. A non-Ok state from
    ''' any checked step is returned at once, so later steps do not run.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state closes the files in the working and template folders
                ' before returning. Any other non-success state is returned as it is.
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState1 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyState1.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Restore the presentation parameters
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Close the working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Close all other files and folders:
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Restore the application parameters
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Close all the files in the application folders
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' This runs last, after every close step has returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4608_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After all cleanup succeeds, the final state comes from the base class's TestComplete.
        Return MyBase.TestComplete
    End Function

#End Region


End Class
