' Runs one PowerPoint exercise through the plug-in framework's lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, in that order. PreInit checks the environment,
' empties the template folder and saves the user's application settings into pioUserParameters.
' Init copies the source file into the working folder and opens it, and InitComplete tags and lays
' out slide 4. PreTest validates that presentation, Test scores the picture on slide 4, and
' TestComplete restores the saved settings and closes the files. pioUserParameters is written only
' by PreInit and read by Init and TestComplete, so PreInit must run before them. Every phase
' rethrows a WindowsApplicationException unchanged and wraps any other exception in one that
' carries that phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports PIO = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools


''' <summary>
''' Each override returns a ReadyState. A check that does not report Ok is handed straight back to
''' the caller, so the rest of that phase and the base implementation are skipped.
''' </summary>
Friend Class AU2x4321
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers set on wrapped exceptions. There is one consecutive value per lifecycle phase,
    ''' so a logged ErrorNumber shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber


        AU2x1321_PreInit_Error = 2031693
        AU2x1321_Init_Error = 2031694
        AU2x1321_InitComplete_Error = 2031695
        AU2x1321_PreTest_Error = 2031696
        AU2x1321_Test_Error = 2031697
        AU2x1321_TestComplete_Error = 2031698

    End Enum

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication. Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete restores both sets of settings from it. If PreInit returns
    ''' early, it is never assigned and later phases receive Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters

