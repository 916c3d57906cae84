' Drives one PowerPoint exercise through the lifecycle defined by the base Manager. PreInit checks
' PowerPoint and saves the user's application settings, Init copies the exercise file into the
' work folder and opens it, and InitComplete prepares and saves it. PreTest checks that the
' working presentation is ready, Test grades whether the learner's slide show of the working file
' is on slide 3, and TestComplete restores settings and closes files. pioUserParameters carries
' the saved settings from PreInit through Init to TestComplete, so PreInit has to run first. Each
' phase returns early with the first non-Ok ReadyState and otherwise hands over to the base
' implementation; a WindowsApplicationException passes through unchanged, while any other
' exception is traced and wrapped with that phase's number from enuExceptionNumber.
#Region "Option"
Option Strict On
Option Explicit On
#End Region
#Region "Imports"
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp
#End Region

Partial Friend Class AU2x4117

    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette énumération contient la liste de tous les numéros d'erreurs possibles dans cette classe
    ''' </summary>
    ''' <remarks>La valeur numérique de l'erreur ne peut pas dépasser 7 chiffres.</remarks>
    ''' -----------------------------------------------------------------------------
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Each method that wraps foreign exceptions has its own code here. The values run
        ''' consecutively from 2031439 and each has seven digits, the limit stated in the remark
        ''' above, so a new code should continue the sequence without going past seven digits.
        ''' </summary>
        AU2x1117_PreInit_Error = 2031439
        AU2x1117_Init_Error = 2031440
        AU2x1117_InitComplete_Error = 2031441
        AU2x1117_PreTest_Error = 2031442
        AU2x1117_Test_Error = 2031443
        AU2x1117_TestComplete_Error = 2031444
        AU2x1117_SlideShowOK_Error = 2031445
        AU2x1117_IsPresentationActive117_Error = 2031446

    End Enum

#End Region

