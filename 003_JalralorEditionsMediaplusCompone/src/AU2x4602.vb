' Drives one PowerPoint exercise through the base manager's phases. PreInit checks the
' installation and dialogs, empties the template folder and saves the user's PowerPoint settings.
' Init copies seven resource files, records which presentations are already open, and adds a new
' maximized presentation; InitComplete then inserts a slide. Test scores the attempt, and
' TestComplete restores the settings and closes files. Two fields carry state across phases: the
' settings saved in PreInit, and the list of presentations open before Init's Add, which Test and
' TestComplete use to tell new presentations from older ones. Every phase but Test ends by calling
' the matching base method, and only once its own steps succeed.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Common.Tools
Imports Jalralor.Editions.Common.Exceptions

Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports O2K7 = Microsoft.Office.Core

Friend Class AU2x4602 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit and passed on to the save and restore
    ''' calls in Init and TestComplete. It stays Nothing if PreInit returned early or threw before
    ''' that step.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Full names of the presentations open just before Init added its own. Test treats any
    ''' presentation missing from this list as new, and TestComplete hands the list to
    ''' CloseNewFilesCreated. The shown code only ever appends to it.
    ''' </summary>
    Dim oList As New List(Of String)

#Region " Properties "

    ''' <summary>
    ''' Every call builds a new Guid from the same literal, so all calls yield equal values.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid("1E907BF1-D771-40D2-B453-4764818A3EC7")
        End Get
    End Property

    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' Casts the base field pioPaths to the PowerPoint Paths type. CType throws
            ' InvalidCastException if the field holds an incompatible object, and Nothing passes
            ' through unchanged.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Every phase handles errors the same way. A WindowsApplicationException is rethrown
        ' unchanged after the trace is closed. Any other exception is wrapped with this phase's
        ' number from enuExceptionNumber, logged through Trace.TraceError, and thrown.
        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Each check returns early with its own non-Ok state, and MyBase.PreInit is
            ' called only when all checks pass.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Only the ReadyState enum field is compared, so any value other than Ok, None
            ' included, goes back to the caller as is.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Supprime tous les fichiers du dossier de sortie (templates)
            'Cette opération doit être effectuée avant l'ouverture de la session Office.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Effectue les opérations élémentaires suivantes : 
            '   - Mise en place du joueur Flash
            '   - Créer les dossiers utilisés dans JALRALOR 
            '   - Désactive les toolbars intempestives 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde les paramètres de l'application PowerPoint liés à l'utilisateur en cours.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim GenEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            GenEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4602_PreInit_Error)
            Trace.TraceError("Error : " & GenEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw GenEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' By this point pioUserParameters holds the settings that Init and TestComplete rely on.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofileinfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim oListFic As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ofichier2000 As FolderInfos
        Dim oPresentation As Ppt.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copie les fichiers utilisés dans Jalralor (images, fichiers Word...)
            oListFic = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' Files go from the fixed source path into the same template folder that PreInit
            ' emptied.
            oListFic.SourceFolder = Me.Paths.SourceFilePath
            oListFic.DestinationFolder = Paths.FullTemplatePath(Resources)

            ' Resource keys are numbered 1 to 7, so File_SourceName_3 pairs with
            ' File_DestinationName_3. Adding a file means adding both keys and raising the upper
            ' bound.
            For i As Integer = 1 To 7
                ofileinfos = New FileInfos( _
                (CType(Resources, V1.ResourceManager)).GetStringValue("File_SourceName_" & i), _
                ((CType(Resources, V1.ResourceManager)).GetStringValue("File_DestinationName_" & i)))
                oListFic.FileInfosList.Add(ofileinfos)
            Next i

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oListFic)

            ' This snapshot must be taken before Presentations.Add below. That way the
            ' presentation created here, like any the user creates later, is missing from oList
            ' and counts as new in Test.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                oList.Add(ApplicationManager.Application.Presentations.Item(i).FullName)
            Next i

            ApplicationManager.Application.Activate()

            ' msoTrue is the WithWindow argument, so the new presentation gets a window. The
            ' maximize step below acts on ActiveWindow, and later phases call Windows(1).
            oPresentation = ApplicationManager.Application.Presentations.Add(O2K7.MsoTriState.msoTrue)

            If Not oPresentation Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Ppt.PpWindowState.ppWindowMaximized
            End If

            ' Runs after the new presentation exists and uses the settings saved during PreInit.
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            'Effectue les opérations élémentaires suivantes : 
            '   - Agrandir la fenêtre 
            '   - Blocage des touches spéciales. 
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim GenEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            GenEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4602_Init_Error)
            Trace.TraceError("Error : " & GenEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw GenEx
        Finally
            'Libère les objets COM.
            ofileinfos = Nothing
            oListFic = Nothing
            ofichier2000 = Nothing
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds one slide to the active presentation after Init has created it.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Ppt.Presentation = Nothing
        Dim oLayout As Ppt.CustomLayout = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no presentation open the slide step is skipped, and the phase still succeeds.
            If (ApplicationManager.Application.Presentations.Count > 0) Then
                oPresentation = ApplicationManager.Application.ActivePresentation
                ' CustomLayouts is indexed by position, so the numeric value of ppLayoutTitle
                ' selects the layout at that position in the slide master of the active window's
                ' presentation.
                oLayout = (CType(CType(ApplicationManager.Application.ActiveWindow.Presentation, Ppt.Presentation).SlideMaster, Ppt.Master)).CustomLayouts(Ppt.PpSlideLayout.ppLayoutTitle)
                ' The slide goes in at index 1, before any existing slides. When the active
                ' presentation is the empty one added in Init, it becomes the only slide.
                CType(ApplicationManager.Application.ActiveWindow.Presentation, Ppt.Presentation).Slides.AddSlide(1, oLayout)
                ' Brings back the first window of the presentation read from ActivePresentation.
                oPresentation.Windows(1).Activate()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim GenEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            GenEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4602_InitComplete_Error)
            Trace.TraceError("Error : " & GenEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw GenEx
        Finally
            'Libère les objets COM.
            oPresentation = Nothing
            oLayout = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Ppt.Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérifie que l'utilisateur a répondu aux questions dans la page HTML.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state here stops the phase before PowerPoint is brought forward and
            ' before MyBase.PreTest runs.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim GenEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            GenEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4602_PreTest_Error)
            Trace.TraceError("Error : " & GenEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw GenEx
        Finally
            'Libère les objets COM.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Writes the score into result and returns Ok unless an exception is thrown. A failed check
    ''' yields score 0 with Html_Response_A, not a non-Ok state. Unlike the other phases, it never
    ''' calls the base method.
    ''' </summary>
    Public Overrides Function [Test](ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPresentation As Ppt.Presentation = Nothing
        Dim oPresentationuserAction As Ppt.Presentation = Nothing
        Dim oNewList As New List(Of String)
        Dim bVerifOK As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced on every call, and the early returns below fill it as well.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Collects the Name of each presentation that is missing from the pre-Init snapshot
            ' and has an empty Path, meaning it was never saved. Example: oList holds
            ' C:\Docs\a.pptx, and a.pptx is open along with unsaved Presentation2 and
            ' Presentation3. oNewList then becomes {Presentation2, Presentation3}. A new
            ' presentation that has been saved is left out.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                If (oList.Contains(ApplicationManager.Application.Presentations.Item(i).FullName) = False) Then
                    If (ApplicationManager.Application.Presentations.Item(i).Path = "") Then
                        oNewList.Add(ApplicationManager.Application.Presentations.Item(i).Name)
                    End If
                End If
            Next i

            ' With no new unsaved presentation there is nothing to check. The score is 0, but
            ' the state is still Ok, so this is a normal result and not an error.
            If oNewList.Count = 0 Then
                ' This happens, for instance, when the presentation added by Init was saved or
                ' closed and the user created nothing else.
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Saved before the loop below changes the active window, so a failed check can hand
            ' focus back to this presentation.
            oPresentationuserAction = ApplicationManager.Application.ActivePresentation

            ' Matching is by Name. The loop visits the new presentations in collection order and
            ' stops at the first one that passes.
            For i As Integer = 1 To ApplicationManager.Application.Presentations.Count
                If (oNewList.Contains(ApplicationManager.Application.Presentations.Item(i).Name)) Then
                    oPresentation = ApplicationManager.Application.Presentations.Item(i)
                    ' A presentation without a window has no Windows(1) to activate, so it is
                    ' skipped.
                    If oPresentation.Windows.Count > 0 Then
                        oPresentation.Windows(1).Activate()
                        ' GetEnabledMso reports whether PowerPoint currently enables its built-in
                        ' PhotoAlbumEdit control, which depends on the window just activated. This
                        ' is the only condition that yields a full score.
                        If (ApplicationManager.Application.CommandBars.GetEnabledMso("PhotoAlbumEdit") = True) Then
                            bVerifOK = True
                            Exit For
                        End If
                    End If
                End If
            Next i

            If (bVerifOK = False) Then
                ' Returns focus to the presentation that was active before the loop. On success
                ' the matching presentation stays in front instead.
                oPresentationuserAction.Windows(1).Activate()
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' After this full score, control falls through to the Ok return that follows the
                ' Try.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim GenEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            GenEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4602_Test_Error)
            Trace.TraceError("Error : " & GenEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw GenEx
        Finally
            'Libère les objets COM.
            oPresentation = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs its steps in this order: restore presentation settings, close new presentations, close
    ''' other files, restore application settings, close template files, quit instances with hidden
    ''' presentations. A non-Ok close state ends the phase at that step.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Effectue les opérations élémentaires suivantes : 
            '    - Si nécessaire, fermer les fichiers. 
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If CommonTasks is not Ok, the state is returned as is, and no settings are
            ' restored. Only None also closes the files in the template folder first. If
            ' that close is not Ok, its own state is returned instead.
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' The same template path is passed as both folder arguments.
                    Dim oReadyStateClose As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullTemplatePath(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyStateClose.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Effectue les opérations élémentaires suivantes : 
            '   - Si besoin, ferme les fichiers ouverts Powerpoint. 
            '   - Restaure les barres d'outils. 
            '   - Remettre le clavier dans son état normal. 
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Effectue les opérations élémentaires suivantes : 
            '    - Fermer les fichiers créés pour la validation s'ils existent 
            My.Component.TestComplete.CloseNewFilesCreated(oList)

            'Effectue les opérations élémentaires suivantes : 
            '    - Si besoin, ferme les autres fichiers ouverts 
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Reached only when CloseOtherFiles returned Ok. An earlier return leaves the
            ' application settings from PreInit unrestored, even though the presentation settings
            ' were already restored.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Effectue les opérations élémentaires suivantes : 
            '   - Si besoin, ferme les fichiers ouverts Powerpoint. 
            '   - Restaure les barres d'outils. 
            '   - Remettre le clavier dans son état normal. 
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.FullTemplatePath(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Quitte toutes les applications Office ouvertes si elles ont été ouvertes automatiquement
            'd'un point de vue technique par le module d'JALRALOR sans action de l'utilisateur
            'en expert il ne faut pas quitter les fichiers ouverts qui ont été laissé ouvert par l'utilisateur
            'elles ne sont pas reliés à l'assigned unit.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim GenEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            GenEx.ErrorNumber = CInt(enuExceptionNumber.AU2x4602_TestComplete_Error)
            Trace.TraceError("Error : " & GenEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw GenEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every close step above returned Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase. The values are consecutive, in the
    ''' order the phases run.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4602_PreInit_Error = 2031917
        AU2x4602_Init_Error = 2031918
        AU2x4602_InitComplete_Error = 2031919
        AU2x4602_PreTest_Error = 2031920
        AU2x4602_Test_Error = 2031921
        AU2x4602_TestComplete_Error = 2031922
    End Enum
End Class
