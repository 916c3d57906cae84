' Runs one PowerPoint exercise through the phases inherited from the V1 AssignedUnit Manager:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks the application and
' its dialogs, empties the template folder and stores the user's settings in pioUserParameters.
' Init copies and opens the exercise file and records presentation settings, which TestComplete
' later restores from the same field before closing files. Test scores by checking that two dialog
' windows are open. Each phase returns a non-Ok ReadyState early so the caller can react, passes
' WindowsApplicationException through unchanged, and wraps any other exception with a
' phase-specific ErrorNumber.
#Region "Imports"

Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports System.Reflection
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

#End Region

''' <summary>
''' The phases share state through pioUserParameters and the inherited pioPaths, so the caller must
''' run them in lifecycle order: Init and TestComplete read what PreInit stored.
''' </summary>
Friend Class AU2x4603
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' One consecutive error number per phase, plus one for IsPowerPointOpened; each is set on
    ''' ErrorNumber of the wrapping exception so a caller can tell which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x4603_PreInit_Error = 2031930
        AU2x4603_Init_Error = 2031931
        AU2x4603_InitComplete_Error = 2031932
        AU2x4603_PreTest_Error = 2031933
        AU2x4603_Test_Error = 2031934
        AU2x4603_TestComplete_Error = 2031935
        AU2x4603_IsPowerPointOpened_Error = 2031936
    End Enum
#End Region

#Region "Variables"

    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication; Init passes it to SaveParamPresentation and
    ''' FinalTasks, and TestComplete reads it back through RestoreParamPresentation and
    ''' RestoreParamApplication. It stays Nothing if PreInit returned early or threw.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region

#Region "Properties"

#Region "overrides"
    ''' <summary>
    ''' Builds a default-constructed System.Guid on every call, so all instances of this class
    ''' report the same value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As New System.Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths field: the getter casts it to the PowerPoint
    ''' component's Paths type, and CType throws InvalidCastException if pioPaths holds an
    ''' incompatible object. The setter writes back to the same base field.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' Checks run in a fixed order: installation, template folder emptied, dialog state, common
    ''' tasks, then user settings saved. A non-Ok state at any check returns at once and skips
    ''' MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Try
            Dim reState As ReadyState
            'Vérifie si l'application est installée
            reState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returning here leaves the template folder untouched, because emptying it comes after
            ' this check.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return reState
            End If

            'Efface le template particulier à cette application
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' By this point the template folder is already empty, so a non-Ok return here leaves
            ' it empty while pioUserParameters stays unset.
            Dim structRS As ReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If structRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return structRS
            End If

            'Taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            'Lit et retourne les paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            ' A bare Throw rethrows with its stack trace intact, so a WindowsApplicationException
            ' raised by a helper keeps its own ErrorNumber instead of being rewrapped.
            Throw
        Catch exp As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the PreInit number, and is logged through Trace.TraceError before being
            ' thrown.
            Dim plugInExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            plugInExp.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_PreInit_Error
            Trace.TraceError("Error : " & plugInExp.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw plugInExp
        End Try
        'trace Fin
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)


        ' Reached only when every check returned Ok; the state returned is the base class's own
        ' PreInit result.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise file into the runtime folder, opens the copy in PowerPoint and records
    ''' presentation settings. The Open path combines DestinationFolder with the same
    ''' File_DestinationName_1 resource used for the copy, so the two must agree or Open fails.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim fileInfovar As FileInfos
        Dim folderInfo As FolderInfos
        Dim typeObject As FolderInfos
        Dim pptPresentation As PPT.Presentation = Nothing

        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try

            'Copy des fichiers necessaire a la construction de l'epac du pre test 

            'Cree un objet de type FolderInfos
            folderInfo = New FolderInfos

            'Ajoute les instances
            'Path du fichier source 
            folderInfo.SourceFolder = Paths.SourceFilePath
            'Path du fichier destination 
            folderInfo.DestinationFolder = Paths(Resources)

            'Cree un objet de type fileInfos
            fileInfovar = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one FileInfos entry is added, so FileCopy copies exactly one file, from
            ' Paths.SourceFilePath into Paths(Resources). The copy is then opened with ReadOnly
            ' and Untitled set to msoFalse and WithWindow set to msoTrue, so it is editable, keeps
            ' its file name and gets a window.
            folderInfo.FileInfosList.Add(fileInfovar)

            'Appel la fonction de copy 
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            'Activate l'application.
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier qui est dans le run time 
            pptPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(folderInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Ajuste la taille de la fenetre de l'application si une présentation est ouverte
            'Nécessaire lorsque l'application n'a jamais été ouverte.
            If pptPresentation IsNot Nothing Then
                ' ActiveWindow is the window of the presentation just opened, because Open was
                ' asked to create a window for it.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PPT.PpWindowState.ppWindowMaximized
            End If

            'sauvegarde en mémoire les paramètres utilisateurs
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Tâches lorsqu'un document est ouvert
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            Dim plugInExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            plugInExp.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_Init_Error
            Trace.TraceError("Error : " & plugInExp.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw plugInExp
        Finally
            'Libere la memoire
            folderInfo = Nothing
            fileInfovar = Nothing
            typeObject = Nothing
            ' The Finally block runs on success and on failure. Setting pptPresentation to Nothing
            ' only drops the local reference: the presentation stays open in PowerPoint for the
            ' exercise.
            pptPresentation = Nothing
        End Try

        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the opened presentation for the user: common tasks, normal view on slide 1, then a
    ''' save.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        'trace debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try
            ' With no presentation open (for example, if Open failed silently) the whole phase is
            ' skipped, and the base InitComplete result is still returned.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim pptPresentation As PPT.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                'Taches communes
                My.Component.InitComplete.CommonTasks(pptPresentation)
                My.Component.InitComplete.ActiveSlide(PPT.PpViewType.ppViewNormal, 1, True)
                ' Runs the ribbon command FileSave through CommandBars.ExecuteMso, which saves the
                ' active presentation in the same way as the user's Save command.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As WindowsApplicationException
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            Dim plugInExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            plugInExp.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_InitComplete_Error
            Trace.TraceError("Error : " & plugInExp.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw plugInExp
        End Try
        'trace fin
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Before a test, only confirms that PowerPoint is still running and visible; it changes
    ''' nothing in the presentation.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim pptPresentation As PPT.Presentation = Nothing
        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Try
            ' A non-Ok state from IsPowerPointOpened is ShowDialogAndStartAgain carrying the
            ' warning message box, and it is returned to the caller as is.
            Dim structRS As ReadyState = Me.IsPowerPointOpened
            If structRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return structRS
            End If

        Catch ex As WindowsApplicationException
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            Dim plugInExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            plugInExp.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_PreTest_Error
            Trace.TraceError("Error : " & plugInExp.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw plugInExp
        Finally
            'Libere la memoire
            pptPresentation = Nothing
        End Try

        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced by a new Result, so the caller's earlier value is discarded. Both
    ''' window checks use the Var_ClassName resource with different caption resources. If the first
    ''' dialog is open but the second is not, the result is Score 0 with Html_Response_B; if both
    ''' are open, the result is Score 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim objDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.DialogBox
        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        'Par défaut aucune erreur détéctée
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'Vérifie que l'utilisateur a ouvert les boites de dialogue attendues
        Try
            ' The first missing dialog decides the message: when this one is absent, the second is
            ' never checked.
            If Not objDialogBox.IsWindowOpened(Resources.GetStringValue("Var_ClassName"), Resources.GetStringValue("Var_Caption_CDROM")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Html_Response_A")
                ' A wrong answer still returns Ok: failure is reported only through result.Score
                ' and result.Message, not through the ReadyState.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If Not objDialogBox.IsWindowOpened(Resources.GetStringValue("Var_ClassName"), Resources.GetStringValue("Var_Caption_Options_CDROM")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both dialog windows were found open.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            Dim plugInExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            plugInExp.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_Test_Error
            Trace.TraceError("Error : " & plugInExp.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw plugInExp
        Finally
            'Libere la memoire
            objDialogBox = Nothing
        End Try
        'Fin trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Ok")
        ' Returns Ok directly rather than the base Test result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup order: dialog windows closed, common tasks, presentation settings restored, working
    ''' file closed, other files closed, application settings restored, files in the exercise
    ''' folders closed, then PowerPoint quit for a hidden presentation. A non-Ok state at any check
    ''' skips every later step, including RestoreParamApplication.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim structRS As ReadyState
        Dim structRSClose As ReadyState
        Dim objDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.DialogBox
        'trace debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        Try
            ' Process.Refresh discards cached process information, so the MainWindowHandle read
            ' next reflects PowerPoint's current main window.
            My.Component.ApplicationManager.getProcess.Refresh()
            'Ferme toutes les boites de dialogue de l'application
            objDialogBox.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            ' The state from CommonTasks decides whether the document-level cleanup below runs at
            ' all.
            structRS = My.Component.TestComplete.CommonTasks(Resources)
            If structRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None the exercise files are closed first. If that close fails, its
                ' own state is returned instead. If it succeeds, the original None state
                ' is still returned, so the steps below are skipped either way.
                If structRS.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    structRSClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If structRSClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'trace Fin
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                        Return structRSClose
                    End If
                End If
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return structRS
            End If


            'Tâches génériques lorsqu'un document est ouvert
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            'Ferme toutes les présentations par défaut
            structRS = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other presentations cannot be closed, the application settings are not restored
            ' and the exercise folders are not cleaned.
            If structRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return structRS
            End If

            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Uses the same runtime folder and template path as PreInit and Init, so the copied
            ' exercise file and template files are among those closed.
            structRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If structRS.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'trace Fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
                Return structRS
            End If

            ' Runs last, after every known file has been closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exp As Exception
            Dim plugInExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            plugInExp.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_TestComplete_Error
            Trace.TraceError("Error : " & plugInExp.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw plugInExp
        Finally
            'Libere la memoire
            objDialogBox = Nothing
        End Try


        'trace fin
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
        ' Reached only when every cleanup check returned Ok.
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning message box in each of three cases, checked
    ''' in order: no Application object, the process has exited, or the main window is not visible.
    ''' Otherwise it returns Ok.
    ''' </summary>
    Private Function IsPowerPointOpened() As ReadyState
        Dim objDialogBox As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.DialogBox
        Dim myMessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent
        'Debut trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)

        Try
            ' The message box content is built before the checks so that the three failure returns
            ' share it; on the Ok path it is simply dropped.
            myMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
            With myMessageBoxContent
                .Message = Me.Resources.GetStringValue("General_Message_AM")
                .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Exclamation
            End With
            'L'application a été fermée depuis le dernier test
            If My.Component.ApplicationManager.Application Is Nothing Then
                Trace.TraceInformation("Retour : is Nothing")
                'Fin trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBoxContent)
            End If
            'L'application n'est plus active, à retraiter
            If My.Component.ApplicationManager.getProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                'Fin trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBoxContent)
            End If

            ' Covers a process that is still running but whose main window IsVisibleWindow reports
            ' as not visible.
            If (objDialogBox.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle) = False) Then
                Trace.TraceInformation("Retour : NotVisible")
                'Fin trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBoxContent)
            End If

            'Fin trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name, "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch exp As Exception
            Dim customException As New WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", exp)
            customException.ErrorNumber = AU2x4603.enuExceptionNumber.AU2x4603_IsPowerPointOpened_Error
            Trace.TraceError("Error : " & customException.ToString)
            'trace Fin
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, MethodInfo.GetCurrentMethod.Name)
            Throw customException
        Finally
            'Libere la memoire
            objDialogBox = Nothing
        End Try

    End Function

#End Region

End Class
