' Runs one assigned unit of a PowerPoint exercise through the phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each overriding the base manager. PreInit stores the user's
' application settings in pioUserParameters. Init copies and opens the working presentation and
' adds the presentation settings. TestComplete restores both from that same field, so PreInit must
' run before Init and TestComplete. Test scores the unit by whether a window with the configured
' title is open, and the other phases end by returning the base class's same-named method once
' their own steps report Ok.
Option Strict On
Option Explicit On 
Option Infer Off

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports AutobaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x4605 : Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Numbers given to wrapped exceptions. Only the first value is explicit and each later member
    ''' is one more than the one before it, so inserting a member mid-list renumbers every member
    ''' after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4605_PreInit_Error = 2031982
        AU2x4605_Init_Error
        AU2x4605_InitComplete_Error
        AU2x4605_PreTest_Error
        AU2x4605_Test_Error
        AU2x4605_TestComplete_Error
        AU2x4605_IsPowerPointOpened_Error
    End Enum

#Region " Variables "

    ''' <summary>
    ''' Filled by PreInit through SaveParamApplication, passed to Init's SaveParamPresentation and
    ''' FinalTasks, then read back by TestComplete to restore settings. If PreInit returns early on
    ''' a non-Ok state, this field is never assigned in that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Proprietes "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view over the same pioPaths field, so base code and this
    ''' class share one object. The CType in the getter fails if pioPaths holds an object that is
    ''' not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Fonctions "


#Region "PreInit"

    ''' <summary>
    ''' Each check assigns its ReadyState to the function result, and a non-Ok state is returned as
    ''' is without calling MyBase.PreInit. The template folder is emptied only after the install
    ''' check passes and before waiting on the dialog box.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' Verif software
            PreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If PreInit.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Empty temporary template folder
            AutobaseComponent.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Attendre que la fenetre soit fermee
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If PreInit.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' Common PreInit tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauver les paramètres
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch objException As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown unchanged, so it keeps
            ' its own error number instead of PreInit_Error.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objException As Exception
            ' Any other exception is wrapped, numbered as a PreInit error, logged and thrown, with
            ' the trace closed first on every exit path.
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_PreInit_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok. The base result then replaces the Ok state
        ' held in the function result.
        Return MyBase.PreInit()

    End Function


#End Region

