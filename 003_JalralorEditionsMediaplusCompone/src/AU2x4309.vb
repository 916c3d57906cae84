''' <summary>
''' Grades a PowerPoint exercise through the staged lifecycle inherited from the assigned-unit
''' manager: PreInit, Init, InitComplete, PreTest, Test, then TestComplete. PreInit checks
''' readiness, empties the template folder and saves the user's application settings into
''' pioUserParameters. Init copies the exercise file into the working folder and opens it, and
''' InitComplete tags slide 1 and saves. PreTest checks that the working presentation is still
''' usable, and Test inspects one tagged shape on slide 1 to set a score of 0 or 100 with a message.
''' TestComplete restores the saved settings and closes files, so the field filled in PreInit must
''' exist before Init and TestComplete run.
''' </summary>
Friend Class AU2x4309
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables privées"

    ''' <summary>
    ''' Filled by PreInit, passed to Init's presentation setup and final tasks, and restored in
    ''' TestComplete. It stays Nothing if PreInit returned early or threw before its last step.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters

#End Region

#Region "Enum"

    '-----------------------------------------------------------------------------------------------
    ' Enumeration propre à l'unité affectée
    '-----------------------------------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value and the others follow in steps of one, so
        ''' the numbers run from 2031535 for PreInit to 2031540 for TestComplete. Each phase's catch
        ''' block stamps its own number on wrapped exceptions.
        ''' </summary>
        AU2x1309_PreInit_Error = 2031535
        AU2x1309_Init_Error
        AU2x1309_InitComplete_Error
        AU2x1309_PreTest_Error
        AU2x1309_Test_Error
        AU2x1309_TestComplete_Error

    End Enum
#End Region

