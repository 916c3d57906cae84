' Grades a PowerPoint exercise in which the learner must make five slide titles show correctly in
' the outline pane. The class overrides the base manager's phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit fills pioUserParameters, which Init and TestComplete
' later consume, so PreInit must succeed before those phases run. Init copies and opens the
' working file, and InitComplete prepares and saves it. PreTest checks that file before Test
' scores it, using CheckLayout and ReInitView to inspect the outline and then put the view back.
' TestComplete restores settings, closes files, empties folders and quits the application.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.PowerPoint
Imports Base = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Interfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x4213

    Inherits Base.V1.AssignedUnit.Manager

#Region " Constantes "

    ''' <summary>
    ''' Énumération des erreurs de la classe
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>PreInit</summary>
        AU2x4213_PreInit_Error = 2031664

        ''' <summary>Init</summary>
        AU2x4213_Init_Error = 2031665

        ''' <summary>InitComplete</summary>
        AU2x4213_InitComplete_Error = 2031666

        ''' <summary>PreTest</summary>
        AU2x4213_PreTest_Error = 2031667

        ''' <summary>Test</summary>
        AU2x4213_Test_Error = 2031668

        ''' <summary>TestComplete</summary>
        AU2x4213_TestComplete_Error = 2031669

        ''' <summary>CheckLayout</summary>
        AU2x4213_CheckLayout_Error = 2031670

        ''' <summary>ReInitView</summary>
        AU2x4213_ReInitView_Error = 2032108

    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Stays Nothing until PreInit reaches SaveParamApplication. After that, the same object is
    ''' handed to SaveParamPresentation and FinalTasks in Init, and to RestoreParamPresentation and
    ''' RestoreParamApplication in TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Properties "

    ''' <summary>
    ''' Chemin à surcharger pour changer le lieu des répertoires 
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Gives a typed view of the base field pioPaths. DirectCast raises
            ' InvalidCastException if that field holds an object that is not a Component.Paths,
            ' and a Nothing field comes back as Nothing.
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' The setter writes straight into the base field, so the base class and this class
            ' always see the same Paths object.
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Phase de pré-initialisation. 
    ''' </summary>
    ''' <remarks>
    ''' Aucun comportement ou code ne doit nécessiter explicitement une autre unité.
    ''' </remarks>
    Public Overrides Function [PreInit]() As Base.AssignedUnit.ReadyState

        ' Every exit from this method, whether an early return, a catch or the normal end, calls
        ' FinTrace exactly once, so the begin and end traces stay paired. The other phases follow
        ' the same pattern.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The install check runs first. If it is not Ok, its state is returned as is, and the
            ' template folder, the dialog check and the saved parameters are all left untouched.
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' The template folder is emptied before the dialog check, so it is cleared even when
            ' that check then stops the phase.
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Runs only after both readiness checks have returned Ok.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' This is the only place the shared parameters are captured. Init and TestComplete
            ' depend on it having run.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException is rethrown with a bare Throw, which keeps its own
            ' error number and stack trace. Any other exception is wrapped and tagged with the
            ' PreInit error number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_PreInit_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every check above returned Ok. The early returns
        ' skip it entirely.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Phase initialisation. 
    ''' </summary>
    ''' <remarks>
    ''' Traditionnellement utilisée pour faire des appels vers d'autres unités
    ''' devant impérativement être dans un état valide. Ces appels étant effectués 
    ''' à la fin.
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFolderInfos2 As Base.Component.FolderInfos
        Dim oPresentation As Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            '------------------------------------------------------ 
            '--   Copie les fichiers 
            '------------------------------------------------------ 
            oFolderInfos = New Base.Component.FolderInfos
            ' The source is Paths.SourceFilePath, and the destination is the Paths default
            ' property indexed by Resources. PreTest and TestComplete resolve the working folder
            ' the same way.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' Exactly one file pair is copied, named by the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before the Open call below, because that call builds its path
            ' from the same destination folder and destination name.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            '------------------------------------------------------ 
            '--   Ouverture des documents faisant suite à la 
            '--   copie des fichiers 
            '------------------------------------------------------ 
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier
            oPresentation = CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The Open call above asks for a writable, titled presentation with a window (ReadOnly
            ' false, Untitled false, WithWindow true). The window is maximised only when Open
            ' returned an object.
            If Not (oPresentation Is Nothing) Then
                ' ActiveWindow is taken to be the window of the presentation just opened, since
                ' Open with a window was the last action on the application.
                CType(My.Component.ApplicationManager.Application, Microsoft.Office.Interop.PowerPoint.Application).ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '------------------------------------------------------ 
            '--   Sauvegarde les propriétés de l'application 
            '------------------------------------------------------ 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            '------------------------------------------------------ 
            '--   Modifie les paramètres de la présentation 
            '------------------------------------------------------ 
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_Init_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinEx
        Finally
            ' Only the local references are cleared here. The presentation itself stays open for
            ' InitComplete, PreTest and Test.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfos2 = Nothing
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when the copy, open and parameter steps all completed without an exception.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Phase initialisation complète.
    ''' </summary>
    ''' <remarks>
    ''' Cette phase est idéale pour modifier les témoins (compteurs de modifications, 
    ''' mise en place de listeners) sur les objets car toutes les 
    ''' initialisations ont été effectuées (même 'indirectes') presque 
    ''' immédiatement (ordre du msg des applications).
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim i As Integer
        ' When no presentation is open, all preparation is skipped without error and the phase
        ' still returns the base InitComplete result.
        Try
            ' on verifie si il y a un document ouvert
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                '------------------------------------------------------ 
                '--   Modifie les paramètres du document par défaut 
                '------------------------------------------------------ 
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                ' The window is set to normal view through ActiveSlide before the outline toggle
                ' command runs.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                '------------------------------------------------------ 
                '--   Désactive l'affichage du volet de l'outline 
                '------------------------------------------------------ 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("OutlineThumbnailsShowHide")

                '------------------------------------------------------ 
                '--   CheckTag
                '------------------------------------------------------ 
                For i = 1 To My.Component.ApplicationManager.Application.ActivePresentation.Slides.Count
                    ' Slides are visited from 1 to Slides.Count, following PowerPoint's 1-based
                    ' collections, so every slide in the file is passed to TagShapes. The tagged
                    ' state is then written to disk by the FileSave command.
                    My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, i, False)
                Next

                '------------------------------------------------------ 
                '--   Save
                '------------------------------------------------------ 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_InitComplete_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' An exception anywhere in the preparation skips this base call, because both catch
        ' branches throw.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Phase de pré-test. 
    ''' </summary>
    Public Overrides Function [PreTest]() As Base.AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing
        Dim oReadyState As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Resource de l'UA pour appel de la methode CheckParamPresentation
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below runs only if the one before it returned Ok. The first state that is
            ' not Ok is returned to the caller, and the base PreTest is never called in that case.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Activation de l'application PowerPoint.
            My.Component.ApplicationManager.Activate()

            'verification du nombre de presentation
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetPresentation receives the full path of the working copy, built exactly as in
            ' Init. The remaining checks work with oPresentation after this call.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verification de la presentation active
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test pour verifier si le tag enable est bien present
            oReadyState = My.Component.PreTest.TagOk(Resources, oPresentation)
            ' Confirms the tags before the slide count is checked, so a file that is missing its
            ' tags is reported through TagOk's state.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verification du nombre de slides
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPresentation, 5)
            ' The 5 matches the five slides that Test reads by fixed index, slides 1 to 5.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_PreTest_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinEx

        Finally
            ' Only the local reference is released. The presentation stays open for Test.
            oPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Returns the base result only after all five checks have passed.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Phase de test.
    ''' </summary>
    Public Overrides Function [Test](ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim oPresentation As Presentation = Nothing
        Dim oPaneView As Pane = Nothing
        ' Used only for the two CheckTag calls per slide in the first loop.
        Dim oTag As New AssignedUnits.Tools.Tag
        Dim sTitle1 As String
        Dim sTitle2 As String
        Dim sTitle3 As String
        Dim sTitle4 As String
        Dim sTitle5 As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result is created before the Try, so every scored return hands back a fresh object.
        ' On an exception the caller still holds this result, but its score and message are unset.
        result = New Interfaces.AssignedUnit.Result
        ' This line sits outside the Try. An error here, for example when no presentation is
        ' active, reaches the caller unwrapped and without the Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation
        Try

            'Ajout de tittres a chacune des slides
            For iSlideIndex As Integer = 1 To 5
                ' Each of slides 1 to 5 needs at least two shapes before Shapes(1) and Shapes(2)
                ' can be read. For example, if slide 3 has one shape, the score is 0, the message
                ' is Html_Response_C, and slides 4 and 5 are not examined.
                If oPresentation.Slides(iSlideIndex).Shapes.Count < 2 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Shape 1 must carry the JALRALOR1 tag and shape 2 the JALRALOR2 tag, as set
                ' by TagShapes in InitComplete. If the learner deleted or replaced a
                ' placeholder, the tag is lost and the attempt fails.
                If oTag.CheckTag(oPresentation.Slides(iSlideIndex).Shapes(1), "JALRALOR1") = False Or oTag.CheckTag(oPresentation.Slides(iSlideIndex).Shapes(2), "JALRALOR2") = False Then
                    ' The condition above uses Or, not OrElse, so both CheckTag calls run even
                    ' when the first one already failed.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Both shapes on a slide must contain text. Either one being empty gives the same
                ' Html_Response_C result as a missing shape or tag.
                If oPresentation.Slides(iSlideIndex).Shapes(1).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Or oPresentation.Slides(iSlideIndex).Shapes(2).TextFrame.HasText = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reading TextRange.Text is safe here only because the loop has already confirmed that
            ' shape 1 exists and has text on all five slides.
            sTitle1 = oPresentation.Slides(1).Shapes(1).TextFrame.TextRange.Text
            sTitle2 = oPresentation.Slides(2).Shapes(1).TextFrame.TextRange.Text
            sTitle3 = oPresentation.Slides(3).Shapes(1).TextFrame.TextRange.Text
            sTitle4 = oPresentation.Slides(4).Shapes(1).TextFrame.TextRange.Text
            sTitle5 = oPresentation.Slides(5).Shapes(1).TextFrame.TextRange.Text

            ' The panes are scanned in order, and the first pane whose view type is outline is
            ' kept for the next checks and for CheckLayout.
            For iPaneIndex As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                If My.Component.ApplicationManager.Application.ActiveWindow.Panes(iPaneIndex).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewOutline Then
                    oPaneView = My.Component.ApplicationManager.Application.ActiveWindow.Panes(iPaneIndex)
                    Exit For
                End If
            Next

            ' Condition de sortie anticipée
            If oPaneView Is Nothing Or My.Component.ApplicationManager.Application.ActiveWindow.SplitVertical = Microsoft.Office.Core.MsoTriState.msoFalse Then

                ' The condition above uses Or, so SplitVertical is read even when no outline pane
                ' was found. Missing that pane, or a window that is not split vertically, scores 0
                ' with Html_Response_A. The checks run in a fixed order: structure failures (C)
                ' come before pane failures (A), which come before layout failures (B).
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' Condition de sortie anticipée
            If Not (CheckLayout(oPaneView, sTitle1, sTitle2, sTitle3, sTitle4, sTitle5)) Then

                ' CheckLayout itself reactivates the original pane and selection before returning.
                ' That view is therefore already restored when this Html_Response_B result is
                ' recorded.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                ' Only this path reaches the final Ok return; every failure path above
                ' returns Ok as well, so Ok here means the attempt was scored, not that it
                ' passed.
                result.Score = 100
                ' HtmlWellDone is a property on Resources, not a key looked up with GetStringValue
                ' like the other messages.
                result.Message = Resources.HtmlWellDone

            End If


        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_Test_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinEx

        Finally
            ' oPaneView is not cleared here, and only the references are released. Nothing in the
            ' presentation is closed.
            oPresentation = Nothing
            oTag = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The trace ends with "Ok" here, while the early returns end with the name of the response
        ' key they chose.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Phase de Testcomplete.
    ''' </summary>
    Public Overrides Function [TestComplete]() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' This single state variable carries each cleanup step's result, and any step that is
            ' not Ok ends the phase early.
            Dim oReadyState As Base.AssignedUnit.ReadyState

            'Resource de l'UA pour appel de la methode CheckParamPresentation
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than Ok stops the normal cleanup. Only None triggers the
            ' forced folder cleanup below.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'S'il y a un probleme de password dans le dossier working lors du closeallFile , on suppose on annule l'operation.
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' When CommonTasks reports None, the working and template folders are
                    ' still cleaned. The original state is returned unless this cleanup itself
                    ' fails, in which case the cleanup's state is returned instead.
                    Dim oReadyState2 As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), resources)
                    If oReadyState2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If

                End If

                ' On this path neither RestoreParamPresentation nor RestoreParamApplication runs,
                ' so the saved user parameters are not put back.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '------------------------------------------------------ 
            '--   Restaure les paramètres de la présentation 
            '------------------------------------------------------ 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            '------------------------------------------------------ 
            '--   reset des fichiers ouverts / actifs 
            '------------------------------------------------------ 
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '------------------------------------------------------ 
            '--   Ferme tous les documents ouverts à la main 
            '------------------------------------------------------ 
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' The result of CloseWorkingFile is not checked. Only CloseOtherFiles can stop the
            ' phase here, and it does so before the application parameters are restored.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '------------------------------------------------------ 
            '--   Restaure les paramètres de l'application 
            '------------------------------------------------------ 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Suppression des fichiers dans les répertoires 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), resources)
            ' The folders are emptied only after the application settings are restored. The
            ' application is quit only if this cleanup returns Ok.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A cleanup state that is not Ok also skips the base TestComplete call.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '------------------------------------------ 
            '---  Quiite l'application pptx 
            '------------------------------------------ 
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_TestComplete_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after the quit step. Any early return above bypasses the base cleanup.
        Return MyBase.TestComplete()

    End Function

    ' Vérifie la disposition du mode plan
    Private Function CheckLayout(ByVal oPaneView As Pane, ByVal sTitle1 As String, ByVal sTitle2 As String, ByVal sTitle3 As String, ByVal sTitle4 As String, ByVal sTitle5 As String) As Boolean

        Dim oApplication As Application
        Dim oSelectionRange As SlideRange = Nothing
        Dim oSlideSelected As SlideRange = Nothing
        Dim oWindowTextRange As TextRange = Nothing

        Dim bChangeView As Boolean = False
        Dim iPaneViewType As PpViewType
        Dim iSelectionSlideIndex As Integer
        Dim sTextpresentation As String = ""

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckLayout")

        Try

            'References
            oApplication = My.Component.ApplicationManager.Application
            '------------------------------------------------------ 
            '--   Réinitialise la vue 
            '------------------------------------------------------ 
            'Verification et enregistrement du type de la vue
            If oApplication.ActiveWindow.ActivePane.ViewType <> PpViewType.ppViewOutline Then
                ' The current view type is remembered, and the change is flagged, so that
                ' ReInitView can bring the original pane back. The outline pane found by Test is
                ' then activated, because SelectAll below must act on outline text.
                iPaneViewType = oApplication.ActiveWindow.ActivePane.ViewType
                bChangeView = True

                oPaneView.Activate()
            End If
            'Enregistrement et verification de l'index de la slide selectionnee
            If oApplication.ActiveWindow.Selection.SlideRange.Count = 1 Then
                ' The slide number is captured only when exactly one slide is selected. Otherwise
                ' iSelectionSlideIndex keeps its default of 0.
                iSelectionSlideIndex = oApplication.ActiveWindow.Selection.SlideRange.SlideNumber
            End If

            ' The user's slide selection is saved before SelectAll replaces it, and every
            ' non-exception exit hands it back to ReInitView.
            oSelectionRange = oApplication.ActiveWindow.Selection.SlideRange

            'Capture de tout le texte de toutes les slides.
            oApplication.CommandBars.ExecuteMso("SelectAll")

            ' After SelectAll in the outline pane, these two reads capture the selected text and
            ' the selected slides for the checks below.
            oWindowTextRange = oApplication.ActiveWindow.Selection.TextRange
            oSlideSelected = oApplication.ActiveWindow.Selection.SlideRange

            'Vérification du texte sélectionné
            If Not (oWindowTextRange Is Nothing) Then
                ' Only text counts of 1 or 5 are accepted. For example, a count of 3 fails
                ' immediately after the view has been restored.
                If (oWindowTextRange.Count <> 1) And (oWindowTextRange.Count <> 5) Then
                    ReInitView(oSelectionRange, bChangeView, iPaneViewType)
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", Boolean.FalseString)
                    Return False
                Else
                    For iSlideIndex As Integer = 1 To 5
                        ' Items 1 to 5 of the selected slides must be slides numbered 1 to 5, in
                        ' that order. A selection holding fewer items raises an error on Item,
                        ' which the catch below wraps with the CheckLayout error number.
                        If oSlideSelected.Item(iSlideIndex).SlideNumber <> iSlideIndex Then
                            ReInitView(oSelectionRange, bChangeView, iPaneViewType)
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", Boolean.FalseString)
                            Return False
                        End If
                    Next

                    If oWindowTextRange.Count = 1 Then
                        ' Builds the expected outline text from the five titles, each followed by
                        ' a carriage return, including a trailing one after the last title. For
                        ' example, titles A, B, C, D and E give "A\rB\rC\rD\rE\r". The comparison
                        ' ignores case through ToLower, and the text is compared only when the
                        ' count is 1. A count of 5 passes on the slide-order check alone.
                        sTextpresentation = sTitle1 & vbCr & sTitle2 & vbCr & sTitle3 & vbCr & sTitle4 & vbCr & sTitle5 & vbCr
                        If sTextpresentation.ToLower <> oWindowTextRange.Text.ToLower Then
                            ReInitView(oSelectionRange, bChangeView, iPaneViewType)
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", Boolean.FalseString)
                            Return False
                        End If
                    End If
                End If
            Else
                ' No selected text at all is treated as a layout failure.
                ReInitView(oSelectionRange, bChangeView, iPaneViewType)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", Boolean.FalseString)
                Return False
            End If

            ' ReInitView runs before every return inside the Try. If an exception is thrown, the
            ' view and selection are left as SelectAll made them.
            ReInitView(oSelectionRange, bChangeView, iPaneViewType)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout", Boolean.TrueString)
            Return True

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_CheckLayout_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw WinEx
        Finally
            ' oSelectionRange is not cleared here, and only these three references are released.
            oApplication = Nothing
            oWindowTextRange = Nothing
            oSlideSelected = Nothing
        End Try

    End Function

    ' Réinitialise la Vue
    Private Sub ReInitView(ByVal oSelectRange As SlideRange, ByVal bChangeView As Boolean, ByVal iViewType As Integer)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ReInitView")

        Try
            ' Reselects the slides saved before SelectAll, undoing the select-all done by
            ' CheckLayout.
            oSelectRange.Select()

            ' Only when CheckLayout switched away from another view does the original pane get
            ' reactivated. The stored PpViewType arrives as an Integer, and the first pane with
            ' that type is activated. If no pane matches, the outline pane stays active.
            If bChangeView Then
                For iPane As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                    If My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iPane).ViewType = iViewType Then
                        My.Component.ApplicationManager.Application.ActiveWindow.Panes.Item(iPane).Activate()
                        Exit For
                    End If
                Next

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ReInitView")
            Throw
        Catch ex As Exception
            Dim WinEx As New WindowsApplicationException("Une erreur est survenue durant la fonction ReInitView", ex)
            ' Like the phase methods, a WindowsApplicationException passes through unchanged, and
            ' any other error is wrapped with this method's own error number.
            WinEx.ErrorNumber = CType(enuExceptionNumber.AU2x4213_ReInitView_Error, Integer)
            System.Diagnostics.Trace.TraceError("Error : " & WinEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ReInitView")
            Throw WinEx
        Finally
            'Assignation des composants 
            oSelectRange = Nothing
        End Try

        ' Reached only when reselection and pane activation succeed. Failures leave through one of
        ' the catch branches, each of which also ends the trace.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ReInitView")
    End Sub

#End Region

#Region " Agent "

    ' Identification
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

End Class