#Region "Init"

    ''' <summary>
    ''' Init copies the source file into the working folder, opens the copy editable in a visible
    ''' window and maximizes it, then records presentation settings into the parameters saved by
    ''' PreInit.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim otFileInfos As AutobaseComponent.FileInfos
        Dim otCopy, otPaste As AutobaseComponent.FolderInfos

        Dim objPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Copy des fichiers sources et Ouverture du fichier de travail.
            otCopy = New AutobaseComponent.FolderInfos
            otCopy.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from the Paths object resolved with Resources. The same
            ' folder is combined with the destination name when the file is opened below.
            otCopy.DestinationFolder = Me.Paths(Me.Resources)

            ' One source/destination file pair is read from the File_SourceName_1 and
            ' File_DestinationName_1 resource keys. The destination name must match the one used
            ' to open the file, or Open targets a file that was not copied.
            otFileInfos = New AutobaseComponent.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            otCopy.FileInfosList.Add(otFileInfos)
            AutobaseComponent.FileSystem.FileCopy(otCopy)

            ' Activer PowerPoint (le mettre au premier plan)
            My.Component.ApplicationManager.Application.Activate()

            ' The arguments after the path are ReadOnly false, Untitled false and WithWindow true,
            ' so the copy opens for editing under its own name in a visible window. GetFullPath
            ' turns a relative destination folder into an absolute path for PowerPoint.
            objPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(otCopy.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Passer en plein ecran
            If Not objPresentation Is Nothing Then
                ' Maximizes whichever PowerPoint window is active at this point, after Activate
                ' brought the application forward.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            ' Presentation settings are stored only after the file is open. FinalTasks gets the
            ' same parameters object, so it sees both the application and presentation settings.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_Init_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNewException
        Finally
            ' Clears only the local references on both success and failure. Setting the variable
            ' to Nothing does not close the presentation, which stays open for the later phases.
            otCopy = Nothing
            otFileInfos = Nothing
            otPaste = Nothing
            objPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' With zero open presentations the setup steps are skipped and only the base InitComplete
    ''' runs. Otherwise the active presentation, not a reference kept from Init, is handed to the
    ''' common tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim objPresentation As Presentation
                objPresentation = My.Component.ApplicationManager.Application.ActivePresentation
                ' The common tasks run before the first slide is shown in normal view and before
                ' the save command, so the save covers any changes they make.
                My.Component.InitComplete.CommonTasks(objPresentation)

                ' Activer la premiere diapo en normal
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

                ' Eviter la demande d'enregistrement
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_InitComplete_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function


#End Region

#Region "PreTest"

    ''' <summary>
    ''' The only check is IsPowerPointOpened. Its ShowDialogAndStartAgain state, with the warning
    ''' message attached, is returned directly and MyBase.PreTest is skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim objPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Verifier si l'application est toujours ouverte avec un fichier
            PreTest = Me.IsPowerPointOpened
            If PreTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch objException As WindowsApplicationException
            ' An error wrapped inside IsPowerPointOpened arrives here as a
            ' WindowsApplicationException and keeps its IsPowerPointOpened_Error number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_PreTest_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewException
        Finally
            objPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


#End Region

#Region "Test"
    ''' <summary>
    ''' The caller's result is replaced with a new Result before the try, so any prior object is
    ''' dropped even if the check then throws. Both outcomes return Ok, and MyBase.Test is never
    ''' called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim otDialogBox As New Tools.DialogBox

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        Try
            ' Verifier s'il y a une fenetre de message
            Dim IsWindowOpened As Boolean
            ' The match uses both a window class name and the title read from Var_WindowTitle. A
            ' window with the right title but another class does not count.
            IsWindowOpened = otDialogBox.IsWindowOpened("#32770", Me.Resources.GetStringValue("Var_WindowTitle"))

            ' No matching window gives score 0 with the Html_Response_A message. A matching window
            ' gives score 100 with HtmlWellDone and falls through to the Ok return below.
            If IsWindowOpened = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_Test_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objNewException
        End Try

        ' Only the score-100 path reaches this trace, so "Ok" in the trace marks a passed test and
        ' "Html_Response_A" a failed one.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete closes PowerPoint windows, runs the common tasks, then restores presentation
    ''' settings, closes files, restores application settings and quits, stopping at the first
    ''' non-Ok state. MyBase.TestComplete runs only when every step is Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim objReadyState As Base.AssignedUnit.ReadyState
        Dim otDialogBox As New Tools.DialogBox

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Process.Refresh drops cached process data, so the MainWindowHandle read next
            ' reflects the current main window, not one cached earlier.
            My.Component.ApplicationManager.getProcess.Refresh()
            otDialogBox.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            ' Common TestComplete tasks
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any state other than Ok or None is returned directly with no cleanup. For None, a
            ' failure of the folder cleanup takes precedence and its state is returned instead.
            If objReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A successful close of the files does not change the outcome. The original
                ' None state is still returned, so the restore steps below are
                ' skipped in this call.
                If objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objResult As Base.AssignedUnit.ReadyState
                    objResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If objResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Application specific tasks
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Fermer les fichiers ouverts
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' The result of CloseWorkingFile is not checked. A non-Ok result from CloseOtherFiles
            ' stops here, before the application settings are restored.
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Components application specific tasks : restaurer les parametres
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' On rappelle l'application finale pour une dernière passe... (cas auquel l'utilisateur laisse un fichier ouvert)
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' A failed final pass returns its state and skips QuitAppForHiddenPresentation, so
            ' PowerPoint is left running.
            If objReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' App specific TestComplete tasks
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_TestComplete_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewException
        Finally
            otDialogBox = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when the common tasks, CloseOtherFiles and the final folder pass all
        ' returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Fonctions Privees "

    ''' <summary>
    ''' Checks, in order, that the Application object exists, that its process has not exited and
    ''' that its main window is visible. Each failure returns ShowDialogAndStartAgain with the same
    ''' warning. The order ensures getProcess is used only once Application is set, and that the
    ''' window handle is read only when the process is still running.
    ''' </summary>
    Private Function IsPowerPointOpened() As Base.AssignedUnit.ReadyState
        Dim otDialogBox As New Tools.DialogBox

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsPowerPointOpened")
        Try
            Dim otMessageBoxContent As Base.V1.Forms.MessageBoxContent

            ' The warning is built before any check so all three failure returns share it. It is
            ' built on the Ok path too, where it is not used.
            otMessageBoxContent = New Base.V1.Forms.MessageBoxContent
            With otMessageBoxContent
                .Message = Me.Resources.GetStringValue("General_Message_AM")
                .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
            End With

            If My.Component.ApplicationManager.Application Is Nothing Then
                Trace.TraceInformation("Retour : is Nothing")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, otMessageBoxContent)
            End If

            If My.Component.ApplicationManager.getProcess.HasExited Then
                Trace.TraceInformation("Retour : HasExited")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, otMessageBoxContent)
            End If

            If otDialogBox.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle) = False Then
                Trace.TraceInformation("Retour : NotVisible")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "ShowDialogAndStartAgain")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, otMessageBoxContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened", "Ok")
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU2x4605_IsPowerPointOpened_Error

            Trace.TraceError("Error : " + objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPowerPointOpened")
            Throw objNewException
        Finally
            otDialogBox = Nothing
        End Try

    End Function

#End Region

#End Region

End Class
