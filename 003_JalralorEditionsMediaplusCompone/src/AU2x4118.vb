' Runs one graded PowerPoint exercise through the plugin's staged lifecycle, called in order
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit runs readiness checks,
' empties the template folder and saves the application settings. Init copies the exercise file
' into the working folder and opens it, and InitComplete sets up the starting slide and saves.
' PreTest validates the open presentation, Test scores its slide size, and TestComplete restores
' the saved settings and closes files. The pioUserParameters field carries settings from PreInit
' through Init to TestComplete. Each stage pairs DebutTrace with FinTrace on every exit and wraps
' unexpected exceptions with a stage-specific error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.Drawing.Printing
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp
Friend Class AU2x4118
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Attributes "
    ' *************************** A d d   Y o u r   A t t r i b u t e s   H e r e  *******************************
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Properties "
    ' *************************** A d d   Y o u r   P r o p e r t i e s   H e r e  *******************************

    Public Overrides ReadOnly Property Guid() As Guid
        'Confidentiel
        Get

        End Get
    End Property
    'Property déclarée "protected"
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Methodes "
    ' *************************** A d d   Y o u r   M e t h o d e s   H e r e  *******************************

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'Exemples


            Dim pioReadyState As AssignedUnit.ReadyState

            ' Each check either lets the stage continue or stops it. The first non-Ok state is
            ' returned at once and the later steps are skipped. FinTrace is called before every
            ' early Return because those exits skip the FinTrace at the end of the method.
            pioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pioReadyState
            End If


            ' Clears the template folder before the dialog and printer checks run, so it is
            ' emptied even when a later check stops the stage.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            pioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pioReadyState
            End If

            ' The application process name read from Resources is passed together with Resources
            ' itself.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            pioReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pioReadyState
            End If


            ' Kept in the field so that TestComplete can restore the same values after the
            ' exercise.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)


        Catch exap As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Tags the wrapped error with this stage's number from enuExceptionNumber.
            exc.ErrorNumber = enuExceptionNumber.AU2x4118_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString(), "PreInit")
            Throw exc
        End Try
        FinTrace(Me.GetType.ToString(), "PreInit")
        ' Once every check passes, the base class's PreInit result decides the final state.
        Return MyBase.preInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFilesInfos As FileInfos
        Dim pioFoldersInfos As FolderInfos
        Dim pioSubFoldersInfos As FolderInfos

        Dim pioPptPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString(), "Init")

        Try

            'Copie des fichiers sur le poste de l utilsiateur
            pioFoldersInfos = New FolderInfos
            pioFoldersInfos.SourceFolder = Paths.SourceFilePath
            pioFoldersInfos.DestinationFolder = Paths(Resources)

            pioFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFoldersInfos.FileInfosList.Add(pioFilesInfos)

            FileSystem.FileCopy(pioFoldersInfos)


            'Ouverture de PowerPoint Point
            My.Component.ApplicationManager.Application.Activate()

            ' Opens the copy from the working folder. The arguments False, False, True open it
            ' read-write, as a titled file, with a window. GetFullPath normalizes the combined
            ' folder and file name.
            pioPptPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFoldersInfos.DestinationFolder, _
                Resources.GetStringValue("File_DestinationName_1"))), False, False, True)


            'Maximisation de la fênêtre PowerPoint
            If Not (pioPptPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde du paramétrage initial pour ne pas faire de pollution
            My.Component.Init.SaveParamPresentation(pioUserParameters)



            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ap As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                                          Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x4118_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString(), "Init")
            Throw exc
        Finally
            ' Drops the local references, including the COM presentation, whether the stage
            ' succeeded or threw.
            pioFoldersInfos = Nothing
            pioFilesInfos = Nothing
            pioSubFoldersInfos = Nothing
            pioPptPresentation = Nothing
        End Try
        FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Manage Te Focus in the learner application
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim ppPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
                ppPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                'Initialisation de la présentation avec le focus
                My.Component.InitComplete.CommonTasks(ppPresentation)

                'Modification de la Slide avec le focus
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                ' Sets the starting slide size to the plain on-screen type. Test only gives full
                ' marks for the 16:9 on-screen size, so the learner has to change this setting.
                My.Component.ApplicationManager.Application.ActivePresentation.PageSetup.SlideSize = Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeOnScreen

                ' Saves through the ribbon's FileSave command so that the prepared starting state
                ' is written to disk.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If


        Catch apex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x4118_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw exc
        End Try

        FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioPptPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            'Exemple
            Dim pioReadyState As AssignedUnit.ReadyState

            ' The checks run in a fixed order and stop at the first non-Ok state. The presentation
            ' variable passed to GetPresentation is then given to the remaining checks.
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If


            ' Brings the application forward before the open presentation is looked up.
            My.Component.ApplicationManager.Activate()

            ' Looks for the same file that Init opened: the working folder joined with
            ' File_DestinationName_1.
            pioReadyState = My.Component.PreTest.GetPresentation(Resources, pioPptPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), _
            Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsPresentationActive(Resources, pioPptPresentation)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.TagOk(Resources, pioPptPresentation)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.SlidesOk(Resources, pioPptPresentation, 5)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

        Catch ca As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x4118_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString(), "PreTest")
            Throw exc
        Finally
            pioPptPresentation = Nothing
        End Try
        FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Fills result with a score and an HTML message. Both a pass and a fail return ReadyState Ok,
    ''' because a wrong answer is a grade and not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioPptPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        DebutTrace(Me.GetType.ToString(), "Test")

        ' The result is replaced on entry, so the caller's earlier object is never reused.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Grades whichever presentation is active at this moment.
        pioPptPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' The custom size is checked first so that it gets message B. Without this order it
            ' would also match the not-16:9 branch and get message A instead.
            If pioPptPresentation.PageSetup.SlideSize = Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeCustom Then

                result.Score = 0
                ' Resources is cast to the V1 ResourceManager to read the response text by key.
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf pioPptPresentation.PageSetup.SlideSize <> Microsoft.Office.Interop.PowerPoint.PpSlideSizeType.ppSlideSizeOnScreen16x9 Then

                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Score
            result.Score = 100
            ' Informatio (Html)
            result.Message = Resources.HtmlWellDone

        Catch apex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x4118_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString(), "Test")
            Throw exc
        Finally
            ' Runs on the early grading returns as well, so the COM reference is always released.
            pioPptPresentation = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim pioReadyState As AssignedUnit.ReadyState

            ' CommonTasks decides whether cleanup can go ahead normally. Its non-Ok states are
            ' handled by the block below.
            pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A ShowDialogAndWaitForManualAction from CommonTasks is returned as is, with no
                ' cleanup. Any other non-Ok state first closes the files in both folders. If that
                ' close fails, its state is returned in place of the original one.
                If pioReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    Dim pioReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If pioReadyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return pioReadyStateClose
                    End If

                End If
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If


            ' The saved presentation settings are restored while the working file is still open,
            ' before it is closed on the next line.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)


            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            ' Any remaining open files are closed next. A non-Ok state here stops the stage before
            ' the application settings are restored.
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If


            ' The application-level settings saved in PreInit are restored only after the other
            ' files are closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Sweeps both the working folder and the template folder. This is the same call that
            ' the failure branch above uses.
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If


            ' Reached only when every close step returned Ok, so the application is not quit while
            ' a close is still pending.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch caf As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU2x4118_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw exc
        End Try

        FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Enums "

    ''' <summary>
    ''' One error number for each lifecycle stage, set on wrapped exceptions so that a logged
    ''' failure shows which stage failed. The values are consecutive, one per stage in call order.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4118_PreInit_Error = 2031425
        AU2x4118_Init_Error = 2031426
        AU2x4118_InitComplete_Error = 2031427
        AU2x4118_PreTest_Error = 2031428
        AU2x4118_Test_Error = 2031429
        AU2x4118_TestComplete_Error = 2031430
    End Enum
#End Region

End Class
