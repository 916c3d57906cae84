' Runs one PowerPoint exercise through the plugin's staged lifecycle by overriding each phase of
' the base assigned-unit manager. PreInit checks the application, empties the template folder and
' stores the user's application settings in a field. Init copies the exercise file into the
' working folder, opens it and maximizes it. InitComplete tags the shapes of slide 1 and saves.
' PreTest gates grading through a chain of checks on the working presentation, Test scores 0 or
' 100 from slide 1's shapes and the current selection, and TestComplete restores the saved
' settings and closes files. Each phase brackets its work with start and end trace calls and wraps
' unexpected exceptions in a WindowsApplicationException that carries a phase-specific error
' number.
#Region "Imports"

Imports System.Drawing
Imports System.IO.Path

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports MsoTriState = Microsoft.Office.Core.MsoTriState

#End Region

#Region "Déclaration"
''' <summary>
''' Unité assignée AU2x4301
''' </summary>
Friend Class AU2x4301
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' User settings captured by SaveParamApplication in PreInit. Init hands them to
    ''' SaveParamPresentation and FinalTasks, and TestComplete restores from them. The field stays
    ''' Nothing if PreInit returns early or fails before the capture.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools.UserParameters
#End Region

#Region "Renseigner des identifiants uniques pour les unité assignées et les méthodes"

    ''' <summary>
    ''' Only the first member has an explicit value, so the rest count up by one: Init is 2031463,
    ''' InitComplete 2031464, PreTest 2031465, Test 2031466 and TestComplete 2031467. Each catch
    ''' block assigns the number for its own phase to ErrorNumber.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x1301_PreInit_Error = 2031462
        AU2x1301_Init_Error
        AU2x1301_InitComplete_Error
        AU2x1301_PreTest_Error
        AU2x1301_Test_Error
        AU2x1301_TestComplete_Error
    End Enum

#End Region

#Region "Identification de l'unité assignée"

    ''' <summary>
    ''' Builds a new System.Guid on every read instead of returning a stored value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Shadows the base Paths so callers get the PowerPoint component's Paths type and not the base
    ''' type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            ' CType on this reference type returns Nothing when pioPaths is Nothing. It throws
            ' InvalidCastException when pioPaths holds an object of an unrelated type.
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Each failed gate returns its non-Ok state straight to the caller. Only a run that passes
    ''' every step reaches the user-settings capture and the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

#Region "Debut de trace"
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
#End Region

        Try
            '************************************************************************************
            ' PSi l'application n'est pas installée ===> sortie
            '************************************************************************************
            Dim objReadyState As AssignedUnit.ReadyState
            ' The first gate: a non-Ok state ends the phase here, before any files are touched or
            ' settings are stored.
            objReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
#End Region
                Return objReadyState
            End If

            '************************************************************************************
            ' Suppression des fichiers/dossiers de la racine du template
            ' Si la suppression échoue, alors ERREUR !!!
            '***********************************************************************************
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' The template folder has already been emptied when this check runs, so a non-Ok
            ' result still leaves that folder empty.
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
#End Region
                Return objReadyState
            End If


            '' COMMON TASKS
            ''======================
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Stocker les préférences de l' utilisateur
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch objException As WindowsApplicationException

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
#End Region

            ' A bare Throw keeps the original stack trace. Exceptions that are already
            ' WindowsApplicationException are passed on unwrapped after the trace is closed.
            Throw

        Catch objException As Exception

            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so callers only ever see that one type. It is logged
            ' through Trace.TraceError before being thrown.
            Dim objWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), objException)
            objWinAppException.ErrorNumber = enuExceptionNumber.AU2x1301_PreInit_Error
            Trace.TraceError("Error : " & objWinAppException.ToString())

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
#End Region

            Throw objWinAppException

        End Try

#Region "Fin de trace"
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
#End Region

        ' Reached only when every gate returned Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise source file into the working folder and opens the copy in PowerPoint. It
    ''' then hands the settings captured by PreInit to the presentation-level save and the final
    ''' tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

#Region "Debut de trace"
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
#End Region
        Dim objFileSystem As Client.Plugin.Base.Component.FolderInfos
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            objFileSystem = New Client.Plugin.Base.Component.FolderInfos

            ' The copy goes from SourceFilePath to the folder given by Me.Paths(Me.Resources).
            ' PreTest and TestComplete build their paths from that same expression, so every phase
            ' points at the same working copy.
            objFileSystem.SourceFolder = Me.Paths.SourceFilePath

            objFileSystem.DestinationFolder = Me.Paths(Me.Resources)

            ' Exactly one file pair is queued. The source and destination names come from resource
            ' keys, and the destination name is used again for Open here and for the path check in
            ' PreTest.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFileSystem.FileInfosList.Add(objFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(objFileSystem)

            My.Component.ApplicationManager.Application.Activate()

            ' Open's tri-state arguments are ReadOnly, Untitled and WithWindow. So the copy opens
            ' editable, under its own file name, and in a visible window.
            oPresentation = My.Component.ApplicationManager.Application.Presentations.Open(GetFullPath(Combine(objFileSystem.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximized only when Open gave back a presentation. The parameter save
            ' and final tasks below run either way.
            If Not oPresentation Is Nothing Then

                ' Agrandir la fenetre Office
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' These calls read pioUserParameters as PreInit left it, so Init depends on PreInit
            ' having finished its full path first.
            My.Component.Init.SaveParamPresentation(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.pioUserParameters)
        Catch objException As WindowsApplicationException

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
#End Region

            Throw

        Catch objException As Exception

            Dim objWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objException)
            objWinAppException.ErrorNumber = enuExceptionNumber.AU2x1301_Init_Error
            Trace.TraceError("Error : " & objWinAppException.ToString())

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
#End Region

            Throw objWinAppException

        Finally
            ' Releasing the local references runs on success and on failure alike.
            objFileSystem = Nothing
            objFileInfos = Nothing
            oPresentation = Nothing

        End Try

#Region "Fin de trace"
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
#End Region

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Does its work only when PowerPoint has at least one presentation open. With none open it
    ''' does nothing, raises no error and still returns the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

