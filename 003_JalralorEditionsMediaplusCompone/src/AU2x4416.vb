' Grades one PowerPoint exercise as an assigned unit, and its methods depend on being called in
' the order PreInit, Init, InitComplete, PreTest, Test, TestComplete. The setup phases check the
' application, empty the template folder, save the user's settings into pioUserParameters, copy
' and open the exercise file, tag the shapes of slides 1 and 5 and save it. PreTest then finds the
' same copied file by path and returns a state that is not OK until slide 5 has the expected
' layout, shapes and title. Test scores the single hyperlink on slide 1 as 0 or 100 with a
' resource message, and TestComplete restores the saved settings and closes the files. Each phase
' rethrows WindowsApplicationException unchanged and wraps any other exception with its own number
' from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Friend Class AU2x4416
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enums"
    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per phase. The unassigned members count up from
    ''' 2031889, so Init_Error is 2031890, PreTest_Error 2031892 and TestComplete_Error 2031894,
    ''' while IsPreTest416OK_Error is set apart at 2031901.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4416_PreInit_Error = 2031889
        AU2x4416_Init_Error
        AU2x4416_InitComplete_Error
        AU2x4416_PreTest_Error
        AU2x4416_Test_Error
        AU2x4416_TestComplete_Error
        AU2x4416_IsPreTest416OK_Error = 2031901
    End Enum
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' User settings captured by PreInit through SaveParamApplication, then passed to
    ''' SaveParamPresentation and FinalTasks in Init and to both restore calls in TestComplete. It
    ''' stays Nothing if PreInit returns early or throws before that assignment.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint component's Paths type, read from and written to
    ''' pioPaths. PreInit, Init, PreTest and TestComplete all build their working path from
    ''' Paths.FullTemplatePath(Resources), so they point at the same folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"

