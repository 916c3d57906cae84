' Runs one PowerPoint exercise as an assigned unit, in a fixed lifecycle driven by the base
' Manager: PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit checks the
' application and saves the user's application settings into pioUserParameters. Init copies the
' exercise file into the working folder and opens it. PreTest confirms that this copy is still the
' active, untouched presentation. Test grades the custom slide show it contains, and TestComplete
' restores the saved settings and closes the files. Each phase returns the first non-Ok ReadyState
' from its helpers, and wraps any unexpected exception in a WindowsApplicationException tagged
' with a phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports _Application_V2007 = Microsoft.Office.Interop.PowerPoint.Application
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports My_Component_V2007 = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Friend Class AU2x4520
    Inherits Plugin.Base.V1.AssignedUnit.Manager

#Region " Enum "

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase or helper. Only the first member
    ''' has an explicit value, so each later member takes the previous value plus one; inserting a
    ''' member in the middle renumbers every member after it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4520_PreInit_Error = 2032023
        AU2x4520_Init_Error
        AU2x4520_InitComplete_Error
        AU2x4520_PreTest_Error
        AU2x4520_Test_Error
        AU2x4520_TestComplete_Error
        AU2x4520_CorrectSlides_Error
        AU2x4520_ElementEqualsinTab_Error
    End Enum

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' User application and presentation settings captured by PreInit. Init and TestComplete read
    ''' them back, so PreInit must have completed first or these calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The CType cast throws if pioPaths holds an
    ''' object that is not a Component.Paths, and the setter stores into that same shared field.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "
