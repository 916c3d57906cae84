' Runs one PowerPoint exercise through the assigned-unit phases: it prepares the application and a
' working copy of a presentation, grades what the user did, then restores settings and cleans up.
' The phases depend on each other's effects. Init opens the copied file, and PreTest looks for it
' at the same path. Test reads the active presentation, and TestComplete closes the files and
' deletes the chart template that Test looks for. Inside a phase, helper checks run in a fixed
' order and the first non-Ok ReadyState is returned. WindowsApplicationException is rethrown
' unchanged, and any other exception is wrapped with a phase-specific error number.
#Region " Imports "

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

#End Region

''' <summary>
''' Overrides the base manager's phase methods. State that must survive from one phase to the next
''' lives in pioUserParameters and in the paths object behind Paths.
''' </summary>
Friend Class AU2x4406
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Properties "

    ''' <summary>
    ''' Filled by SaveParamApplication at the end of PreInit and then passed to Init and
    ''' TestComplete for saving and restoring. It is not assigned by PreInit when that phase returns
    ''' early or throws before that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gives access to the folders used here: SourceFilePath, the working folder read as
    ''' Paths(Resources), FullTemplatePath and TemplatePath.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Checks the environment before the exercise starts. The template folder is emptied only after
    ''' the application is known to be installed, and settings are saved only once the dialog-box
    ''' check also passes.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ReadyState As AssignedUnit.ReadyState
            ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok ends the phase early, and the base PreInit is then not
            ' called.
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            'Vide le répertoire de Templates 
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' A non-Ok state here returns with the template folder already emptied but with no
            ' settings saved.
            ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Captured only when both checks passed. TestComplete restores from this same object.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch appEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Unexpected failures reach the caller as a WindowsApplicationException carrying the
            ' PreInit error number, with the original as its inner exception. They are also logged
            ' as errors.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4406_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checks returned Ok and nothing threw.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens it in PowerPoint and records the
    ''' presentation settings. The destination path built here is the same one PreTest later uses to
    ''' find the presentation.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfosList As FileInfos
        Dim oFolderInfosList As FolderInfos
        Dim oSingleFileInfosList As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Création d'un tableau avec les fichiers / répertoires à copier
            oFolderInfosList = New FolderInfos
            oFolderInfosList.SourceFolder = Paths.SourceFilePath
            ' The copied file takes the File_DestinationName_1 name, which both Open below and
            ' PreTest rely on to find it.
            oFolderInfosList.DestinationFolder = Paths(Resources)

            ' This single name pair is the only file copied. Copying another file means adding
            ' another FileInfos to FileInfosList.
            oFileInfosList = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfosList.FileInfosList.Add(oFileInfosList)

            FileSystem.FileCopy(oFolderInfosList)

            ApplicationManager.Application.Activate()

            ' Open is called with ReadOnly false, Untitled false and WithWindow true, so the user
            ' edits the copied file itself in a visible window. GetFullPath normalises the
            ' combined folder and file name.
            oPresentation = ApplicationManager.Application.Presentations.Open _
                (Path.GetFullPath(Path.Combine(oFolderInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), _
                 Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximizes whichever window is active after Open. This is skipped when Open returned
            ' Nothing.
            If Not oPresentation Is Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Presentation settings are saved only after the file is open, into the object filled
            ' in PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch appEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4406_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Only local references are cleared here. The presentation stays open for the user.
            oFolderInfosList = Nothing
            oFileInfosList = Nothing
            oSingleFileInfosList = Nothing
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Prepares the open presentation: shared setup, then ActiveSlide with normal view and 4, then
    ''' TagShapes with 4, then a save. When no presentation is open, all of this is skipped and the
    ''' base result is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

                My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 4, False)

                ' Runs the FileSave command so the tagged state is written to the working file
                ' before the user starts.
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If
        Catch appEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4406_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Confirms the exercise can be graded, in an order where each step needs the previous one.
    ''' GetPresentation fills oPresentation ByRef from the working-file path used in Init. The
    ''' active, tag and slide checks then inspect that object, and the first non-Ok state is
    ''' returned unchanged.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The slide check receives 5 here, whereas InitComplete and Test pass 4 to their
            ' helpers.
            ReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch appEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4406_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the user's work through result. Every return path gives Ok, so the outcome is carried
    ''' only by Score and Message unless an exception escapes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As Tag = New Tag
        Dim Com As Tools.Common = New Tools.Common
        Dim iGraphsCount As Collections.Generic.List(Of Tools.Common.GraphResult)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Assigned before the Try, so the caller's result is a new object even when grading
        ' throws.
        result = New AssignedUnit.Result
        ' Grading reads the active presentation, not the one located in PreTest, so the working
        ' file must still be the active one.
        oPresentation = ApplicationManager.Application.ActivePresentation
        Try
            'Compte le nombre d'objets
            iGraphsCount = Com.GetGraphCount(oPresentation, -1)

            'Vérifie le nombre d'objet
            If (iGraphsCount.Count <> 1) Then
                ' Reached when the graph count is anything but exactly one. For example, two
                ' charts give Count = 2 and a score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Every grading outcome returns Ok. A failed exercise is expressed by Score and
                ' Message, not by the state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie la présence du tag
            If (Not oTag.CheckPresentationShape(oPresentation, 4, Resources.GetStringValue("Var_TagName"), True).ShapeFound) Then
                ' Second check: CheckPresentationShape, called with 4, the Var_TagName tag and
                ' True, must report ShapeFound. Both failures so far give the same response A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie l'existance du modèle de graph
            If (Not File.Exists(Paths.TemplatePath & "\Charts\JALRALOR.crtx")) Then
                ' Third check: the Office chart template JALRALOR.crtx must exist under the Charts
                ' subfolder of TemplatePath. Its absence gives the distinct response B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when all three checks pass. There is no partial score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appEx As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4406_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            oPresentation = Nothing
            Com = Nothing
            oTag = Nothing
            iGraphsCount = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the user's environment and closes the exercise files. Settings are restored in the
    ''' reverse of the order they were saved: presentation settings before the working file closes,
    ''' and application settings after the other files close.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ReadyState As AssignedUnit.ReadyState

            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' On None, files in the working and template folders are closed first. If that
                ' succeeds, the original None state is still returned. Other non-Ok states
                ' return without closing anything.
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyStateClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (ReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' No state is checked for this close, so a failure here surfaces only as an exception.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' A non-Ok state here returns before the application settings are restored.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A non-Ok state here returns before the chart template is deleted and before the
            ' application may be quit.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If (ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'on supprime le graphique après avoir fermé tout les fichiers
            DeleteGraphModel()

            'Quitte l'application si c'est une présentation "hidden" qui est utilisée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch appEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4406_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " DeleteGraphModel "

    ''' <summary>
    ''' Removes the JALRALOR.crtx chart template, otherwise a later Test would still find it and
    ''' score it. Any exception, such as a locked file, is swallowed, so TestComplete carries on
    ''' even if the file remains.
    ''' </summary>
    Private Sub DeleteGraphModel()
        Try
            'Supprime le model de graph si présent
            If (File.Exists(Paths.TemplatePath & "\Charts\JALRALOR.crtx")) Then
                File.Delete(Paths.TemplatePath & "\Charts\JALRALOR.crtx")
            End If
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase. They are consecutive in phase order
    ''' from PreInit to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4406_PreInit_Error = 2031745
        AU2x4406_Init_Error = 2031746
        AU2x4406_InitComplete_Error = 2031747
        AU2x4406_PreTest_Error = 2031748
        AU2x4406_Test_Error = 2031749
        AU2x4406_TestComplete_Error = 2031750
    End Enum

#End Region

End Class
