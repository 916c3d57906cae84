' Drives one graded PowerPoint exercise through the plug-in lifecycle. PreInit checks the
' application and saves the user's settings, and Init copies the exercise file into a working
' folder and opens it. InitComplete tags the shapes of slide 2 and saves the file, and PreTest
' confirms the file is still open and intact. Test inspects slide 2's animation setup and sets a
' score and message, and TestComplete restores the settings and closes everything. The settings
' saved in PreInit live in a field that Init and TestComplete reuse, so the phases must run in
' that order. Every phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own error number.
Option Strict Off
Option Explicit On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU2x4516
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set by SaveParamApplication in PreInit, then handed to SaveParamPresentation and FinalTasks
    ''' in Init and to both restore calls in TestComplete; it stays Nothing if PreInit returned
    ''' early before saving.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' One number per phase, put on the wrapping exception so a caller can tell which phase failed;
    ''' the values run consecutively from PreInit to AreasOK.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4516_PreInit_Error = 2031951
        AU2x4516_Init_Error = 2031952
        AU2x4516_InitComplete_Error = 2031953
        AU2x4516_PreTest_Error = 2031954
        AU2x4516_Test_Error = 2031955
        AU2x4516_TestComplete_Error = 2031956
        AU2x4516_AreasOK_Error = 2031957
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Besides its members, the returned object is also applied to Resources, as in
    ''' Paths(Resources), to give the working folder that Init copies into and that PreTest and
    ''' TestComplete read from.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal p_value As Powerpoint.Component.Paths)
            pioPaths = p_value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' Stops at the first helper that reports a non-Ok state and returns that state without calling
    ''' the base class; the base result is returned only when every step passed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim oReadyState As ReadyState
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            ' Exécution des tâches préléminaires
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' The template folder has already been emptied at this point, so it stays empty even
            ' when this check sends the phase back early.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The snapshot taken here is what TestComplete later restores with
            ' RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch e As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is passed
            ' through untouched after the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_PreInit_Error
            Trace.TraceError("Error : " + exCB.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exCB
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the configured source file into the working folder under its destination name, opens
    ''' that copy in PowerPoint with a maximized window, then records presentation settings and runs
    ''' the final setup tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos_TagResult As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            'Copie du fichier source dans le répertoire Bin
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The destination name read from File_DestinationName_1 is read again in PreTest to
            ' find the opened copy by full path, so both places depend on the same resource key.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Ouverture du fichier sous PowerPoint
            My.Component.ApplicationManager.Application.Activate()
            ' Per the PowerPoint Open signature, the copy is opened editable (ReadOnly false),
            ' under its own file name (Untitled false) and with a visible window, so a later
            ' FileSave writes back to this working copy.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open _
                (System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))) _
                , Microsoft.Office.Core.MsoTriState.msoFalse _
                , Microsoft.Office.Core.MsoTriState.msoFalse _
                , Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The maximize goes through ActiveWindow, so it relies on the newly opened
            ' presentation's window being the active one.
            If Not oPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Runs only after the copy is open; TestComplete undoes it with
            ' RestoreParamPresentation before closing the working file.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch e As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_Init_Error
            Trace.TraceError("Error : " + exCB.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exCB
        Finally
            ' Only drops the local references; the presentation itself stays open for the later
            ' phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos_TagResult = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Works on the active presentation, which is expected to be the copy opened in Init, and saves
    ''' it once slide 2 has been prepared.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            'si présentation(s) ouverte(s)
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oPresentation)

                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                ' Tags the shapes of slide 2; Test and AreasOK later look shapes up by these tag
                ' values.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

                ' Triggers the ribbon Save command so that the tags just written are stored in the
                ' working file.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch e As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_InitComplete_Error
            Trace.TraceError("Error : " & exCB.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exCB
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a chain of checks in a fixed order (common tasks, locating the working copy by full
    ''' path, active state, tags, slides) and returns the first non-Ok state without calling the
    ''' base class.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim oReadyState As ReadyState

            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' The same oPresentation variable is then handed to each later check, so this lookup
            ' has to come before them.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérification des différents éléments de la présentation
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 7)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
        Catch e As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_PreTest_Error
            Trace.TraceError("Error : " + exCB.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exCB
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades slide 2 and always returns an Ok ready state; the verdict is carried by result, with
    ''' score 0 and the message of the first failed check, or 100 when all pass. Only exceptions
    ''' escape.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim iNumBody As Integer = 0
        Dim bPunctuationFound As Boolean = False
        Dim iTitleTagCount As Integer = 0
        Dim iBodyTagCount As Integer = 0
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read before the Try, so a failure here is not wrapped with the Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' A slide show set to run without animations cannot show any of the effects checked
            ' below, so this fails first.
            If oPresentation.SlideShowSettings.ShowWithAnimation = Microsoft.Office.Core.MsoTriState.msoFalse Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_I")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Slide 2 hidden from the slide show fails next.
            If oPresentation.Slides(2).SlideShowTransition.Hidden = Microsoft.Office.Core.MsoTriState.msoTrue Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérification des Areas
            If Not AreasOK(oPresentation, iNumBody) Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Parcourt des paragraphes: il doit n'y en avoir que 4
            If oPresentation.Slides(2).Shapes(iNumBody).TextFrame.TextRange.Paragraphs(-1, -1).Count <> 4 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test des animations
            For iIterator As Integer = 1 To oPresentation.Slides(2).TimeLine.MainSequence.Count

                If oPresentation.Slides(2).TimeLine.MainSequence(iIterator).Shape.Tags("Identite") = CType(Resources, V1.ResourceManager).GetStringValue("Var_TagTitle") _
                Then
                    ' A shape animated paragraph by paragraph adds one effect per paragraph, so
                    ' the title should show up once and the four-paragraph body four times.
                    iTitleTagCount += 1
                End If

                If oPresentation.Slides(2).TimeLine.MainSequence(iIterator).Shape.Tags("Identite") = CType(Resources, V1.ResourceManager).GetStringValue("Var_TagBody") _
                Then
                    iBodyTagCount += 1
                End If

                If oPresentation.Slides(2).TimeLine.MainSequence(iIterator).EffectInformation.AfterEffect = Microsoft.Office.Interop.PowerPoint.MsoAnimAfterEffect.msoAnimAfterEffectHide Then
                    bPunctuationFound = True
                End If
            Next

            ' Example: title animated once and body animated by paragraph gives 1 and 4 and
            ' passes; body animated as a single object gives 1 and 1 and yields message B.
            If iTitleTagCount <> 1 Or iBodyTagCount <> 4 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'types d'animations
            If oPresentation.Slides(2).Shapes(iNumBody).AnimationSettings.TextLevelEffect < Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateBySecondLevel Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If oPresentation.Slides(2).Shapes(iNumBody).AnimationSettings.TextLevelEffect > Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateBySecondLevel Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any non-zero automatic advance time on the body fails with message H.
            If Not oPresentation.Slides(2).Shapes(iNumBody).AnimationSettings.AdvanceTime = 0 Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'cache à la dernière animation
            If bPunctuationFound Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the earlier checks returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch e As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_Test_Error
            Trace.TraceError("Error : " & exCB.ToString())
            Throw exCB
        Finally
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Returns True only when slide 2 has a shape tagged as title and one tagged as body, and, if
    ''' its main sequence holds any effect, the first effect has a non-blank display name. It also
    ''' writes the body shape's index into iNumBody.
    ''' </summary>
    Private Function AreasOK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef iNumBody As Integer) As Boolean

        Dim oCheckTag As New Tag
        Dim oShapeState As New Tag.ShapeState
        Dim sText As String = ""

        TraceHelp.DebutTrace(Me.GetType().ToString(), "AreasOK")

        Try
            oShapeState = oCheckTag.CheckPresentationShape(oPresentation, 2, CType(Resources, V1.ResourceManager).GetStringValue("Var_TagTitle"), False)
            If Not oShapeState.ShapeFound Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "AreasOK", "False")
                Return False
            End If

            oShapeState = oCheckTag.CheckPresentationShape(oPresentation, 2, CType(Resources, V1.ResourceManager).GetStringValue("Var_TagBody"), False)
            If Not oShapeState.ShapeFound Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "AreasOK", "False")
                Return False
            End If
            ' Test indexes Shapes(iNumBody) with this value for the paragraph and animation-level
            ' checks.
            iNumBody = oShapeState.ShapeIndex

            ' An empty main sequence skips the name check, so a slide with no effects still passes
            ' here and is left to Test's tag counts.
            If oPresentation.Slides(2).TimeLine.MainSequence.Count <> 0 Then
                If Not oPresentation.Slides(2).TimeLine.MainSequence(1).DisplayName Is Nothing Then
                    sText = oPresentation.Slides(2).TimeLine.MainSequence(1).DisplayName.Trim()
                End If
                ' A missing display name leaves sText empty, and a name of only spaces trims to
                ' empty; both return False.
                If sText = "" Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "AreasOK", "False")
                    Return False
                End If
            End If

        Catch e As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "AreasOK")
            Throw
        Catch ex As System.Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException _
                        ("Une erreur est survenue durant la vérification de la fonction AreasOK du point : " & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_AreasOK_Error
            Trace.TraceError("Error : " & exCB.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "AreasOK")
            Throw exCB
        Finally
            oCheckTag = Nothing
            ' Resetting the local state does not affect iNumBody, which already holds a copy of
            ' the index.
            oShapeState = New Tag.ShapeState
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "AreasOK", "True")
        Return True
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' On success restores presentation settings, closes the working file and then the other
    ''' presentations, restores application settings, sweeps the working and template folders, and
    ''' finally quits the application for hidden presentations.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim oReadyState As ReadyState

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None still triggers closing the files in the folders. Any other
                ' non-success state returns without cleanup.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oRS As ReadyState
                    ' If the cleanup itself fails, its state is returned in place of the
                    ' original None.
                    oRS = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oRS
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Remise en état initiale   
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Unlike the close calls around it, no ready state is checked here, so only an
            ' exception stops the sequence at this step.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres présentations
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Application settings are restored only after the other presentations have closed
            ' successfully.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The same sweep used on the None branch above, here run as part of the normal
            ' cleanup.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Fermeture de l'application PowerPoint en mode présentation masquée
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch e As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exCB As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType().ToString(), ex)
            exCB.ErrorNumber = enuExceptionNumber.AU2x4516_TestComplete_Error
            Trace.TraceError("Error : " + exCB.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exCB
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base result is returned only when every cleanup step reported Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