#Region "Property"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows replaces the base member so that this class sees the PowerPoint component's Paths
    ''' type, and get and set pass straight through to pioPaths. Callers index the result with
    ''' Resources to get the working folder, and call FullTemplatePath for the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Phases du cycle de vie"

    ''' <summary>
    ''' Checks run in a fixed order: installation check, template-folder purge, dialog-box check,
    ''' environment clean-up, then saving the application settings. MyBase.PreInit is reached only
    ''' when every step completes.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification que l'application est belle et bien installée
            Dim enuReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok result returns before the template folder is emptied, so nothing on disk is
            ' touched when the application check fails.
            enuReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not enuReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            'Purge du dossier Template
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' This check comes after the purge. A non-Ok result here leaves the template folder
            ' already emptied but pioUserParameters still unset.
            Dim enuReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not enuReadyState2.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState2
            End If

            'rend propre l'environnement (Fermeture de fichiers ...)
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des paramètres utilisateurs (Application)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' The original exception is kept as the inner exception. The error is logged through
            ' Trace.TraceError before the closing trace and the throw.
            Dim objNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objNew.ErrorNumber = enuExceptionNumber.AU2x1321_PreInit_Error
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNew

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Once every local step has passed, the phase result is whatever the base implementation
        ' returns.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens that copy in PowerPoint and
    ''' maximises its window. It then records the presentation settings and runs the shared final
    ''' tasks with the same saved parameters.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objFileCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objFolderCopy As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            ' The destination is Paths indexed by Resources. PreTest and TestComplete rebuild the
            ' same folder, so all three must keep using this form.
            objFolderCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            objFolderCopy.SourceFolder = Me.Paths.SourceFilePath
            objFolderCopy.DestinationFolder = Me.Paths(Me.Resources)

            ' One source-to-destination pair is copied. The copied name comes from the
            ' File_DestinationName_1 key, which also builds the open path below and the path
            ' checked in PreTest, so these uses must stay in step.
            objFileCopy = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            objFolderCopy.FileInfosList.Add(objFileCopy)

            Base.Component.FileSystem.FileCopy(objFolderCopy)

            'active la fenetre de l'appli 
            My.Component.ApplicationManager.Application.Activate()

            ' Per the PowerPoint interop signature, the arguments after the path are ReadOnly
            ' false, Untitled false and WithWindow true. The copy therefore opens editable, under
            ' its own file name and with a window, which the ActiveWindow call below needs.
            ' GetFullPath turns the combined folder and file name into an absolute path.
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Dimension de la fenetre
            If Not objPresentation Is Nothing Then
                ' Maximises whichever window is active, expected to be the one just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres utilisateur (Presentation)
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)

            ' taches communes
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)

        Catch ex As WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim objNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objNew.ErrorNumber = enuExceptionNumber.AU2x1321_Init_Error
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNew

        Finally

            ' Runs on every exit, including a throw. Only the references are dropped, so the
            ' opened presentation stays open in PowerPoint.
            objFolderCopy = Nothing
            objFileCopy = Nothing
            objTemp = Nothing
            objPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on the active presentation, expected to be the copy Init opened. If no presentation is
    ''' open, all the work is skipped and only the base result is returned.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' When a presentation exists, it gets the shared tasks, then shape tagging and the
            ' slide view both aimed at slide 4. The ribbon command FileSave then writes the result
            ' to the working file.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Mise en page des diapos
                Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(objPresentation)
                ' Slide index 4 is repeated in TagShapes, ActiveSlide, SlidesOk in PreTest and
                ' both the shape check and the Shapes lookup in Test. Moving the exercise to
                ' another slide means changing every one of them.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

                'enregistrement 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim objNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objNew.ErrorNumber = enuExceptionNumber.AU2x1321_InitComplete_Error
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNew

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' A chain of checks, each of which returns its own state as soon as it is not Ok. Only when
    ''' all five pass does the phase return the base result.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'nettoyage environnement
            Dim objReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'l'utilisateur est actif sur l'application windows
            My.Component.ApplicationManager.Activate()

            'on recupère la presentation 
            objReadyState = My.Component.PreTest.GetPresentation(Me.Resources, objPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' objPresentation goes in as Nothing. The checks that follow receive whatever
            ' GetPresentation leaves in it, looked up by the same full path that Init opened.
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Presentation nommée est ouverte
            objReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, objPresentation)
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Controle de la version du tag 
            objReadyState = My.Component.PreTest.TagOk(Me.Resources, objPresentation)
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Contrôles sur les slides
            objReadyState = My.Component.PreTest.SlidesOk(Me.Resources, objPresentation, 4)
            ' The slide checks use the same index 4 as the other phases.
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim objNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objNew.ErrorNumber = enuExceptionNumber.AU2x1321_PreTest_Error
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNew

        Finally

            objPresentation = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Replaces any incoming result with a new one. A ReadyState of Ok only means the test ran;
    ''' pass or fail is carried by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Dim objTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag
        Dim enuShapeState As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag.ShapeState

        ' This line is taken before the Try, so an exception raised here is neither wrapped with
        ' the Test error number nor followed by a closing trace.
        objPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Examines slide 4 for the shape named by the Var_TagPicture resource. The returned
            ' ShapeState drives the branches in order: LessShape first, then ShapeLevel, then the
            ' crop of the shape at ShapeIndex.
            enuShapeState = objTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 4, Resources.GetStringValue("Var_TagPicture"), True)

            If enuShapeState.LessShape Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf enuShapeState.ShapeLevel > 0 Then

                ' Reached only when the expected shape was found but ShapeLevel is above zero. The
                ' crop is never examined in that case.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf objPresentation.Slides(4).Shapes.Item(enuShapeState.ShapeIndex).PictureFormat.CropTop = 0 Then

                ' CropTop is the amount trimmed from the picture's top edge. For example, with
                ' ShapeIndex 3, Shapes.Item(3) with CropTop 0 lands here and scores 0, while
                ' CropTop 12.5 falls through to the Else and scores 100.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                ' Unlike the failing branches, this one does not return inside the Try. It
                ' continues past the Finally to the trace labelled "Ok".
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim objNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objNew.ErrorNumber = enuExceptionNumber.AU2x1321_Test_Error
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objNew

        Finally

            ' Clears the locals whether the method returns from a branch, finishes normally or
            ' throws.
            objPresentation = Nothing
            objTag = Nothing
            enuShapeState = Nothing

        End Try

        ' Only the passing path traces "Ok". Each failing branch instead traces the resource key
        ' of the message it chose.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the work of the earlier phases: it restores the presentation settings, closes the
    ''' working file and any other presentations, then restores the application settings. It then
    ''' sweeps the working and template folders and finally may quit PowerPoint. The presentation
    ''' settings are restored before the working file is closed, and the application settings only
    ''' after the other files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Nettoyage 
            Dim objReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers the sweep of the working folders. If that sweep
                ' also fails, its state is returned instead of the original one. Any other
                ' non-Ok state returns without closing anything.
                If objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Same working-folder and template-folder pair as the sweep further down.
                    Dim objReadyState2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not objReadyState2.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Even after a successful sweep, the phase ends with the original non-Ok state.
                ' None of the restores below run in that case, so the saved user settings are not
                ' restored.
                Return objReadyState
            End If

            'Restauration des paramètres utilisateurs (Presentation)
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Fermeture toujours des fichiers créer par l'AU
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture de toutes les autres présentations
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The working file is always closed just before this. A failure to close the other
            ' presentations returns before the application settings are restored or the folders
            ' are swept.
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restauration des paramètres utilisateurs (application)
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            'Fermeture de tout fichier qui se situerait dans les répertoires jalralor
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.FullTemplatePath(Resources), Me.Resources)
            ' QuitAppForHiddenPresentation is reached only when this sweep and every earlier step
            ' report Ok.
            If Not objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'S'il reste un et un seul fichier Office en cours d'utilisation et visible, c'est que l'utilisateur travaille dessus ; il faut donc fermer l'application
            'S'il y a plus d'un fichier ouvert c'est la mouise car je dois expliquer à l'utilisateur qu'il faut qu'il les ferme donc au final j'vais pas le faire à sa place !
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim objNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objNew.ErrorNumber = enuExceptionNumber.AU2x1321_TestComplete_Error
            Trace.TraceError("Error : " & objNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNew

        End Try

        ' On success, the phase result comes from the base TestComplete.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class
