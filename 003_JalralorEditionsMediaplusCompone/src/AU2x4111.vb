''' <summary>
''' Runs one PowerPoint exercise through the base manager's lifecycle: PreInit, Init, InitComplete,
''' PreTest, Test and TestComplete are each overridden here, and each hands over to the base
''' implementation only after its own steps succeed. PreInit fills pioUserParameters, Init passes it
''' on to the presentation setup, and TestComplete later restores from it, so PreInit has to run
''' before the others. Init copies the source file into the destination folder and opens the copy,
''' InitComplete selects slides 3 and 4 and saves, PreTest checks the open presentation and its
''' slide count, and Test scores the slide order by reading slide tags. Every method brackets its
''' work with trace start and end calls. Every method also wraps unexpected exceptions in a
''' WindowsApplicationException that carries its own enuExceptionNumber value, while a
''' WindowsApplicationException that is already thrown passes through unchanged.
''' </summary>
Friend Class AU2x4111
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Members variables"
    ''' <summary>
    ''' Set only by PreInit from SaveParamApplication. Init, InitComplete's save and both
    ''' TestComplete restore calls read it afterwards, so if PreInit never reached that assignment,
    ''' those calls receive Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters
    Private iStartTag As Integer
#End Region

#Region " Public Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
           
        End Get
    End Property

