' Scores one PowerPoint exercise by checking the shapes on slide 7 of the working presentation.
' The shapes are checked against a single sound action button whose mouse-over plays the copied
' sound file and triggers no action. The class overrides the lifecycle methods of its base
' assigned-unit manager. PreInit checks the environment and saves user settings into
' pioUserParameters, which Init, InitComplete-related helpers and TestComplete reuse, so PreInit
' has to run first. Init copies the exercise files and opens the presentation, PreTest validates
' it, Test grades it, and TestComplete restores settings and closes files. In each phase a
' WindowsApplicationException is rethrown unchanged and any other exception is wrapped with that
' phase's error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component

''' <summary>
''' One exercise's handler: each overridden phase does its own work and, on success, ends by
''' returning the base class result for that phase.
''' </summary>
Friend Class AU2x4513
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Class variables declarations "

    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit; Init passes them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete hands them back to the restore calls,
    ''' so they stay Nothing if PreInit did not reach its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' One code per method; a value is put into ErrorNumber only when a
    ''' non-WindowsApplicationException is wrapped, so an inner WindowsApplicationException keeps
    ''' the number it already had.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4513_PreInit_Error = 2031923
        AU2x4513_Init_Error = 2031924
        AU2x4513_InitComplete_Error = 2031925
        AU2x4513_PreTest_Error = 2031926
        AU2x4513_Test_Error = 2031927
        AU2x4513_TestComplete_Error = 2031928
        AU2x4513_CountActionButton_Error = 2031929
    End Enum

#End Region

#Region " Component informations "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Shadows hides the base member of the same name instead of overriding it, so code holding a
    ''' base-typed reference does not reach this property; inside this class it reads and writes
    ''' pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs its checks in a fixed order: the required application must be installed, the working
    ''' folder is emptied, then open dialog boxes must be closed before the common tasks and
    ''' settings capture run.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace once, including the early returns and both catch
        ' branches, so start and end traces stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Contrôle avant exécution de la version Office des applications requises
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' A non-Ok state is handed back as-is and MyBase.PreInit is not called, so the caller
            ' sees the reason the check failed.
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'L'application essentielle pour réaliser cette affectation n'est pas installée
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            'Nettoyage du répertoire de l'utilisateur avant exécution de l'affectation
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Checked after the folder has been emptied, so a failure here still leaves an empty
            ' working folder behind.
            ioReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'L'utilisateur n'a pas fermé les différentes boites de dialogues ouvertes => Quitter MEDIAPLUS
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            'Actions communes au PreInit
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources)

            'Enregistrement des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number of an exception already
            ' raised by the helpers.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped so callers only deal with
            ' WindowsApplicationException, with the original kept as the inner exception.
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_PreInit_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok and the settings were saved.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies two resource-named files from the source folder into the working folder, opens the
    ''' first in PowerPoint, then records presentation settings and runs the common final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioFolders As Client.Plugin.Base.Component.FolderInfos
        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        ' Declared and cleared in Finally but never assigned.
        Dim ioFilesList As Client.Plugin.Base.Component.FolderInfos
        Dim ioPresentationObj As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Source and destination folders plus the list of file name pairs are collected in one
            ' FolderInfos so FileCopy can copy them in one call.
            ioFolders = New Client.Plugin.Base.Component.FolderInfos
            ioFolders.SourceFolder = Me.Paths.SourceFilePath
            ioFolders.DestinationFolder = Me.Paths.FullTemplatePath(Resources)

            ' Pair 1 is the presentation that is opened below and checked in later phases.
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ioFolders.FileInfosList.Add(ioFileInfos)

            ' Pair 2 is copied next to the presentation; Test compares the mouse-over sound name
            ' against File_DestinationName_2, so both must name the same file.
            ioFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_2"), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))
            ioFolders.FileInfosList.Add(ioFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolders)

            My.Component.ApplicationManager.Application.Activate()

            ' The path is built from the same folder and File_DestinationName_1 that PreTest uses
            ' to find the presentation again. The last three arguments are the ReadOnly, Untitled
            ' and WithWindow tri-states of Presentations.Open. With 0 as false and -1 as true, the
            ' file opens editable, keeps its title and has a window.
            ioPresentationObj = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolders.DestinationFolder, CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))), 0, 0, -1)

            ' Maximizing goes through ActiveWindow, so it relies on the just-opened presentation
            ' being the active window.
            If Not ioPresentationObj Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            'Enregistrement des réglages de la présentations
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Actions communes à l'init
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_Init_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exp
        Finally
            ioFolders = Nothing
            ioFileInfos = Nothing
            ioFilesList = Nothing
            ioPresentationObj = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' When no presentation is open, nothing is done and the base result is returned without an
    ''' error.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Shows slide 7 in normal view, the same slide index that PreTest checks and that
                ' Test grades.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 7, True)

                ' Saves through the ribbon command rather than the object model, acting on
                ' whichever presentation is active at that moment.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_InitComplete_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Exp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Each check must return Ok before the next one runs, and the first non-Ok state is returned
    ''' without calling MyBase.PreTest. The chain runs from common tasks to locating the
    ''' presentation, then to it being active, its tags and its slides.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Starts as Nothing and is only set through GetPresentation, so the later checks work on
        ' whatever object that call leaves in it.
        Dim ioPresentationObj As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Actions communes au PreTest
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Brings the application forward before the presentation is looked up and its active
            ' state checked.
            My.Component.ApplicationManager.Activate()

            'Obtenir la présentation ouverte
            ioReadyState = My.Component.PreTest.GetPresentation(Resources, ioPresentationObj, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullTemplatePath(Resources), CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Contrôler que la présentation à traiter est active
            ioReadyState = My.Component.PreTest.IsPresentationActive(Resources, ioPresentationObj)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Contrôler que les motclés indispensables sont présents dans le [GEN_TAGS]
            ioReadyState = My.Component.PreTest.TagOk(Resources, ioPresentationObj)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Controler que les diapositives indispensables existent dans la PJ et s'appellent [PAGE_CODE]
            ioReadyState = My.Component.PreTest.SlidesOk(Resources, ioPresentationObj, 7)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_PreTest_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Exp

        Finally
            ioPresentationObj = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Every grading outcome returns an Ok state. Pass or fail is carried only by result.Score (0
    ''' or 100) and result.Message, the resource key of the first failed rule.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioPresentationObj As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim iCount As Integer = 0
        Dim ioShpObj As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Initialiser une instance de Result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' The active presentation is graded, so this relies on PreTest having confirmed that the
        ' working presentation is the active one.
        ioPresentationObj = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Returns how many shapes on slide 7 fall in the counted range and, through ioShpObj,
            ' the last one found.
            iCount = CountActionButton(ioPresentationObj, ioShpObj)

            If iCount = 0 Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iCount > 1 Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ioShpObj.AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeActionButtonSound Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ioShpObj.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseClick).SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone _
                            AndAlso ioShpObj.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ioShpObj.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Type <> Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundFile Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ioShpObj.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).SoundEffect.Name <> CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2") Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf ioShpObj.ActionSettings(Microsoft.Office.Interop.PowerPoint.PpMouseActivation.ppMouseOver).Action <> Microsoft.Office.Interop.PowerPoint.PpActionType.ppActionNone Then
                result.Score = 0
                result.Message = CType(Me.Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only a single sound button passes. Its mouse-over must play the expected sound
                ' file with no action, and a click sound is allowed only in that case. This falls
                ' through to the Ok return after the Try.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_Test_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Exp

        Finally
            ioPresentationObj = Nothing
            ioShpObj = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores settings and closes files in a fixed order. Presentation settings are restored
    ''' before the working file closes, and application settings are restored only after forgotten
    ''' files have been closed.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Actions communes au TestComplete
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On a None state, all files in the working folder are closed before
                ' returning. If that closing fails too, its state is returned instead of the
                ' original one.
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les fichiers (On force la levée de l'annuler possible)
                    Dim ioCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullTemplatePath(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If ioCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Restaurer les paramètres de la présentations
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Actions communes au TestComplete - CloseWorkingFile
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichiers oubliés par l'utilisateur
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Restaurer les paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture de tous les fichiers (On force la levée de l'annuler possible)
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.FullTemplatePath(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Quiter l'application si Powerpoint n'était pas ouvert suite au TestComplete
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_TestComplete_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every ready state above was Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Scans every shape on slide 7 and counts those with AutoShapeType from 125 to 136 inclusive.
    ''' oShape is overwritten on each match, so it ends as the last matching shape and is left
    ''' unchanged when nothing matches.
    ''' </summary>
    Private Function CountActionButton(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef oShape As Microsoft.Office.Interop.PowerPoint.Shape) As Integer

        Dim iIdx As Integer
        Dim iCount As Integer = 0

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CountActionButton")

        Try

            ' Shape indexes are 1-based in the interop collections, so the loop runs from 1 to
            ' Count and does nothing on an empty slide.
            For iIdx = 1 To oPresentation.Slides(7).Shapes.Count
                ' Plain And evaluates both comparisons for every shape, each one re-reading the
                ' collection through Slides(7).
                If oPresentation.Slides(7).Shapes(iIdx).AutoShapeType >= 125 And oPresentation.Slides(7).Shapes(iIdx).AutoShapeType <= 136 Then
                    oShape = oPresentation.Slides(7).Shapes(iIdx)
                    iCount = iCount + 1
                End If
            Next

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountActionButton", "iCount")
            Return iCount

        Catch Ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountActionButton")
            Throw

        Catch ex As Exception
            ' An error here, such as a presentation with fewer than seven slides, is wrapped with
            ' this method's number. Test's first catch then rethrows it unchanged.
            Dim Exp As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountActionButton du point : " & Me.GetType.ToString, ex)
            Exp.ErrorNumber = enuExceptionNumber.AU2x4513_CountActionButton_Error
            Trace.TraceError("Error : " & Exp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CountActionButton")
            Throw Exp
        End Try

    End Function

#End Region

End Class