#Region "Guid"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Every phase reads the folder set through this property, and reads and writes go straight to
    ''' pioPaths. Elsewhere Paths(Resources) indexes the returned object with the resources to get
    ''' the working folder, and FullTemplatePath gives the template folder.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

    ''' <summary>
    ''' Each check returns its non-Ok state at once, so later steps are skipped. If the install
    ''' check fails, the template folder is left untouched and the user settings are not saved.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace de l'entrée dans la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim ouiReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' The ready state from the install check decides whether anything on disk is changed
            ' at all.
            ouiReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return ouiReadyState

            End If

            ' Detruit le contenu du répertoire contenant les fichiers à envoyer à l'élève
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' The template folder is emptied before this dialog check, so a return caused by an
            ' open dialog still leaves that folder emptied.
            ouiReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)

            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                'Stop l'init et verifi qu'il n'y est pas une boite de dialogue
                Return ouiReadyState

            End If

            'Tâches courantes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde les paramètres utilisateur Powerpoint
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oExceptionJalralor As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace. Exceptions that are already this
            ' project type pass through without being wrapped again, so the error number set
            ' deeper down is kept.
            Throw
        Catch exp As Exception
            ' Any other exception is wrapped with the original as its inner exception, given this
            ' phase's number and logged before it is thrown. The exit trace is written on every
            ' path out of the method, because FinTrace comes before each Return and Throw.
            Dim oExceptionJalralor As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            oExceptionJalralor.ErrorNumber = enuExceptionNumber.AU2x1309_PreInit_Error
            Trace.TraceError("Error : " & oExceptionJalralor.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExceptionJalralor
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Once this class's own steps pass, the final ready state comes from the base
        ' implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies one file from the source folder into the working folder, renaming it on the way, then
    ''' opens that copy so later phases work on it rather than on the source.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFiles As Client.Plugin.Base.Component.FileInfos
        Dim oFolders, oFoldersTemplate As Client.Plugin.Base.Component.FolderInfos

        Dim ioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            'Copy files
            oFolders = New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source file path into the working folder that PreTest and
            ' TestComplete use again later.
            oFolders.SourceFolder = Paths.SourceFilePath
            oFolders.DestinationFolder = Paths(Resources)

            ' Holds a single pair: the source file name and the destination file name from the
            ' resources. The same destination name is used to build the path to open here and in
            ' PreTest.
            oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolders.FileInfosList.Add(oFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)

            'Ouverture de la présentation
            My.Component.ApplicationManager.Application.Activate()
            ' The destination folder and file name are combined and made absolute before opening.
            ' The fourth argument to Presentations.Open is WithWindow, so the presentation opens
            ' in a visible window that can then be maximized.
            ioPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), , , Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when Open returned a presentation.
            If Not ioPresentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Modification des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch oExceptionJalralor As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim oExceptionJalralor As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            oExceptionJalralor.ErrorNumber = enuExceptionNumber.AU2x1309_Init_Error
            Trace.TraceError("Error : " & oExceptionJalralor.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oExceptionJalralor
        Finally
            ' Runs on success and on failure and only drops the local references. It does not
            ' close the opened presentation.
            oFolders = Nothing
            oFiles = Nothing
            oFoldersTemplate = Nothing

            ioPresentation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' When no presentation is open, every step is skipped and the base result is still returned
    ''' without error.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation
                My.Component.InitComplete.CommonTasks(myPresentation)

                ' Switches to normal view on slide 1, the only slide Test later inspects.
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)                                        ' Va sur la Slide 1 en mode normal

                ' Tags the shapes of slide 1 in the active presentation, and the save that follows
                ' runs only after this tagging.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                ' Sauvegarde de la présentation de travail pendant l'initialisation
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If
        Catch oExceptionJalralor As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim oExceptionJalralor As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            oExceptionJalralor.ErrorNumber = enuExceptionNumber.AU2x1309_InitComplete_Error
            Trace.TraceError("Error : " & oExceptionJalralor.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExceptionJalralor
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a chain of gates, and the first one that is not Ok is returned. If all pass, the base
    ''' PreTest result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim ouiReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' The common tasks run first, and their failure stops the phase before the application
            ' is activated.
            ouiReadyState = My.Component.PreTest.CommonTasks(Resources)

            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return ouiReadyState

            End If

            ' Place la présentation en mode actif
            My.Component.ApplicationManager.Activate()

            '    ReadyState controlé dans la fonction GetPresentation
            ouiReadyState = My.Component.PreTest.GetPresentation(Resources, ioPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' ioPresentation starts as Nothing and is given to GetPresentation before the later
            ' checks receive the same variable, so GetPresentation must stay ahead of them.
            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ainsi si me test n'est pas Ok, je sors tout de suite
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return ouiReadyState

            End If

            ' Présence de la Slide présentation active
            ouiReadyState = My.Component.PreTest.IsPresentationActive(Resources, ioPresentation)

            ' The active-presentation check runs before the tag and slide checks, which work on
            ' the same presentation.
            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return ouiReadyState

            End If

            ' ------------------------------------------------------------------------------------------
            ' CheckTag, if false we stop the process.
            ' ------------------------------------------------------------------------------------------
            ouiReadyState = My.Component.PreTest.TagOk(Resources, ioPresentation)

            ' The tag check comes before the slide check, and a failure here returns before
            ' SlidesOk is called.
            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                ' Stop le pré test et fait le réglage si il manque quelque chose pour que cela soit bon.
                Return ouiReadyState

            End If

            ' SlidesOk is the last gate before the base implementation decides the outcome.
            ouiReadyState = My.Component.PreTest.SlidesOk(Resources, ioPresentation, 4)

            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then


                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                ' Stop le pré test et fait le réglage si il manque quelque chose pour que cela soit bon, sinon regarde la réponse et la fait
                Return ouiReadyState

            End If
        Catch oExceptionJalralor As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim oExceptionJalralor As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            oExceptionJalralor.ErrorNumber = enuExceptionNumber.AU2x1309_PreTest_Error
            Trace.TraceError("Error : " & oExceptionJalralor.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExceptionJalralor

        Finally
            ' Drops the local reference on every exit, including the early returns inside the Try.
            ioPresentation = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the shape named by Var_TagRectangle on slide 1. The first failing check sets Score to
    ''' 0 and a matching message, then returns Ok, so the ready state only says that grading ran
    ''' while the grade itself is in result. For example, a rectangle with a visible 3-point solid
    ''' line fails at the dash check with Html_Response_D.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
    
        Dim TagShapeIndex As Integer
        Dim ioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oShapeState As Tools.Tag.ShapeState
        Dim oTag As New Tools.Tag

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is always replaced first, so the caller never sees a Result left over from a
        ' previous call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' This read comes before the Try, so an exception thrown here is not wrapped or traced by
        ' the handlers below.
        ioPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            ' Looks up the tagged shape on slide 1 by the name from Var_TagRectangle. The returned
            ' state carries its index, whether it is missing and its level.
            oShapeState = oTag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagRectangle"), True)

            ' Every later Shapes() lookup uses this index, and they all run only after the
            ' missing-shape and level checks have passed.
            TagShapeIndex = oShapeState.ShapeIndex

            ' Si la formeest absente alors stop bouton réponse
            ' --------------------------------------------------------------------
            If oShapeState.LessShape = True Then

                ' A missing shape ends grading at once with Html_Response_A, before any shape
                ' property is read.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Vérification de hiérarchie de la slide
            ' --------------------------------------------------------------------
            If oShapeState.ShapeLevel > 0 Then

                ' Any level above 0 is rejected with Html_Response_Z. Only a shape at level 0
                ' reaches the property checks.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_Z")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_Z")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' ------------------------------------------------------------------------------------------

            '=== type de la forme =================
            If ioPresentation.Slides(1).Shapes(TagShapeIndex).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle Then

                ' The shape must be an autoshape rectangle, and any other autoshape type gives
                ' Html_Response_E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            '=== Transparence du trait =================

            If ioPresentation.Slides(1).Shapes(TagShapeIndex).Line.Transparency = 1 Then

                ' A transparency of exactly 1 is a fully transparent, invisible line and gives
                ' Html_Response_B. Any value below 1 passes this check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            '=== Epaisseur du trait =================
            If ioPresentation.Slides(1).Shapes(TagShapeIndex).Line.Weight <> 3 Then

                ' The weight is compared exactly with 3 points, so both 2.5 and 3.5 give
                ' Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            '=== Type du trait =================
            If ioPresentation.Slides(1).Shapes(TagShapeIndex).Line.DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSysDash Then

                ' Only the msoLineSysDash style passes. A solid line or any other dash style gives
                ' Html_Response_D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' This line is reached only when every check above has passed, which is the only way
            ' to get a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oExceptionJalralor As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim oExceptionJalralor As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            oExceptionJalralor.ErrorNumber = enuExceptionNumber.AU2x1309_Test_Error
            Trace.TraceError("Error : " & oExceptionJalralor.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExceptionJalralor
        Finally
            ' Only the local references are released. The presentation stays open for
            ' TestComplete.
            ioPresentation = Nothing
            oShapeState = Nothing
            oTag = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' A full pass returns Ok directly rather than calling the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: common tasks, restoring the presentation settings, closing the
    ''' working file, closing other presentations, restoring the application settings, closing every
    ''' file in the working and template folders, and finally the quit step. A failure at any gate
    ''' returns at once and skips every step after it.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim ouiReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' --------------------------------------------------------------------
            '              Tâches courantes
            ' --------------------------------------------------------------------

            ouiReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' On None, every file in the working and template folders is closed before
            ' returning. Any other non-Ok state returns with the files left as they are and the
            ' user settings not restored.
            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If ouiReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' --------------------------------------------------------------------
                    '              Fermer tous les fichiers
                    ' --------------------------------------------------------------------
                    ' Stop les tâches récurrentes (affichage boite de dialogue) et que le client ne désire pas les corrigées
                    ' lors de la lecture du livre. Donc, il faut fermer toutes les applications Powerpoint actives.
                    Dim ouiCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

                    ' If closing the folder files fails, that failure is returned instead of the
                    ' None state from the common tasks.
                    If ouiCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return ouiCloseReadyState

                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the None state after a successful close, or any other non-Ok state
                ' straight away.
                Return ouiReadyState

            End If

            ' Restaure les paramètres utilisateur de la présentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' --------------------------------------------------------------------
            '              Fermer le fichier de travail
            ' --------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' --------------------------------------------------------------------
            '              Ferme toutes les autres fichiers présentations
            ' --------------------------------------------------------------------
            ouiReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If other presentations cannot be closed, the application settings are not restored
            ' and the folder files stay open.
            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ouiReadyState

            End If

            ' Restaure les paramètres utilisateur de Powerpoint
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' --------------------------------------------------------------------
            '              Fermer tous les fichiers
            ' --------------------------------------------------------------------
            ouiReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            ' Only after this last close succeeds does the quit step run and the base TestComplete
            ' result come back.
            If ouiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ouiReadyState

            End If

            ' --------------------------------------------------------------------
            '              Tâche finale
            ' --------------------------------------------------------------------
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch oExceptionJalralor As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim oExceptionJalralor As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            oExceptionJalralor.ErrorNumber = enuExceptionNumber.AU2x1309_TestComplete_Error
            Trace.TraceError("Error : " & oExceptionJalralor.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExceptionJalralor
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base implementation decides the final ready state once all cleanup has succeeded.
        Return MyBase.TestComplete()

    End Function

End Class