#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The getter converts it with CType, so reading
    ''' fails with an InvalidCastException if pioPaths holds an object of another type.
    ''' Paths(Resources) gives the folder the working copy is copied to and read from, and
    ''' FullTemplatePath(Resources) gives the template folder.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Sub PreInit"
    ''' <summary>
    ''' Each check returns a ReadyState. Any state other than OK is returned at once, as a new
    ''' ReadyState with the same state and message box, and the remaining steps are skipped.
    ''' FinTrace is called on every early return and in every catch block, so each DebutTrace for
    ''' PreInit gets exactly one matching end trace.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérification ques que les applications Html et Powerpoint sont installées
            With My.Component.PreInit.isApplicationInstalled(Me.Resources)
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            'Vidange du répertoire Template
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' CETTE VERIFICATION EST OBLIGATOIRE CAR CERTAINE APPLICATIONS UTILISES
            ' EN INTEROP UTILISE DES FONCTIONS REFLECTION (Methode activate)
            ' QUI CREE UN COMPORTEMNET INATTENDUE
            With My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
                ' Runs after the template folder has been emptied, so a non-OK result here returns
                ' with that folder already cleared but with no user parameters saved.
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            ' Enchainement des tâches courante de la PreInit en fonction de l'unité assignée
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Enchainement des tâches de la PreInit spécifique l'unité assignée
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException raised by a helper keeps its own error number and is
            ' rethrown as is. Only other exception types are wrapped in the next handler.
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, and AU2x4111_PreInit_Error
            ' marks the phase for anyone reading the log written just below.
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            fde.ErrorNumber = enuExceptionNumber.AU2x4111_PreInit_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw fde
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned OK and no exception occurred. From here the base
        ' class decides the final state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Sub Init"

    ''' <summary>
    ''' Copies one file, named by the resource keys File_SourceName_1 and File_DestinationName_1,
    ''' from Paths.SourceFilePath into Paths(Resources), then opens the copy in PowerPoint. The path
    ''' passed to Open is rebuilt from the same folder and key, and PreTest builds the same path
    ''' again, so these three must stay consistent.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim piofolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim piofileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim piofolderInfosList As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            piofolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            piofolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest looks for the presentation in this same folder, so changing the destination
            ' here without changing PreTest would make GetPresentation look in the wrong place.
            piofolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            piofileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            piofolderInfos.FileInfosList.Add(piofileInfos)
            ' The copy has to finish before Presentations.Open below, which reads the destination
            ' file.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(piofolderInfos)


            ' Enchainement des tâches de la Init spécifique l'unité assignée

            ' Ouverture du fichier
            My.Component.ApplicationManager.Application.Activate()
            ' In Presentations.Open the flags are ReadOnly, Untitled and WithWindow. False, False,
            ' True opens the copy as editable, keeps its file name so FileSave in InitComplete
            ' writes back to it, and gives it a visible window that ActiveWindow can reach.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(piofolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), _
                                                                            Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                            Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                            Microsoft.Office.Core.MsoTriState.msoTrue)
            ' Maximisation de la fenetre
            If Not (oPresentation Is Nothing) Then
                ' Runs only when Open returned an object. It maximizes ActiveWindow, the window of
                ' whichever presentation PowerPoint treats as active at that moment.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' Enchainement des tâches de la Init spécifique l'unité assignée
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)


            ' Enchainement des Init communes l'unité assignée
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)


        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            fde.ErrorNumber = enuExceptionNumber.AU2x4111_Init_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw fde
        Finally
            ' The locals are cleared whether Init succeeds or throws. Dropping these references
            ' does not close the presentation, which stays open in PowerPoint.
            piofolderInfos = Nothing
            piofileInfos = Nothing
            piofolderInfosList = Nothing
            oPresentation = Nothing
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Only reached when copy, open and both setup calls succeeded. The base class result
        ' becomes Init's result.
        Return MyBase.Init()
    End Function

#End Region

#Region "Sub InitComplete"

    ''' <summary>
    ''' With no presentation open it only traces and defers to the base. Otherwise it runs the
    ''' common tasks on the active presentation, then moves the focus to the thumbnail pane and
    ''' selects slides 3 and 4. Finally it switches to Normal view and saves, so the learner starts
    ''' from that selection.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            ' This guard keeps the code from reading ActivePresentation while no presentation is
            ' open, for example if the learner already closed the file; in that case every step
            ' below is skipped.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

                'Enchainement des tâches courantes de la Init
                My.Component.InitComplete.CommonTasks(oPresentation)

                ' Place le focus sur le volet des miniatures
                For iPane As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWindow.Panes.Count
                    ' Panes are numbered from 1 in the PowerPoint object model. The loop stops at
                    ' the first thumbnail pane. If there is none, no pane is activated and the
                    ' slide selection below still runs.
                    If My.Component.ApplicationManager.Application.ActiveWindow.Panes(iPane).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewThumbnails Then
                        ' The pane is activated before the selection so the selected range applies
                        ' to the thumbnails rather than to the slide editing pane.
                        My.Component.ApplicationManager.Application.ActiveWindow.Panes(iPane).Activate()
                        Exit For
                    End If
                Next
                ' Et sélectionne les diapo
                My.Component.ApplicationManager.Application.ActivePresentation.Slides.Range(New Object() {3, 4}).Select()
                ' Passage en mode Normal
                My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal

                ' ExecuteMso runs PowerPoint's built-in FileSave command as if the learner had
                ' clicked Save. The selection and view set above are already in place when it
                ' runs.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)

            fde.ErrorNumber = enuExceptionNumber.AU2x4111_InitComplete_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw fde
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Sub PreTest"
    ''' <summary>
    ''' Runs five gates in a fixed order: common tasks, GetPresentation, IsPresentationActive, TagOk
    ''' and Slides111Ok. It returns on the first state that is not OK. oPresentation starts as
    ''' Nothing, is passed to GetPresentation first and then reused by the three later gates, so
    ''' GetPresentation must stay ahead of them.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Enchainement des Pré-tests de la classe de base
            With My.Component.PreTest.CommonTasks(Me.Resources)
                ' A non-OK state from the common pre-test tasks stops PreTest before PowerPoint is
                ' activated or the presentation is looked up.
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With
            
            ' Enchainement des tâches de la PreTest spécifique l'unité assignée
            My.Component.ApplicationManager.Activate()
            'Dans le cas ou il y a un pre travail qui doit être vérifié
            'elle empeche le déroulement de la méthode test
            With My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
                ' GetPresentation receives the full path of the working copy, built the same way
                ' as in Init from Paths(Resources) and File_DestinationName_1.
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            ' Receives the same oPresentation variable that was passed to GetPresentation above.
            With My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            ' Tag checking comes before the slide count, so a tag problem is reported even when
            ' the slide count would also fail.
            With My.Component.PreTest.TagOk(Me.Resources, oPresentation)
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            ' 5 is passed as the expected slide count. Test reads slides 1 to 5 by index, and this
            ' is the last gate before it.
            With Me.Slides111Ok(oPresentation, 5)
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            fde.ErrorNumber = enuExceptionNumber.AU2x4111_PreTest_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw fde
        Finally
            ' Only the local reference is cleared. The presentation itself stays open for Test,
            ' which reads ActivePresentation again.
            oPresentation = Nothing
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all five gates returned OK.
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Sub test"
    ''' <summary>
    ''' Every outcome, right or wrong, returns ReadyState OK. The learner's result travels only in
    ''' result.Score, 0 or 100, and result.Message, so a wrong answer is not an error state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag()

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            ' A correct answer leaves the slides tagged JALRALOR1, JALRALOR3, JALRALOR4,
            ' JALRALOR2, JALRALOR5 in positions 1 to 5. That means the two slides selected in
            ' InitComplete each moved up one place. Slide 2 is checked first, so when several
            ' slides are wrong the learner only gets Html_Response_A.
            If oTag.CheckTag(oPresentation.Slides(2), "JALRALOR3") = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If
            ' Example: if the tags in slide order read JALRALOR1, JALRALOR3, JALRALOR2, JALRALOR4,
            ' JALRALOR5, slide 2 passes the check above but slide 3 holds JALRALOR2, so the
            ' message is Html_Response_B.
            If oTag.CheckTag(oPresentation.Slides(3), "JALRALOR4") = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Reached only when slides 2 and 3 are already right. With tags in order 1, 3, 4, 5,
            ' 2, slide 4 holds JALRALOR5 instead of JALRALOR2, so the message is Html_Response_D.
            ' Or, unlike OrElse, evaluates all three CheckTag calls, but the outcome is the same.
            If oTag.CheckTag(oPresentation.Slides(1), "JALRALOR1") = False Or oTag.CheckTag(oPresentation.Slides(5), "JALRALOR5") = False Or oTag.CheckTag(oPresentation.Slides(4), "JALRALOR2") = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            'La réponse est bonne
            result.Score = 100
            ' Only when all five slides carry the expected tags does the score reach 100, with the
            ' general well-done message.
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            fde.ErrorNumber = enuExceptionNumber.AU2x4111_Test_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw fde
        Finally
            ' The locals are cleared on every path, including the early returns inside the Try,
            ' because Finally runs before each of those returns completes.
            oPresentation = Nothing
            oTag = Nothing
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Also returns OK, the same state as the wrong-answer branches, so the caller only learns
        ' the answer's correctness from result.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function