#Region "Debut de trace"
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
#End Region

        ' The order matters. The common tasks run on the active presentation, slide 1 is shown in
        ' normal view, its shapes are tagged, and then the ribbon's FileSave command stores the
        ' tagged file.
        Try
            '' Tester qu'une présentation est active.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' La présentation active
                Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = My.Component.ApplicationManager.Application.ActivePresentation

                '' COMMON TASKS
                '=======================================================
                My.Component.InitComplete.CommonTasks(objPresentation)

                ' Activation de la diapositive 1
                My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                'Positionnement des tags
                My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

                'Enregistrement
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch objException As WindowsApplicationException

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
#End Region

            Throw

        Catch objException As Exception
            Dim objWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), objException)
            objWinAppException.ErrorNumber = enuExceptionNumber.AU2x1301_InitComplete_Error
            Trace.TraceError("Error : " & objWinAppException.ToString())

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
#End Region

            Throw objWinAppException
        End Try

#Region "Fin de trace"
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
#End Region

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of gates before grading: common tasks, locating the working presentation,
    ''' checking it is active, checking shape tags, then checking slides. The first non-Ok state is
    ''' returned and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

#Region "Debut de trace"
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
#End Region

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            '************************************************************************************
            ' Si la boite de dialogue ouverte ===> sortie de la procédure
            '************************************************************************************
            Dim objReadyState As AssignedUnit.ReadyState
            ' Runs before the Office window is brought forward. A non-Ok state returned here means
            ' nothing else in this phase runs.
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

                Return objReadyState
            End If

            ' Mettre la fenetre Office en tache
            My.Component.ApplicationManager.Activate()

            'Tester que la présentation existe
            objReadyState = My.Component.PreTest.GetPresentation(Me.Resources, oPresentation, GetFullPath(Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The presentation is located from the same destination folder and file-name resource
            ' that Init used for its copy. oPresentation is then passed to the active and tag
            ' checks that follow.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

                Return objReadyState
            End If

            'Tester que la présentation est en cours
            objReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, oPresentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

                Return objReadyState
            End If


            '=========================================================
            'Vérifier qu'un (et un seul) triangle a été positionné 
            'Ou une (et une seule) forme, autre qu'un triangle, a été    
            'positionnée dans cette diapositive
            '=========================================================

            'Tester les tags des formes existantes dans la présentation
            objReadyState = My.Component.PreTest.TagOk(Me.Resources, oPresentation)
            ' Shape tags are checked before the slide check. A tag failure is therefore reported
            ' even when the slide check would also fail.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

                Return objReadyState
            End If

            ' Vérification du nombre de diapositives
            objReadyState = My.Component.PreTest.SlidesOk(Me.Resources, oPresentation, 4)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

#Region "Fin de trace"
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

                Return objReadyState
            End If

        Catch objException As WindowsApplicationException

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

            Throw

        Catch objException As Exception

            Dim objWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), objException)
            objWinAppException.ErrorNumber = enuExceptionNumber.AU2x1301_PreTest_Error
            Trace.TraceError("Error : " & objWinAppException.ToString())

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

            Throw objWinAppException

        Finally
            ' Releases the presentation reference whether the gates passed, returned early or
            ' threw.
            oPresentation = Nothing
        End Try

#Region "Fin de trace"
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
#End Region

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the answer into result. The score is 0 with a response message keyed A, Z, B or C, or
    ''' 100 with HtmlWellDone. Every graded outcome, pass or fail, returns an Ok ready state; only
    ''' exceptions signal a failure of the phase itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        'contiendra le document power point
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim objShapeState As Tools.Tag.ShapeState
        Dim objTagShape As Tools.Tag = New Tools.Tag

