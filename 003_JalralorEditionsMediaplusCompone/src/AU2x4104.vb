' Runs one PowerPoint exercise through the lifecycle that the base manager calls in order. PreInit
' checks that PowerPoint is installed and has no open dialog, empties the template folder and
' saves the application settings. Init copies the exercise file, opens the copy and saves the
' presentation settings. InitComplete resets the view and saves the file, and PreTest checks that
' the copy is open, active, tagged and has the right slides. Test scores the zoom of the slide
' pane, and TestComplete restores the saved settings and closes the files. The user parameters are
' the state that carries from PreInit to TestComplete.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.IO
Imports POI = Microsoft.Office.Interop.PowerPoint
Imports OC = Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters

''' <summary>
''' Every lifecycle override follows one pattern: it opens a trace, runs its steps and returns the
''' first non-Ok ready state from a helper. A WindowsApplicationException is rethrown unchanged. Any
''' other exception is wrapped in one carrying this class's error number for that phase.
''' </summary>
Friend Class AU2x4104
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    '------------------------------------------------------------------------------
#Region "Enumeration"
    '''<exclude/>    
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One error number per lifecycle phase, set on the wrapping exception so the log shows
        ''' which phase failed; the values run consecutively in call order.
        ''' </summary>
        AU2x4104_PreInit_Error = 2031328
        AU2x4104_Init_Error = 2031329
        AU2x4104_InitComplete_Error = 2031330
        AU2x4104_PreTest_Error = 2031331
        AU2x4104_Test_Error = 2031332
        AU2x4104_TestComplete_Error = 2031333
    End Enum

#End Region

    '------------------------------------------------------------------------------
#Region "Constantes & Variables"

    ''' <summary>
    ''' Holds the settings captured in PreInit and extended in Init; TestComplete passes the same
    ''' object to the restore calls, so it must not be replaced between those phases.
    ''' </summary>
    Private pioUserParameters As UserParameters
    ''' <summary>
    ''' Receives the value returned by the InitComplete common tasks for the active presentation; it
    ''' is set only when a presentation is open.
    ''' </summary>
    Private iStartTag As Integer

#End Region

    '------------------------------------------------------------------------------
#Region "Méthodes d'Interface"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
#End Region

    '------------------------------------------------------------------------------
#Region "Propriétés"

    Protected Property Paths() As Component.Paths
        Get
            ' Casts the base class's path holder to the PowerPoint component type. Its default
            ' member Paths(Resources) gives the folder the exercise copy is placed in, and
            ' FullTemplatePath gives the template folder.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

    '------------------------------------------------------------------------------
