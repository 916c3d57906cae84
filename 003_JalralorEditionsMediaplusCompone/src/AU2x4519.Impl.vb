' Runs a PowerPoint exercise through the base manager's lifecycle. PreInit checks that PowerPoint
' is installed, empties the template folder, checks that no dialog is open and saves the user's
' application settings. Init copies the exercise file, then opens and maximizes it. InitComplete
' saves it in normal view, PreTest checks the open presentation, Test grades its slide-show
' settings, and TestComplete restores the settings and closes the files. The pioUserParameters
' captured in PreInit is the state that Init and TestComplete share, so PreInit has to run first.
' Every phase traces its entry and exit, returns a non-Ok ReadyState early when a helper check
' fails, rethrows a WindowsApplicationException as it is and wraps any other exception with the
' phase's own error number.
Option Strict On
Option Explicit On
Option Infer Off

Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core

Imports MP = Microsoft.Office.Interop.PowerPoint

Partial Friend Class AU2x4519
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Variables "
    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit. Init applies them through
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores from them, so the field is
    ''' Nothing if PreInit did not reach that step.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim guidValue As System.Guid
            Return guidValue
        End Get
    End Property

    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            ' Reads pioPaths as the PowerPoint Paths type; CType throws InvalidCastException if
            ' the field holds an object of another type.
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ret As ReadyState

            ' Each check below returns its ReadyState to the caller at once when it is not Ok,
            ' after closing the trace, so the later steps run only when the earlier ones succeed.
            ret = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            'Suppression des fichiers dans le Template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérification qu'aucune dialog box est ouverte
            ret = My.Component.PreInit.isDialogBoxClosed(Resources)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            'Réalisation des taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Keeps the settings object that Init and TestComplete later receive.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException already carries an error number, so it passes through
            ' unchanged; only other exceptions are wrapped with the PreInit number below.
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_PreInit_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAE
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check passed; the base class then supplies the final ReadyState.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        Dim FoldersInfos As FolderInfos
        Dim FileInfosOnlyOne As FileInfos
        Dim FolderPath As FolderInfos
        Dim Myoppres As MP.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Describes a copy of one file: resource File_SourceName_1 under SourceFilePath goes
            ' to File_DestinationName_1 under Paths(Resources). PreTest builds its path from the
            ' same folder and name, and TestComplete closes files in that folder.
            FoldersInfos = New FolderInfos
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Paths(Resources)

            FileInfosOnlyOne = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FileInfosOnlyOne)

            FileSystem.FileCopy(FoldersInfos)

            'Activation de powerPoint
            ApplicationManager.Application.Activate()

            'Ouverture des fichiers ppt
            Myoppres = ApplicationManager.Application.Presentations.Open(Path.GetFullPath(Path.Combine(FoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Activation de powerPoint et la maximiser
            If Not Myoppres Is Nothing Then
                ' The Open call above passes ReadOnly and Untitled as msoFalse and WithWindow as
                ' msoTrue, so the copy opens editable in a window; the window is maximized only
                ' when Open returned a presentation.
                ApplicationManager.Application.ActiveWindow.WindowState = MP.PpWindowState.ppWindowMaximized
            End If

            'Appliquer les parametres pour powerpoint
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Taches communes à l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_Init_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAE

        Finally
            ' Drops the local references, including the COM Presentation, whether Init finishes or
            ' throws.
            FoldersInfos = Nothing
            FileInfosOnlyOne = Nothing
            FolderPath = Nothing
            Myoppres = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no presentation open, nothing is processed or saved and the base result is
            ' returned.
            If ApplicationManager.Application.Presentations.Count > 0 Then

                ' The active presentation gets the common tasks. The view is then set to normal on
                ' slide 1, and the file is saved through the built-in FileSave ribbon command.
                Dim MyPres As MP.Presentation = ApplicationManager.Application.ActivePresentation

                'Taches communes
                My.Component.InitComplete.CommonTasks(MyPres)

                'Passer en mode Normal
                My.Component.InitComplete.ActiveSlide(MP.PpViewType.ppViewNormal, 1, True)

                'Sauvegarde du fichier
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_InitComplete_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As ReadyState

        ' Passed through getPresentation and then to each later check.
        Dim oppres As MP.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Taches communes au PreTest
            Dim ret As ReadyState
            ' Five checks run in order: the common tasks, getting the presentation at the path
            ' Init opened (Paths(Resources) plus File_DestinationName_1), waiting for it to be
            ' active, the tag check, and the slide check with 7. The first non-Ok ReadyState is
            ' returned at once.
            ret = My.Component.PreTest.CommonTasks(Resources)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            'Activation de l'application
            ApplicationManager.Activate()

            'Activer la présentation si elle n'est pas deja active
            ret = My.Component.PreTest.getPresentation(Resources, oppres, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            'Attendre que la présentation soit active
            ret = My.Component.PreTest.IsPresentationActive(Resources, oppres)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            'Cohérence du fichier genCLASSe.tmpPPT
            ret = My.Component.PreTest.TagOk(Resources, oppres)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ret = My.Component.PreTest.SlidesOk(Resources, oppres, 7)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_PreTest_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAE

        Finally
            ' Runs on every exit, including the early returns, so the COM reference is always
            ' released.
            oppres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the active presentation into result. Each failed rule sets Score 0 and a resource
    ''' message and still returns Ok, so ReadyState only says that grading ran; Score is 100 only
    ''' when every rule passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim oppres As MP.Presentation = Nothing
        ' Set when any slide is hidden. It is tested first after the loop, so it takes priority
        ' over the two timing flags.
        Dim bntransitionOnMouse As Boolean = False
        ' Starts True and is cleared by any slide that advances on time with an AdvanceTime other
        ' than 1.
        Dim bnAutoAdVance As Boolean = True
        ' Set by any slide whose AdvanceOnTime is msoFalse; such a slide never reaches the
        ' AdvanceTime test.
        Dim bnTimeOrMouse As Boolean = False
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Result()
        ' Read before the Try, so an exception here skips the wrapping handlers and the Finally.
        oppres = ApplicationManager.Application.ActivePresentation

        Try

            'Si  la transition automatique n'est pas cochée où la présentation n'est pas définit en continue 
            If Not oppres.SlideShowSettings.AdvanceMode = MP.PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Checked only after the advance mode passed, so response A takes priority over D.
            If Not oppres.SlideShowSettings.RangeType = MP.PpSlideShowRangeType.ppShowAll Then ' cette valeur correspond à l'affichage de toutes les diapositives
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Scans every slide without stopping early, so each flag reflects the whole
            ' presentation. For example, if slide 2 is hidden and slide 3 advances after 2
            ' seconds, both flags are recorded, but response G is chosen because it is tested
            ' before C.
            For i = 1 To oppres.Slides.Count

                'Test pour voir si une diapositive est masquée
                If oppres.Slides.Item(i).SlideShowTransition.Hidden = MsoTriState.msoTrue Then
                    bnTransitionOnMouse = True
                End If

                'Test pour voir la configuration de la diapo (vitesse de défilement)
                If oppres.Slides.Item(i).SlideShowTransition.AdvanceOnTime = MsoTriState.msoFalse Then
                    bnTimeOrMouse = True
                ElseIf Not oppres.Slides.Item(i).SlideShowTransition.AdvanceTime = 1 Then
                    bnAutoAdVance = False
                End If

            Next

            'L'utilisateur utilise toutes les diapositives alors qu'il y a des diapositives masquées
            If bnTransitionOnMouse Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Utilisation de la souris au lieu des chrono
            If bnTimeOrMouse Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'l'utilisateur n'a pas imposé une avance au bout d'1 seconde
            If Not bnAutoAdVance Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The transition and sound check runs last, once all the slide-show and timing rules
            ' have passed.
            If Not CheckTransition(oppres) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_Test_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAE

        Finally
            oppres = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok directly instead of the base Test result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' After CommonTasks passes, the order is: restore the presentation settings, close working
    ''' file 1, close the other files, restore the application settings, close everything in the
    ''' destination and template folders, then quit PowerPoint if a hidden presentation was opened.
    ''' The two checked close steps can still end the phase early with their ReadyState.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Taches communes au TestComplete
            Dim ret As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok result ends the phase. When it is None, the files in the destination and
            ' template folders are closed first, and a failure there is returned in place of ret.
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                If ret.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermer les fichiers de travail s'ils sont ouverts
                    Dim retClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not retClose.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Restauration des parametres automatique pour le fichier genclasse.pptm
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture du genClasse.pptm
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des fichiers autres
            ret = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Restauration des parametres automatique pour powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Fermeture des fichier dans Temp et dans le template
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not ret.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Quitter powerpoint si une présentation cachée a été ouverte
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_TestComplete_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every step passed; the base class gives the final ReadyState.
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True only if every slide passes three checks in order: its EntryEffect equals
    ''' &amp;H803, its transition sound type is ppSoundFile, and its sound name matches
    ''' Var_SoundTransition ignoring case. The first failing slide ends the scan with False, and a
    ''' presentation with no slides gives True.
    ''' </summary>
    Private Function CheckTransition(ByVal oPresentation As MP.Presentation) As Boolean

        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckTransition")

        Try

            For i = 1 To oPresentation.Slides.Count
                'Effet de transition de toutes diapositives="Couleur lisse" 
                If CInt(oPresentation.Slides.Item(i).SlideShowTransition.EntryEffect) <> &H803 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "False")
                    Return False

                    'Même son d'introduction à toutes les diapositives="Clavier"
                ElseIf CInt(oPresentation.Slides.Item(i).SlideShowTransition.SoundEffect.Type) <> CInt(MP.PpSoundEffectType.ppSoundFile) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "False")
                    Return False
                    'Et cela suit bien l'exercice ?
                ElseIf Not oPresentation.Slides.Item(i).SlideShowTransition.SoundEffect.Name.ToLower = Resources.GetStringValue("Var_SoundTransition").ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition", "True")
            Return True

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition")
            ' The handlers here follow the same pattern as the lifecycle methods, with the
            ' CheckTransition error number on the wrapped exception.
            Throw

        Catch ex As Exception
            Dim WAE As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckTransition du point : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU2x4519_CheckTransition_Error
            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckTransition")
            Throw WAE

        End Try

    End Function

End Class