#Region "Initialisation de l'unité"

    ''' <summary>
    ''' Runs the environment checks in order and returns the first state that is not OK, skipping
    ''' every remaining step; when all pass, the value returned is the base class PreInit, not the
    ''' state of the last check.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'Vérifie que l'application est bien installée sur le poste
            PreInit = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Returning here also skips the folder purge below, so a failed install check leaves
            ' the template folder as it was.
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return PreInit
            End If

            'Purge le dossier dans lequel on va travailler
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Vérifie si une boite de dialogue est ouverte
            PreInit = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return PreInit
            End If

            ' CommonTasks and SaveParamApplication run only after both checks report OK, so a
            ' failed check leaves pioUserParameters unset for the later phases.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException keeps its original number; only other exceptions are
            ' wrapped below with AU2x4416_PreInit_Error.
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the template folder that PreInit emptied, opens the copy in
    ''' PowerPoint and stores presentation settings. It reads pioUserParameters, so PreInit must
    ''' have completed first.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FichierInfos As Client.Plugin.Base.Component.FileInfos
        Dim RepertoiresInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oMaquetteRepertoire As Client.Plugin.Base.Component.FolderInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation

        FichierInfos = Nothing
        RepertoiresInfos = Nothing
        oMaquetteRepertoire = Nothing
        oPres = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' One FolderInfos describes the copy: the source folder, the destination folder and a
            ' single source-to-destination file name pair taken from the resources.
            RepertoiresInfos = New Client.Plugin.Base.Component.FolderInfos
            RepertoiresInfos.SourceFolder = Paths.SourceFilePath
            RepertoiresInfos.DestinationFolder = Paths.FullTemplatePath(Me.Resources)

            FichierInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            RepertoiresInfos.FileInfosList.Add(FichierInfos)
            ' FileCopy receives the whole FolderInfos, so the file lands in FullTemplatePath under
            ' File_DestinationName_1, the name the next lines use to open it.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(RepertoiresInfos)

            My.Component.ApplicationManager.Application.Activate()
            ' Opens the copy by the same full path that PreTest later rebuilds; the three
            ' MsoTriState arguments ask for a writable presentation that keeps its file name as
            ' title and is shown in a window.
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(RepertoiresInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The active window is maximized only when Open returned a presentation.
            If oPres IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Both calls take the settings object saved in PreInit, and TestComplete later passes
            ' the same object to its restore calls.
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_Init_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oEx

        Finally
            ' These assignments run on every exit path, including the two rethrow paths above.
            RepertoiresInfos = Nothing
            FichierInfos = Nothing
            oMaquetteRepertoire = Nothing
            oPres = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Does nothing when no presentation is open. Otherwise it runs the common tasks on the active
    ''' presentation, shows slide 1 in normal view, tags the shapes of slides 1 and 5, and saves
    ''' through the FileSave ribbon command.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(oPresentation)
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)
                ' Slides 1 and 5 are the two slides that Test and IsPreTest416OK inspect later.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 5, False)
                ' Saving writes the tagged state into the copied file, the one PreTest looks up by
                ' its path.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Test de l'unité"
    ''' <summary>
    ''' Checks in order that grading can proceed and returns the first state that is not OK: common
    ''' tasks, the presentation at the copied file's path, that it is active, its tags, its slides,
    ''' then the slide 5 content. Only when all pass does it return the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        oPresentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            ' CommonTasks is checked before ApplicationManager.Activate, so a state that is not OK
            ' returns without activating the application.
            PreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return PreTest
            End If

            My.Component.ApplicationManager.Activate()

            ' oPresentation enters as Nothing, and the later checks work on whatever
            ' GetPresentation left in it for FullTemplatePath plus File_DestinationName_1, the
            ' same path Init opened.
            PreTest = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.FullTemplatePath(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return PreTest
            End If

            PreTest = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return PreTest
            End If

            PreTest = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return PreTest
            End If

            PreTest = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 5)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return PreTest
            End If

            'vérifie que la MAJ de la diapositive 5 est OK
            PreTest = IsPreTest416OK(oPresentation)
            ' IsPreTest416OK runs last, after SlidesOk, and reports a wrong slide 5 as
            ' ShowDialogAndStartAgain rather than as an exception.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return PreTest
            End If

        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oEx
        Finally
            oPresentation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades slide 1 of the active presentation. Every graded outcome, pass or fail, returns
    ''' ReadyState OK; the grade travels in result, with Score 0 and an Html_Response message from
    ''' the first failed check, or Score 100 and HtmlWellDone when all pass. Only unexpected errors
    ''' leave by exception.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Tag()
        Dim ObjectStateTag As New Tag.ShapeState()
        Dim Shp As Microsoft.Office.Interop.PowerPoint.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        ' result is created before the Try, so it exists even when a later check throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' The active presentation is graded, not one found by path as in PreTest; this read sits
        ' outside the Try, so a failure here is not wrapped with AU2x4416_Test_Error.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            'Compte le nombre de formes
            If oPresentation.Slides.Item(1).Shapes.Count <> 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Vérifie que l'identité de toutes les formes commence par "JALRALOR"
            For i As Integer = 1 To oPresentation.Slides.Item(1).Shapes.Count
                Try
                    ' An Identite tag shorter than eight characters makes Substring throw
                    ' ArgumentOutOfRangeException. The handler below grades that the same as a
                    ' wrong identity.
                    If oPresentation.Slides.Item(1).Shapes(i).Tags.Item("Identite").Substring(0, 8) <> "JALRALOR" Then
                        ' A wrong prefix is sent into the same handler as the short tag, so both
                        ' exit with Html_Response_B; an identity of eight or more characters whose
                        ' first eight differ fails here rather than in Substring.
                        Throw New ArgumentOutOfRangeException()
                    End If

                Catch eOutOfRange As ArgumentOutOfRangeException
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
                End Try
            Next

            ' Shp is taken from slide 1 by the ShapeIndex that CheckPresentationShape reports for
            ' the shape tagged with Var_TagNameSlide1.
            ObjectStateTag = oTag.CheckPresentationShape(oPresentation, 1, Me.Resources.GetStringValue("Var_TagNameSlide1"), True)
            Shp = oPresentation.Slides.Item(1).Shapes(ObjectStateTag.ShapeIndex)

            'Vérifie que la forme est un espace réservé
            If Shp.Type <> Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            ' The placeholder check and this text check both fail with Html_Response_D. The
            ' shape's text must equal Var_TextLinkSlide1 exactly, case included, whereas the link
            ' text further down is compared without case.
            If Shp.TextFrame.TextRange.Text <> Me.Resources.GetStringValue("Var_TextLinkSlide1") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Vérifie que 1 seul lien hypertexte est présent
            If oPresentation.Slides.Item(1).Hyperlinks.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

            ElseIf oPresentation.Slides.Item(1).Hyperlinks.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Vérifie que le lien hypertexte est bien de type msoHyperlinkRange
            If oPresentation.Slides.Item(1).Hyperlinks.Item(1).Type <> Microsoft.Office.Core.MsoHyperlinkType.msoHyperlinkRange Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Vérifie que la description du lien hypertexte est correcte
            If oPresentation.Slides.Item(1).Hyperlinks.Item(1).TextToDisplay.ToLower <> Me.Resources.GetStringValue("Var_TextLinkSlide1").ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Vérifie que le lien hypertexte dispose d'une adresse secondaire
            If oPresentation.Slides.Item(1).Hyperlinks.Item(1).SubAddress Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'Vérifie que l'adresse secondaire du lien hypertexte est correcte
            Dim SubAddress() As String
            ' A link to a slide of the same presentation has a comma-separated SubAddress, so a
            ' value such as 256,5,Title splits into three parts; a missing part or an extra comma
            ' gives another count and fails with Html_Response_E.
            SubAddress = oPresentation.Slides.Item(1).Hyperlinks.Item(1).SubAddress.Split(",")

            If SubAddress.Length <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Passes when the parts are -1, -1 and LAST together, or when any single part matches
            ' slide 5: the first equals the SlideID of slide 5 as text, the second is 5, or the
            ' third equals Var_TextSlide5. For example 999,5,Other passes on its second part
            ' alone. And and Or do not short-circuit, so Slides.Item(5) is read on every call, and
            ' if that read fails the error is wrapped with AU2x4416_Test_Error.
            If Not (((SubAddress(0) = "-1") And (SubAddress(1) = "-1") And (SubAddress(2) = "LAST")) Or (SubAddress(0) = oPresentation.Slides.Item(5).SlideID.ToString()) Or SubAddress(1) = "5" Or SubAddress(2) = Me.Resources.GetStringValue("Var_TextSlide5")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'gestion du score
            result.Score = 100
            ' 100 is the only passing score; each failing branch above sets 0 and returns before
            ' reaching this line.
            result.Message = Me.Resources.HtmlWellDone

        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_Test_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oEx
        Finally
            oPresentation = Nothing
            oTag = Nothing
            ObjectStateTag = Nothing
            Shp = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function

    ''' <summary>
    ''' After CommonTasks, tears down in a fixed order: restore presentation settings, close working
    ''' file 1, close other files, restore application settings, close every file in the working
    ''' folders, then QuitAppForHiddenPresentation. The first close step that is not OK is returned
    ''' and the rest are skipped; when all succeed, the base TestComplete is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            TestComplete = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not OK, ShowDialogAndWaitForManualAction is returned as it is.
            ' Any other state first has the working folders closed, and a failure there is
            ' returned instead.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    Dim TestCompleteClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If TestCompleteClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return TestCompleteClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return TestComplete
            End If

            ' RestoreParamPresentation and CloseWorkingFile return no state, so only an exception
            ' from them stops the sequence.
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            TestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return TestComplete
            End If

            ' Application settings are restored only after CloseOtherFiles reported OK; an earlier
            ' return leaves them unrestored.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return TestComplete
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Vérifie que la diapositive 5 a été mis à jour
    ''' </summary>
    ''' <param name="oPresentation">Présentation à analyser</param>
    ''' <returns>Etat de la vérification</returns>
    Private Function IsPreTest416OK(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim CoreTagHelp As New Tag()
        Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim ObjectStateTag As New Tag.ShapeState()
        Dim Dialog As New Client.Plugin.Base.V1.Forms.MessageBoxContent()

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".IsPreTest416OK")
        Trace.Indent()
        Try
            ' The same content, General_Message_D shown as an OK exclamation warning, is attached
            ' to every ShowDialogAndStartAgain returned below, so each failure shows one message
            ' and differs only in its trace text.
            Dialog = New Client.Plugin.Base.V1.Forms.MessageBoxContent()
            With Dialog
                .Message = Me.Resources.GetStringValue("General_Message_D")
                .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = Windows.Forms.MessageBoxButtons.OK
                .Icon = Windows.Forms.MessageBoxIcon.Exclamation
            End With

            ' Slides(5) needs at least five slides; when the read fails, the error is wrapped with
            ' AU2x4416_IsPreTest416OK_Error instead of being returned as a state.
            oSlide = oPresentation.Slides(5)

            'Vérifie que la diapositive 5 utilise un layout de type 16 "layoutObject"
            If oSlide.Layout <> Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutObject Then
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain - Layout")
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Dialog)
            End If

            'Vérifie que la diapositive 5 contient deux formes
            If oSlide.Shapes.Count <> 2 Then
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain - Shapes count")
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Dialog)
            End If

            'Cherche la forme "Title"
            ObjectStateTag = CoreTagHelp.CheckPresentationShape(oPresentation, 5, Me.Resources.GetStringValue("Var_TagNameSlide5"), True)

            ' ShapeFound is tested before its ShapeIndex is read by the next two checks, so a
            ' missing tagged shape returns a state at this point.
            If ObjectStateTag.ShapeFound = False Then
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain - Shapes not found")
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Dialog)
            End If

            'Vérifie si la forme a bien un textFrame
            If oSlide.Shapes.Item(ObjectStateTag.ShapeIndex).HasTextFrame <> True Then
                ' Reached when HasTextFrame is not msoTrue; msoTrue is -1, the same value as
                ' Visual Basic True, so msoFalse, which is 0, lands here.
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain - HasTextFrame")
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Dialog)
            End If

            'Vérifie que le titre est correct
            If oSlide.Shapes.Item(ObjectStateTag.ShapeIndex).TextFrame.TextRange.Text <> Me.Resources.GetStringValue("Var_TextSlide5") Then
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain - TextRange.Text")
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Dialog)
            End If

            ' The title had to equal Var_TextSlide5 exactly, case included; the same resource is
            ' one of the accepted third parts of the hyperlink sub-address in Test.
            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)

        Catch oWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de PreTest IsPreTest416OK", ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x4416_IsPreTest416OK_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsPreTest416OK")
            Throw oEx

        Finally
            CoreTagHelp = Nothing
            oSlide = Nothing
            ObjectStateTag = Nothing
        End Try

    End Function

#End Region

#End Region

End Class