#Region "Méthodes Protected"

    '==================================================
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' If PowerPoint is not installed, the phase returns before anything on disk is
            ' changed.
            Dim oRetour = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRetour
            End If

            ' The template folder is emptied before the dialog check, so a non-Ok state from that
            ' check still leaves the folder emptied but no settings saved.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))

            oRetour = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oRetour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRetour
            End If

            ' Component-wide preparation keyed by the application's process name, reached only
            ' once both checks are Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Saved last, so the stored settings reflect the application after the common tasks;
            ' TestComplete restores them from this field.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw           'Ne pas modifier l'exception!
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4104_PreInit_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        ' Control reaches the base implementation only when every step succeeded, and its ready
        ' state becomes the phase result.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    '==================================================
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofiList As FileInfos
        Dim ofoSrcFold, ofoDestFold As FolderInfos
        Dim opoPresentation As POI.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Builds a one-entry copy job. The file named by File_SourceName_1 in the source folder is
        ' copied under the name File_DestinationName_1 into the working folder, where PreTest
        ' later looks for it.
        Try
            '---Instanciation des objets
            ofoSrcFold = New FolderInfos
            '---Chemin source du fichier à chercher
            ofoSrcFold.SourceFolder = Me.Paths.SourceFilePath
            '---Chemin destination du fichier à poser
            ofoSrcFold.DestinationFolder = Me.Paths(Me.Resources)
            '---Chemin des fichiers
            ofiList = New FileInfos(CType(Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            '---Ajouter le chemin du fichier dans la liste
            ofoSrcFold.FileInfosList.Add(ofiList)
            '---Dupliquer le fichier
            FileSystem.FileCopy(ofoSrcFold)

            '---Ouverture du fichier désigné
            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy, not the source, with ReadOnly and Untitled off and WithWindow on.
            ' Edits are therefore saved back to that file, and a window exists for the maximize
            ' step below.
            opoPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ofoSrcFold.DestinationFolder, CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))), _
                                                                                            OC.MsoTriState.msoFalse, OC.MsoTriState.msoFalse, OC.MsoTriState.msoTrue)

            ' The active window is maximized only when a presentation object came back.
            If Not (opoPresentation Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = POI.PpWindowState.ppWindowMaximized
            End If

            ' Called after the copy is open and before FinalTasks, which receives the same user
            ' parameters object.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4104_Init_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' These lines only drop local references, whether Init succeeds or throws; the opened
            ' presentation stays open.
            ofoSrcFold = Nothing
            ofiList = Nothing
            ofoDestFold = Nothing
            opoPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init result is returned only after the copy is open and FinalTasks has run.
        Return MyBase.Init
    End Function

    '==================================================
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim owdWnd As POI.DocumentWindow = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no open presentation, the whole reset is skipped and the base result is still
            ' returned. Otherwise the view is put in normal mode on slide 1, and the first shape
            ' of slide 1 is selected and then unselected. The zoom is set to 100 and FileSave
            ' writes this starting state to the copy. Shapes(1) throws if slide 1 has no shape,
            ' which surfaces as the InitComplete error.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                '---Activation de la fenetre active
                owdWnd = My.Component.ApplicationManager.Application.ActiveWindow
                'Return start tag suggestion value to InitComplete
                iStartTag = My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                '---Assurer la selection de VueDiapositive
                My.Component.InitComplete.ActiveSlide(POI.PpViewType.ppViewNormal, 1, False)
                '---Assurer la selection de la premiere diapositive
                My.Component.ApplicationManager.Application.ActivePresentation.Slides(1).Shapes(1).Select(OC.MsoTriState.msoTrue)
                '---Met la valeur de zoom à 100%
                owdWnd.View.Zoom = 100
                '---Enlever la selection
                My.Component.ApplicationManager.Application.ActiveWindow.Selection.Unselect()
                '---Sauvegarde le fichier
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                         Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4104_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oEx
        Finally
            '---Libérer les objets
            owdWnd = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    '==================================================
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim opoPresentation As POI.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Check is PowerPoint Running
            Dim ore As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The checks stop at the first non-Ok state. They confirm that PowerPoint is running,
            ' obtain the copy whether or not it is already open, then check that it is active,
            ' that its tag is valid and the result of the slide check with 3.
            ore = My.Component.PreTest.CommonTasks(Resources)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ore
            End If

            '---Activer l'application
            My.Component.ApplicationManager.Activate()

            'Get the presentation whether open or close
            ore = My.Component.PreTest.GetPresentation(Resources, opoPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The path is rebuilt from the same folder and File_DestinationName_1 key that Init
            ' used, so PreTest checks exactly the copy Init opened.
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ore
            End If

            'presentation is active or not
            ore = My.Component.PreTest.IsPresentationActive(Resources, opoPresentation)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ore
            End If

            'Is tag ok...
            ore = My.Component.PreTest.TagOk(Resources, opoPresentation)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ore
            End If

            'Slide count
            ore = My.Component.PreTest.SlidesOk(Resources, opoPresentation, 3)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ore
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test " & _
                                                        "de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4104_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            '---Liberer les objets
            opoPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    '==================================================
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iIdx As Integer
        Dim oRetour As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result is created before the Try, so the caller's reference is replaced even when
        ' the phase throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Normal view shows several panes. The loop activates the first pane whose view type
            ' is slide, so the zoom read below belongs to the slide pane. If no pane matches, the
            ' pane already active is read.
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = POI.PpViewType.ppViewNormal

            For iIdx = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                If My.Component.ApplicationManager.Application.ActiveWindow.Panes(iIdx).ViewType = POI.PpViewType.ppViewSlide Then
                    My.Component.ApplicationManager.Application.ActiveWindow.Panes(iIdx).Activate()
                    Exit For
                End If
            Next

            '---Vérifier le zoom dans le volet
            If My.Component.ApplicationManager.Application.ActiveWindow.View.Zoom <> CInt(CType(Resources, ResourceManager).GetStringValue("Var_ZoomPane")) Then
                ' The zoom is compared with Var_ZoomPane converted by CInt, and a non-numeric
                ' resource throws and becomes the Test error. For example, if the zoom is still at
                ' the 100 set by InitComplete and the resource holds 75, the score is 0 with
                ' Html_Response_A; a slide pane set to 75 scores 100.
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                ' A wrong answer still returns Ok. Only the score and the message mark it as
                ' failed.
                oRetour = New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Return oRetour

            Else
                ' Success falls through the Try to the common Ok return at the end.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4104_Test_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oEx
        End Try

        ' Both branches end in Ok, so Test fails as a phase only when an exception is thrown.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        oRetour = New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Return oRetour

    End Function

    '==================================================
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Check is PowerPoint Running
            Dim ore As Client.Plugin.Base.AssignedUnit.ReadyState
            ' On a state other than Ok, nothing is restored. Only for None are the files left in
            ' the working and template folders closed before the state is returned.
            ore = My.Component.TestComplete.CommonTasks(Resources)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ore.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oreDestroy As Client.Plugin.Base.AssignedUnit.ReadyState

                    'PowerPoint is running but some files might not be closed
                    oreDestroy = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Me.Resources), Resources)
                    ' If closing the leftover files also fails, its state is returned instead of
                    ' the one from CommonTasks.
                    If oreDestroy.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oreDestroy
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                'WIthout closing the Presentation, return whatever may be the value stored in CommonTasks
                Return ore
            End If

            ' Presentation settings are restored while the working file is still open, before
            ' CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Its return value is not checked; only CloseOtherFiles decides whether the phase goes
            ' on.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ore = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ore
            End If

            ' Reached only after CloseOtherFiles is Ok. Otherwise the application settings
            ' saved in PreInit are left unrestored.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' With settings restored, files still open in the working or template folder are
            ' closed; a non-Ok state returns before the application is quit.
            ore = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Me.Resources), Resources)
            If ore.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ore
            End If

            ' Runs only when every close step returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete " & _
                                                        "de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4104_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Returning the base result marks the end of the lifecycle for this exercise.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