#Region " PreInit "
    ''' <summary>
    ''' Stops at the first check that is not Ok and returns that state, which skips both the base
    ''' PreInit call and the settings capture.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As ReadyState = My_Component_V2007.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' The template folder is emptied before any settings are saved, so no files from an
            ' earlier run remain for TestComplete to close.
            Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            oReadyState = My_Component_V2007.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            My_Component_V2007.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Stored on the instance because later phases run as separate calls and need these
            ' values to restore the user's environment.
            Me.pioUserParameters = My_Component_V2007.PreInit.SaveParamApplication(Resources)
        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_PreInit_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWindowsApplicationNew
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok, so the base class decides the final state.
        Return MyBase.PreInit()
    End Function
#End Region
#Region " Init "
    ''' <summary>
    ''' Copies the source exercise file into the destination folder under its destination name, then
    ''' opens that copy in PowerPoint so the learner never edits the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim oFileInfos As Plugin.Base.Component.FileInfos
        Dim oFolderInfos, oFolderInfosFinal As Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            oFolderInfos = New Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Indexing Paths with Resources yields the working folder; PreTest and TestComplete
            ' build the same folder the same way, so the copied file is found again by its full
            ' path.
            oFolderInfos.DestinationFolder = Me.Paths(Resources)
            ' The source and destination file names both come from resources, which lets the copy
            ' be renamed as it is copied.
            oFileInfos = New Plugin.Base.Component.FileInfos(CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            My_Component_V2007.ApplicationManager.Application.Activate()
            ' In the interop Open call the two False arguments open the copy as editable and not
            ' as an untitled presentation, so saves go back to the copied file.
            oPresentation = My_Component_V2007.ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))), False, False)
            If Not oPresentation Is Nothing Then
                ' Maximizing goes through ActiveWindow, so it assumes the presentation just opened
                ' is the one that became active.
                My_Component_V2007.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Presentation-level settings are saved only once the presentation is open, and
            ' FinalTasks receives the same parameters object for use after that.
            My_Component_V2007.Init.SaveParamPresentation(Me.pioUserParameters)
            My_Component_V2007.Init.FinalTasks(Resources, Me.Paths, Me.pioUserParameters)
        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_Init_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWindowsApplicationNew
        Finally
            ' Locals are set to Nothing on every exit path so references to the COM presentation
            ' are not held after the method returns.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosFinal = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region " InitComplete "
    ''' <summary>
    ''' Does nothing when no presentation is open, so with no presentations the base InitComplete
    ''' runs without the view setup or the save.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            If My_Component_V2007.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My_Component_V2007.ApplicationManager.Application.ActivePresentation
                My_Component_V2007.InitComplete.CommonTasks(oPresentation)
                ' Shows slide 1 in normal view, giving the learner a known starting point.
                My_Component_V2007.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
                ' Runs the built-in FileSave command so the copied file on disk matches the
                ' prepared state before the learner works on it.
                My_Component_V2007.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_InitComplete_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWindowsApplicationNew
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region " PreTest "
    ''' <summary>
    ''' Runs a chain of readiness checks in order; each one depends on the previous check having
    ''' passed, and the first failing state is returned instead of calling the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim oReadyState As ReadyState = My_Component_V2007.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            My_Component_V2007.ApplicationManager.Activate()
            ' The presentation is identified by the full path of the copied file, built the same
            ' way as in Init, so it targets the working copy rather than any other open file.
            oReadyState = My_Component_V2007.PreTest.GetPresentation(Resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My_Component_V2007.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            oReadyState = My_Component_V2007.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' Passes 7, the same highest slide number that Test later requires in the custom show.
            oReadyState = My_Component_V2007.PreTest.SlidesOk(Resources, oPresentation, 7)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_PreTest_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWindowsApplicationNew
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
#Region " Test "
    ''' <summary>
    ''' Grades the learner's custom slide show. Every grading outcome, pass or fail, returns an Ok
    ''' ReadyState; the verdict is carried in result.Score (0 or 100) and result.Message. Only
    ''' exceptions signal a failure of the test itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oCustomShow As Microsoft.Office.Interop.PowerPoint.NamedSlideShow = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result is assigned through the ByRef parameter, so the caller never sees a
        ' previous score.
        result = New Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try block, so an exception here reaches the caller without being wrapped
        ' with the Test error number.
        oPresentation = My_Component_V2007.ApplicationManager.Application.ActivePresentation
        Dim i As Integer
        Dim vTab(4) As Object

        Try
            ' Checks run from most basic to most specific, and each failure returns at once, so
            ' the learner gets the message for the first problem found.
            If oPresentation.SlideShowSettings.NamedSlideShows.Count = 0 Then 'on vérifie si il existe un diaporama personnalisés
                result.Score = 0
                result.Message = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            For i = 1 To oPresentation.SlideShowSettings.NamedSlideShows.Count    'on récupère le diaporama personnalisés
                ' The show name is compared to the resource value case-insensitively. If several
                ' shows match, the loop keeps the last one, because it does not exit on a match.
                If oPresentation.SlideShowSettings.NamedSlideShows.Item(i).Name.ToLower = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Var_CustomSlideShow").ToLower Then
                    oCustomShow = oPresentation.SlideShowSettings.NamedSlideShows.Item(i)
                End If
            Next

            If oCustomShow Is Nothing Then 'on vérifie si il existe le diaporama personnalisés attendu
                result.Score = 0
                result.Message = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The expected custom show has exactly four slides; a show with three or five slides
            ' fails here before its contents are examined.
            If oCustomShow.Count <> 4 Then 'on compte le nombre de diapositives dans le diaporama personnalisés
                result.Score = 0
                result.Message = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' SlideIDs replaces the array declared above with the show's own array of slide IDs,
            ' which the following checks all read.
            vTab = oCustomShow.SlideIDs
            ' A show that repeats a slide fails here with its own message, so the membership check
            ' that follows can count four distinct slides.
            If ElementEqualsinTab(vTab) Then
                result.Score = 0
                result.Message = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Checks which slides are in the show, regardless of their order; the ordering is
            ' checked separately just below.
            If CorrectSlides(oPresentation, vTab) = False Then
                result.Score = 0
                result.Message = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérifications des slides dans le diaporama personnalisés
            If oPresentation.Slides.FindBySlideID(vTab.GetValue(1)).SlideNumber <> 1 Or oPresentation.Slides.FindBySlideID(vTab.GetValue(2)).SlideNumber <> 2 Or oPresentation.Slides.FindBySlideID(vTab.GetValue(3)).SlideNumber <> 5 Or Not oPresentation.Slides.FindBySlideID(vTab.GetValue(4)).SlideNumber = 7 Then
                ' Reached only when the show holds the right slides. This branch fails when the
                ' order is wrong: positions 1 to 4 must map to presentation slides 1, 2, 5 and 7.
                ' A show listing slides 1, 5, 2, 7 fails here because position 2 holds slide 5.
                ' The condition uses Or, not OrElse, so all four lookups always run.
                result.Score = 0
                result.Message = CType(Resources, Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only after every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_Test_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oWindowsApplicationNew
        Finally
            oPresentation = Nothing
            oCustomShow = Nothing

            ' Erase releases the slide ID array in every exit path, including the early returns
            ' inside the Try.
            Erase vTab
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region " TestComplete "
    ''' <summary>
    ''' On None from CommonTasks, it closes the files in both folders and returns that
    ''' close state if it is not Ok. Otherwise it returns the None itself. On any non-Ok
    ''' state the user's settings are not restored.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' When CommonTasks returns Ok, the steps below restore the user's environment.
            ' Presentation settings are restored before the working file is closed, and
            ' application settings only after the other files are closed.
            Dim oReadyState As ReadyState = My_Component_V2007.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyStateClose As ReadyState = My_Component_V2007.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            My_Component_V2007.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            ' Closes the copied working file; the 1 is passed unchanged to the helper.
            My_Component_V2007.TestComplete.CloseWorkingFile(Resources, 1)
            oReadyState = My_Component_V2007.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            My_Component_V2007.TestComplete.RestoreParamApplication(Me.pioUserParameters)
            ' A last sweep of both the working folder and the template folder closes any file
            ' still open from those locations before the application is quit.
            oReadyState = My_Component_V2007.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Runs only after every close step returned Ok, so the application is never quit while
            ' a close is still reporting a problem.
            My_Component_V2007.TestComplete.QuitAppForHiddenPresentation()
        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_TestComplete_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWindowsApplicationNew
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region


#Region " Fonctions "

    ''' <summary>
    ''' Reports whether any value occurs twice by comparing every pair once (index z always starts
    ''' after y). Example: for {10, 11, 10, 12} the pair y=0, z=2 matches and True is returned at
    ''' once. An empty or one-element array returns False.
    ''' </summary>
    Private Function ElementEqualsinTab(ByVal vTab As Object()) As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "ElementEqualsinTab")

        Try
            Dim y As Integer
            Dim z As Integer

            For y = 0 To vTab.Length - 1
                For z = y + 1 To vTab.Length - 1

                    ' Values are converted with CInt before comparing, so a value that cannot be
                    ' converted to Integer raises an exception, which is wrapped below with this
                    ' helper's error number.
                    If CInt(vTab(y)) = CInt(vTab(z)) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab", "True")
                        Return True
                    End If

                Next
            Next

            TraceHelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab", "False")
            Return False

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ElementEqualsinTab du point : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_ElementEqualsinTab_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "ElementEqualsinTab")
            Throw oWindowsApplicationNew
        End Try
    End Function

    ''' <summary>
    ''' Counts the slide IDs at array indices 1 through Length - 1 whose slide number is 1, 2, 5 or
    ''' 7, and returns True only when that count is exactly 4.
    ''' </summary>
    Private Function CorrectSlides(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal vTab As Object()) As Boolean
        Dim Compteur As Integer = 0
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType().ToString(), "CorrectSlides")

        Try
            For i = 1 To vTab.Length - 1
                ' Each Or operand runs its own FindBySlideID lookup, and all of them are
                ' evaluated, so an ID not found in the presentation throws from the first lookup
                ' and is wrapped with the CorrectSlides error number.
                If oPresentation.Slides.FindBySlideID(vTab.GetValue(i)).SlideNumber = 1 Or oPresentation.Slides.FindBySlideID(vTab.GetValue(i)).SlideNumber = 2 Or oPresentation.Slides.FindBySlideID(vTab.GetValue(i)).SlideNumber = 5 Or oPresentation.Slides.FindBySlideID(vTab.GetValue(i)).SlideNumber = 7 Then
                    Compteur += 1
                End If
            Next

            ' An exact count is required, so both too few matches and too many fail this check.
            If Not Compteur = 4 Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "CorrectSlides", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType().ToString(), "CorrectSlides", "True")
            Return True

        Catch oWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "CorrectSlides")
            Throw
        Catch oException As Exception
            Dim oWindowsApplicationNew As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectSlides du point : " + Me.GetType.ToString, oException)
            oWindowsApplicationNew.ErrorNumber = enuExceptionNumber.AU2x4520_CorrectSlides_Error
            Trace.TraceError("Error : " + oWindowsApplicationNew.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "CorrectSlides")
            Throw oWindowsApplicationNew
        End Try
    End Function

#End Region

End Class