#End Region

#Region "Sub TestComplete"
    ''' <summary>
    ''' Undoes the set-up in this order: common tasks, restore the presentation parameters, close
    ''' the working file, close other files, restore the application parameters, close the files in
    ''' both folders, then quit the application if needed. The presentation settings are restored
    ''' while the working file is still open, and the application settings after the other files are
    ''' closed.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Enchainement des tâches de la classe de base
            With My.Component.TestComplete.CommonTasks(Me.Resources)
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    ' On None, the files in the working and template folders are closed first.
                    ' The None state is then still returned, unless that closing itself failed.
                    If .ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                        ' Called with the same two folders as the final close below: the
                        ' destination folder from Paths(Resources) and the template folder.
                        With My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                            If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                                Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                                Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                            End If
                        End With
                    End If
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    ' Any state other than OK ends TestComplete here, after the None handling
                    ' above, so no settings are restored in that case.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            'Ici on replace les paramètres Application (au moins un doc existant)
            'pour avoir accès au paramètres application
            'Code Spécifique lié à l'unité assignée
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            ' The value it returns is not checked, so TestComplete goes on to CloseOtherFiles
            ' whatever it reports.
            My.component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Fermer tous les autres fichiers ouverts
            With My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                ' A non-OK state here returns before RestoreParamApplication, so the application
                ' parameters saved in PreInit are not put back on this path.
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With

            'Code Spécifique
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' A second pass over both folders, after the application settings are restored. A
            ' state other than OK returns here and skips QuitAppForHiddenPresentation.
            With My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                If .ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                    Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(.ReadyState, .MessageBoxContent)
                End If
            End With
            ' The last teardown step, reached only after every checked close returned OK.
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            fde.ErrorNumber = enuExceptionNumber.AU2x4111_TestComplete_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw fde
        End Try
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the whole teardown chain completed without an
        ' early return.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "fonctions privées"
    ''' <summary>
    ''' CheckPresentationSlides compares the presentation with iStartSlidesCount before the Try. An
    ''' exception it raises therefore reaches PreTest's own handler and is wrapped there with
    ''' AU2x4111_PreTest_Error rather than AU2x4111_Slides111Ok_Error. Either the TooSlide or the
    ''' LessSlide flag produces the same warning.
    ''' </summary>
    Private Function Slides111Ok(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iStartSlidesCount As Integer) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oTag As New Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag()
        Dim pioCheckPresentationState As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.Tag.SlideState
        Dim piofmShow As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Slides111Ok")

        pioCheckPresentationState = oTag.CheckPresentationSlides(oPresentation, iStartSlidesCount)

        Try
            ' Either flag alone is enough to trigger the warning. Both are evaluated because Or
            ' does not short-circuit.
            If (pioCheckPresentationState.TooSlide = True Or _
                pioCheckPresentationState.LessSlide = True) Then
                With piofmShow
                    .Message = Me.Resources.GetStringValue("General_Message_B")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    ' The warning offers only an OK button, so the learner can only acknowledge
                    ' it.
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Slides111Ok", "ShowDialogAndStartAgain")
                ' PreTest returns this state unchanged, together with the warning box, and the
                ' base PreTest is not reached.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, piofmShow)
            End If
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Slides111Ok", "Ok")
            ' OK means neither flag was set for the given expected count.
            Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Slides111Ok")
            Throw
        Catch ex As Exception
            Dim fde As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction Slides111Ok", ex)
            fde.ErrorNumber = enuExceptionNumber.AU2x4111_Slides111Ok_Error
            Trace.TraceError("Error : " & fde.ToString)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Slides111Ok")
            Throw fde
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Holds the error numbers set on wrapped exceptions, one value for each method that wraps
    ''' errors. Each catch block uses its own method's value, so the number on a logged
    ''' WindowsApplicationException shows which phase failed. Values must stay distinct so that
    ''' phases can be told apart.
    ''' </summary>
    Friend enum enuExceptionNumber
        AU2x4111_PreInit_Error = 2031372
        AU2x4111_Init_Error = 2031373
        AU2x4111_InitComplete_Error = 2031374
        AU2x4111_PreTest_Error = 2031375
        AU2x4111_Test_Error = 2031376
        AU2x4111_TestComplete_Error = 2031377
        AU2x4111_Slides111Ok_Error = 2031378
    End Enum
End Class