#Region "Debut de trace"
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
#End Region

        ' The ByRef result is replaced with a fresh instance, so nothing the caller passed in
        ' survives.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read before the Try block, so an exception here is not wrapped with the Test error
        ' number.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            '=========================================================
            'Vérifier qu'un (et un seul) triangle a été positionné 
            'Ou une (et une seule) forme, autre qu'un triangle, a été    
            'positionnée dans cette diapositive
            '=========================================================

            objShapeState = objTagShape.CheckPresentationShape(oPresentation, 1, Me.Resources.GetStringValue("Var_TagTriangle"), True)
            ' The checks run in order and the first match decides the grade. No shape on slide 1
            ' gives A. A positive ShapeLevel gives Z. After that the live selection is checked.
            If objShapeState.LessShape Then
                'S'il n'y a pas de forme
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf objShapeState.ShapeLevel > 0 Then
                ' Example: if CheckPresentationShape reports ShapeLevel 2, the grade is Z with
                ' score 0, and the selection is never inspected.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_Z")

                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_Z")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Tester si la dernière forme est bien sélectionnée
                If My.Component.ApplicationManager.Application.ActiveWindow.Selection.Type <> Microsoft.Office.Interop.PowerPoint.PpSelectionType.ppSelectionShapes Then
                    ' A selection that is not of shapes (for example text or nothing) gives B.
                    ' This is the same message as a selected shape without the triangle tag.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")

                    'Trace
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ElseIf My.Component.ApplicationManager.Application.ActiveWindow.Selection.ShapeRange.Count > 1 Then
                    ' Two or more selected shapes give C. This runs before the tag check, so
                    ' ShapeRange(1) below is the only selected shape.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")

                    'Trace
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    'Si la forme sélectionnée n'est pas un triangle, alors ...
                    If Not objTagShape.CheckTag(My.Component.ApplicationManager.Application.ActiveWindow.Selection.ShapeRange(1), Me.Resources.GetStringValue("Var_TagTriangle")) Then
                        ' The single selected shape must carry the tag named by the
                        ' Var_TagTriangle resource. Without it the grade is B.
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")

                        'Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

                ' Reached only when there is a shape, ShapeLevel is not positive, and exactly one
                ' tagged shape is selected.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End If

        Catch objException As WindowsApplicationException

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
#End Region

            Throw

        Catch objException As Exception
            Dim objWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), objException)
            objWinAppException.ErrorNumber = enuExceptionNumber.AU2x1301_Test_Error
            Trace.TraceError("Error : " & objWinAppException.ToString())

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
#End Region

            Throw objWinAppException

        Finally
            ' Runs after every graded return too, so the references are cleared on each outcome.
            oPresentation = Nothing
            objTagShape = Nothing
            objShapeState = Nothing

        End Try

#Region "Fin de trace"
        ' Reached only on the score-100 path. Each zero-score branch closes its trace with its own
        ' response key and returns from inside the Try.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
#End Region

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores the user's settings and closes files in a fixed order. Presentation settings are
    ''' restored while the working file is still open, and application settings after the other
    ''' files are closed. If a closing step fails, its state is returned and every later step is
    ''' skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

#Region "Debut de trace"
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
#End Region

        Try
            Dim myReadyState As AssignedUnit.ReadyState
            Dim myReadyState2 As AssignedUnit.ReadyState

            ' A non-Ok result here skips every specific step below, including both settings
            ' restores and the final quit.
            myReadyState2 = My.Component.TestComplete.CommonTasks(Me.Resources)
            If myReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On None the working folders are still closed before returning. The None
                ' state is returned unless that closing fails. Any other non-Ok state returns at
                ' once without closing anything.
                If myReadyState2.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        'Trace
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return myReadyState
                    End If
                End If

                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return myReadyState2
            End If

            ''TESTCOMPLETE SPECIFIQUE
            ''=======================================================
            'Remise en état des préférences de l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(Me.pioUserParameters)

            'Close du document en cours
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Example: if closing other files fails, RestoreParamApplication, the folder closing
            ' and QuitAppForHiddenPresentation are all skipped, and the failing state is returned.
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            'Test si erreur ==> sortie
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return myReadyState
            End If

            'Remise en état des préférences de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' The same folder pair is closed here as in the None branch above: the working folder
            ' and the full template path.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return myReadyState
            End If

            ' Runs last, only after every close step has returned Ok.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch objException As WindowsApplicationException

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
#End Region

            Throw

        Catch objException As Exception
            Dim objWinAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), objException)
            objWinAppException.ErrorNumber = enuExceptionNumber.AU2x1301_TestComplete_Error
            Trace.TraceError("Error : " & objWinAppException.ToString())

#Region "Fin de trace"
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
#End Region

            Throw objWinAppException

        End Try

#Region "Fin de trace"
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
#End Region

        ' The base result is returned only when the whole sequence finished without a non-Ok state
        ' or an exception.
        Return MyBase.TestComplete
    End Function

End Class