#Region "Fields"

    ' Conservera certaines infos de l'utilisateur 
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so that callers get the Component.Paths type. Both accessors go
    ''' through the inherited pioPaths field, so this class and the base see the same object, and
    ''' the CType fails at run time if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public functions"

    ''' <summary>
    ''' Runs the pre-initialisation checks in order and stops at the first one that is not Ok,
    ''' returning its state without calling MyBase.PreInit. The template folder is emptied only
    ''' after PowerPoint is known to be installed.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Contrôle l'installation de Powerpoint 
            Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' Vide le folder Template avant de copier les fichiers (évite de se faire piéger par le client lorsqu'il enregistre) 
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(resources))

            ' Vérifie les fenêtres non fermées 
            oResult = My.Component.PreInit.IsDialogBoxClosed(resources)
            ' By the time a dialog left open stops the phase here, the template folder has already
            ' been emptied, so running PreInit again empties it a second time.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            ' Tâches standard 
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)

            ' Sauvegarde les paramètres de l'utilisateur (données du formulaire utilisateur) 
            pioUserParameters = My.Component.PreInit.SaveParamApplication(resources)

        Catch ex As Common.Exceptions.WindowsApplicationException

            ' This exception already carries an error number from deeper code, so it is rethrown
            ' as is rather than wrapped a second time.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Any other exception gets this phase's own number, so the caller can tell which phase
            ' failed.
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x1117_PreInit_Error)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAppEx

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise source file into the work folder under the destination name and opens
    ''' that copy, not the source, in PowerPoint. It then records presentation settings into
    ''' pioUserParameters, which PreInit must already have filled.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderAutoCorrectInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Fichiers à copier dans le répertoire Work 
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(resources) is the work folder. PreTest and TestComplete use the same
            ' expression to find the copied file, so all three have to agree.
            oFolderInfos.DestinationFolder = Paths(resources)

            ' Ajoute le fichier dans la collection 
            oFileInfos = New Client.Plugin.Base.Component.FileInfos( _
                   resources.GetStringValue("File_SourceName_1"), _
                   resources.GetStringValue("File_DestinationName_1") _
                   )
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' FileCopy handles every entry in FileInfosList; here the list holds only the single
            ' exercise file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Ouvre les fichiers 
            My.Component.ApplicationManager.Application.Activate()

            ' Ouvre le fichier 1;1 
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open( _
                IO.Path.GetFullPath(IO.Path.Combine( _
                oFolderInfos.DestinationFolder, _
                resources.GetStringValue("File_DestinationName_1") _
                )))

            ' Affiche le fichier
            If Not oPresentation Is Nothing Then
                ' Minimises whichever window is active after Open, which is the newly opened
                ' presentation. When Open yields Nothing this step is skipped, but the settings
                ' and final tasks below still run.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMinimized
            End If

            ' Sauvegarde les paramètres de l'utilisateur ( données du formulaire utilisateur ) 
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Effectue les tâches standards
            My.Component.Init.FinalTasks(resources, Paths, pioUserParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x1117_Init_Error)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "Init")
            Throw oAppEx

        Finally

            ' Libère la mémoire
            oFolderInfos = Nothing
            ' These assignments run on every exit, including the rethrows above, and only drop
            ' local references.
            oFileInfos = Nothing
            oFolderAutoCorrectInfos = Nothing
            oPresentation = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on whatever presentation is active. It marks its shapes and then saves it through the
    ''' FileSave command, which writes the copy opened by Init in the work folder. With no
    ''' presentation open it does nothing and still falls through to MyBase.InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Sélectionne la première slide de la présentation 
                My.Component.InitComplete.ActiveSlide( _
                Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 2, True)

                ' Ajout du numéro de page 
                ' Paramétrage des objets TagList
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)

                ' Parcourt les étiquettes et place le pointeur souris dessus.
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

                ' Sauvegarde le fichier dans le répertoire Work 
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x1117_InitComplete_Error)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oAppEx

        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks, in order, the PowerPoint version, that the copied working file is open, that it is
    ''' the active presentation and its slide count, returning the first state that is not Ok.
    ''' oPresentation is passed to GetPresentation to receive the presentation at the work-folder
    ''' path and is then handed to the later checks.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Vérifie la version de Powerpoint
            Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Affiche l'application
            My.Component.ApplicationManager.Activate()

            ' Récupère le Presentation de travail 
            oResult = My.Component.PreTest.GetPresentation(resources, oPresentation, IO.Path.GetFullPath(IO.Path.Combine(Paths(resources), resources.GetStringValue("File_DestinationName_1"))))
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Contrôle que le Presentation de travail et actif 
            oResult = IsPresentationActive117(resources, oPresentation)
            ' IsPresentationActive117 also passes when any slide show window is open, so the
            ' learner may already be presenting when PreTest runs.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Controle le nombre de slides 
            oResult = My.Component.PreTest.SlidesOk(resources, oPresentation, 5)
            ' SlidesOk receives the working presentation and 5 and returns its own state, which is
            ' passed back unchanged when it is not Ok.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x1117_PreTest_Error)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAppEx

        Finally

            'Libère la mémoire 
            oPresentation = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades by elimination and returns an Ok ReadyState on every grading path, leaving the
    ''' outcome in result. The score is 0 with message A when no slide show is running, C when no
    ''' running show belongs to the working file, D when the active presentation is not the working
    ''' file, and B when the working file's show is not on slide 3 or has ended. Otherwise the score
    ''' is 100: for example, a show on slide 3 scores 100, while one on slide 2 gets B.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        DebutTrace(Me.GetType.ToString, "Test")

        ' Initialise result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        ' This read sits before the Try, so an exception from it is neither traced by FinTrace nor
        ' wrapped with the Test error number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try

            If My.Component.ApplicationManager.Application.SlideShowWindows.Count = 0 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' SlideShowOK rescans every slide show window on each call, and this method calls it
            ' again further down, so each call repeats the search.
            If Me.SlideShowOK Is Nothing Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Both forms of the name are tried, as in SlideShowOK, so a name that lacks the AppExt
            ' suffix still matches. D is returned only when neither form equals the destination
            ' name; And evaluates both sides.
            If Not oPresentation.Name.ToLower = resources.GetStringValue("File_DestinationName_1").ToLower _
                And Not oPresentation.Name.ToLower & resources.GetBaseStringValue("AppExt") = resources.GetStringValue("File_DestinationName_1").ToLower Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                Try
                    ' Any exception while reading the current slide, including one thrown by
                    ' SlideShowOK, is caught below and graded from the show's state instead of
                    ' failing the whole test.
                    If SlideShowOK.View.Slide.SlideNumber <> 3 Then

                        result.Score = 0
                        result.Message = resources.GetStringValue("Html_Response_B")
                        FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Catch ex As Exception

                    ' A show that has reached its end is graded B, like a wrong slide, and any
                    ' other failure to read the slide is graded D. SlideShowOK is called again
                    ' here, so an exception from it leaves this inner Catch and reaches the outer
                    ' handlers.
                    If SlideShowOK.View.State = Microsoft.Office.Interop.PowerPoint.PpSlideShowState.ppSlideShowDone Then
                        result.Score = 0
                        result.Message = resources.GetStringValue("Html_Response_B")
                        FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    Else
                        result.Score = 0
                        result.Message = resources.GetStringValue("Html_Response_D")
                        FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If

                End Try

            End If

            ' This point is reached only when the working file's show is running, the active
            ' presentation is the working file and the current slide number is 3.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x1117_Test_Error)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "Test")
            Throw oAppEx

        Finally

            'Libère la mémoire 
            oPresentation = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the setup, stopping at the first step that is not Ok. The presentation settings saved
    ''' in Init are restored while the working file is still open, then that file and other open
    ''' files are closed. After that, the application settings saved in PreInit are restored, and a
    ''' final check confirms that nothing under the work and template folders is still open.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Vérifie la version de Powerpoint
            Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(resources)
            ' A None state first closes any files left in the work and template folders.
            ' That close result is returned if it is not Ok; otherwise the original state is
            ' returned.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Vérifie que l'exercice est fermé 
                If oResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.FullTemplatePath(resources), resources)
                    If oCloseResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Restaure les paramètres de l'utilisateur 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            ' Ferme le fichier
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            ' Ferme tous les fichiers ouverts autre que Work 
            oResult = My.Component.TestComplete.CloseOtherFiles(resources)
            ' A non-Ok result here returns before RestoreParamApplication, so the application
            ' settings saved in PreInit are not restored on this path.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Restaure les paramètres de l'utilisateur 
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Vérifie que l'exercice est fermé 
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.FullTemplatePath(resources), resources)
            ' This repeats the check that the None branch above also makes, so both routes require
            ' the work and template folders to have no open files.
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' This runs only after every closing step has returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x1117_TestComplete_Error)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAppEx

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private Functions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Vérifie que le Presentation de travail est actif
    ''' </summary>
    ''' <param name="resources">Classe contenant les propriétés de l'AU</param>
    ''' <param name="oPresentation">Objet Microsoft.Office.Interop.PowerPoint.Presentation renvoyé par Powerpoint et contenant le Presentation de travail</param>
    ''' -----------------------------------------------------------------------------
    Private Function IsPresentationActive117(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The message content is built even on the Ok path, but it is returned inside the
        ' ReadyState only when the warning applies.
        Dim oMessageInfosContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        DebutTrace(Me.GetType.ToString, "IsPresentationActive117")

        ' The warning applies only when the given presentation is not the active one and no slide
        ' show window is open. Any running slide show, even one of another file, lets the check
        ' pass.
        Try

            ' Vérifie que le Presentation de travail à bien le focus
            If Not oPresentation.Equals(My.Component.ApplicationManager.Application.ActivePresentation) And My.Component.ApplicationManager.Application.SlideShowWindows.Count = 0 Then

                ' Message à afficher 
                With oMessageInfosContent
                    .Message = resources.GetStringValue("General_Message_A")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                FinTrace(Me.GetType.ToString, "IsPresentationActive117", "ShowDialogAndWaitForManualAction")
                ' The message travels inside the ReadyState so that the caller can display it.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageInfosContent)

            End If

            FinTrace(Me.GetType.ToString, "IsPresentationActive117", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Common.Exceptions.WindowsApplicationException

            FinTrace(Me.GetType.ToString, "IsPresentationActive117")
            Throw

        Catch ex As Exception

            ' Exception renvoyée
            Dim oAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de l'état actif du Presentation de travail", ex)

            ' Trace l'erreur
            Trace.TraceError("Error : " & oAppEx.ToString)

            oAppEx.ErrorNumber = enuExceptionNumber.AU2x1117_IsPresentationActive117_Error
            FinTrace(Me.GetType.ToString, "IsPresentationActive117")
            Throw oAppEx

        End Try

    End Function

#End Region

End Class
