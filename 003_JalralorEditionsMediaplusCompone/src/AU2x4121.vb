' Drives a PowerPoint task through the lifecycle the base manager defines, then grades whether the
' active presentation uses the expected design template. PreInit checks that the application is
' installed and no dialog box is open, empties the template folder and saves the user's
' application settings into pioUserParameters. Init then records which presentations are already
' open, adds a new one and saves presentation settings, and InitComplete records that
' presentation's name and inserts a title slide. PreTest finds that recorded presentation again
' before Test compares its TemplateName with a resource value, and TestComplete restores the saved
' settings and closes files. The calls share state through the private fields, so each phase
' relies on the earlier ones having run on the same instance.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Friend Class AU2x4121
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers put on the wrapped exceptions, one per phase; each member after the first
    ''' takes the previous value plus one, following Visual Basic enum rules.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4121_PreInit_Error = 2031447
        AU2x4121_Init_Error
        AU2x4121_InitComplete_Error
        AU2x4121_PreTest_Error
        AU2x4121_Test_Error
        AU2x4121_TestComplete_Error
        AU2x4121_IsPresentationActive_Error
    End Enum

    ''' <summary>
    ''' Filled by PreInit only when every check before it returns Ok; Init adds presentation
    ''' settings to it and TestComplete restores both sets from it, so it stays Nothing if PreInit
    ''' returned early.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    Private sPresentationName As String = ""
    ''' <summary>
    ''' Name of the presentation the user must work in, set by InitComplete and compared
    ''' case-insensitively with each open presentation's FullName by IsPresentationActive; while it
    ''' stays empty, no presentation matches.
    ''' </summary>
    Private sPresentationFullName As String = ""
    ''' <summary>
    ''' Full names of the presentations open before Init adds its own, given to CloseNewFilesCreated
    ''' in TestComplete; nothing here clears it, so each Init call on the same instance appends
    ''' another snapshot.
    ''' </summary>
    Private oListPresentation As New List(Of String)()

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

    ''' <exception cref="WindowsApplicationException">Toutes les exceptions non recupérée dans cette fonction 
    ''' sont catchée par la fonction qui l'a appelé et déclenche la gestion standard d'une exception</exception>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim oReadyState As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' An early return skips emptying the template folder and saving settings, and
            ' MyBase.PreInit is not reached either.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Delete all files in the template folder 
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' The dialog box check runs only after the folder has been emptied, so a non-Ok result
            ' here still leaves the template folder cleared.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Saved last, once all the checks above have passed; Init and TestComplete both use
            ' this object.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_PreInit_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base result becomes the phase result.
        Return MyBase.PreInit()
    End Function

    ''' <exception cref="WindowsApplicationException">Toutes les exceptions non recupérée dans cette fonction 
    ''' sont catchée par la fonction qui l'a appelé et déclenche la gestion standard d'une exception</exception>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oReference As FileInfos
        Dim oFolderInfos, oReturn As FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Build the list of opend file in ppt applciation
            For Each oPresentationEnum As Microsoft.Office.Interop.PowerPoint.Presentation In My.Component.ApplicationManager.Application.Presentations
                ' The list is built before Presentations.Add, so it holds only presentations that
                ' existed beforehand, which lets TestComplete tell the added one apart from the
                ' user's own files.
                oListPresentation.Add(oPresentationEnum.FullName)
            Next

            My.Component.ApplicationManager.Application.Activate()
            ' msoTrue asks PowerPoint to open the new presentation in a visible window.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Add(MsoTriState.msoTrue)

            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = [Microsoft].[Office].[Interop].[PowerPoint].[PpWindowState].ppWindowMaximized
            End If

            ' Adds presentation settings to the object PreInit filled, before FinalTasks receives
            ' it.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, pioUserParameters)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_Init_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExc
        Finally
            ' Runs on success and on failure, releasing the local COM references either way.
            oFolderInfos = Nothing
            oReference = Nothing
            oReturn = Nothing
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' With no presentation open, the names stay as they were and no slide is added;
            ' PreTest then finds no match and asks the user to start again.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                sPresentationName = My.Component.ApplicationManager.Application.ActivePresentation.Name
                ' FullName can carry a compatibility-mode marker; the localized marker is checked
                ' first, then the US one, and the match is appended to the name. For example, a
                ' name P whose FullName contains marker M is stored as "P M", so that
                ' IsPresentationActive can match the full title.
                If My.Component.ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Me.Resources.GetStringValue("CompatibilityMode")) <> -1 Then
                    sPresentationFullName = sPresentationName & " " & Me.Resources.GetStringValue("CompatibilityMode")
                ElseIf My.Component.ApplicationManager.Application.ActivePresentation.FullName.IndexOf(Me.Resources.GetStringValue("CompatibilityMode_US")) <> -1 Then
                    sPresentationFullName = sPresentationName & " " & Me.Resources.GetStringValue("CompatibilityMode_US")
                Else
                    sPresentationFullName = sPresentationName
                End If

                ' Item receives the numeric value of ppLayoutTitle, so the layout is picked by
                ' that position in the slide master's custom layouts.
                oCustomLayout = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts.Item(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)
                ' Position 1 puts the new slide before any existing slides.
                My.Component.ApplicationManager.Application.ActivePresentation.Slides.AddSlide(1, oCustomLayout)
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_InitComplete_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExc
        Finally
            oCustomLayout = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' 1. Verify slide count (Presentation being in "compatibility mode")
    ''' <exception cref="WindowsApplicationException">Toutes les exceptions non recupérée dans cette fonction 
    ''' sont catchée par la fonction qui l'a appelé et déclenche la gestion standard d'une exception</exception>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Any non-Ok state from the shared checks is returned before the application is
            ' activated.
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activating first makes ActivePresentation reflect PowerPoint's current window when
            ' IsPresentationActive compares against it.
            My.Component.ApplicationManager.Activate()

            ' On Ok, oPresentation has been set ByRef to the matching presentation, which SlidesOk
            ' then receives.
            oReadyState = IsPresentationActive(oPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 1)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_PreTest_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExc
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <exception cref="WindowsApplicationException">Toutes les exceptions non recupérée dans cette fonction 
    ''' sont catchée par la fonction qui l'a appelé et déclenche la gestion standard d'une exception</exception>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Created before any other work, so the caller's result is replaced even when a later step
        ' throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' This read is outside the Try, so an exception from it reaches the caller unwrapped and
        ' without the closing trace.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' A template name that differs gives score 0 and message A, but the method still
            ' returns Ok; the grade travels in result, not in the ready state.
            If oPresentation.TemplateName <> Me.Resources.GetStringValue("Var_ThemeName") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Score 100 only when TemplateName equals the Var_ThemeName resource; unlike the other
            ' phases, Test returns its own Ok instead of the base result.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_Test_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExc
        Finally
            oPresentation = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On cancel, the files in the exercise folders are still closed. If closing
                ' fails, its state is returned instead of None. Other non-Ok states return
                ' without closing anything.
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Order matters: presentation settings are restored, presentations missing from the
            ' Init snapshot are closed, then other files. Any non-Ok result below returns early
            ' and skips the remaining steps, including restoring application settings.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseNewFilesCreated(oListPresentation)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Reached only when CloseOtherFiles returned Ok.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Last step, run only after all earlier closes returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_TestComplete_Error
            Trace.TraceError("Error : " & oExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only when every step has succeeded does the base TestComplete supply the result.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Tells PreTest whether the presentation recorded by InitComplete is open and is the active
    ''' one, returning a ready state with a warning message when not, and passing the match back
    ''' through oPresentation.
    ''' </summary>
    Private Function IsPresentationActive(ByRef oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Base.AssignedUnit.ReadyState
        Dim oMessageBox As New MessageBoxContent
        Dim bIsPresentationActive, bIsOpen As Boolean

        bIsOpen = False
        bIsPresentationActive = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsPresentationActive")
        Try
            ' Presentations is indexed from 1 through Count.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                If My.Component.ApplicationManager.Application.Presentations.Item(i).FullName.ToLower = sPresentationFullName.ToLower Then
                    bIsOpen = True

                    ' Assigned on every name match, but the loop exits only when the match is the
                    ' active presentation; if several match and none is active, the last match is
                    ' left in oPresentation.
                    oPresentation = My.Component.ApplicationManager.Application.Presentations.Item(i)
                    If My.Component.ApplicationManager.Application.Presentations.Item(i) Is My.Component.ApplicationManager.Application.ActivePresentation Then
                        bIsPresentationActive = True
                        Exit For
                    End If
                End If
            Next

            ' Three outcomes follow. Not open gives General_Message_C with
            ' ShowDialogAndStartAgain; open but not active gives General_Message_A with
            ' ShowDialogAndWaitForManualAction; open and active gives Ok. For example, with two
            ' presentations open, the second matching and the first active, bIsOpen is True and
            ' bIsPresentationActive is False, so the user is asked to act.
            If (Not bIsPresentationActive) Or (Not bIsOpen) Then
                With oMessageBox
                    If Not bIsOpen Then
                        .Message = Me.Resources.GetStringValue("General_Message_C")
                    Else
                        .Message = Me.Resources.GetStringValue("General_Message_A")
                    End If
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                If Not bIsOpen Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "ShowDialogAndWaitForManualAction")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBox)
                End If

            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentationActive", "Ok")
            Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentationActive")
            Throw
        Catch ex As Exception
            ' Other errors are wrapped with this method's own error number, like the phases above.
            Dim oExc As WindowsApplicationException
            oExc = New WindowsApplicationException("Une erreur est survenue durant la fonction IsPresentationActive du point AU2x4121", ex)
            Trace.TraceError("Error : " & oExc.ToString)
            oExc.ErrorNumber = enuExceptionNumber.AU2x4121_IsPresentationActive_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsPresentationActive")
            Throw oExc
        End Try
    End Function

End Class
