' Runs one PowerPoint exercise through the plugin's lifecycle phases and scores the learner's
' presentation. PreInit checks that the application is ready, empties the template folder and
' captures the user's application settings. Init copies the exercise file, opens it and saves the
' presentation settings. PreTest and Test check and grade the working presentation, and
' TestComplete restores the settings and closes files. pioUserParameters carries the settings
' captured in PreInit to Init and TestComplete. Each phase returns early with any non-Ok
' ReadyState, rethrows WindowsApplicationException as is, and wraps any other exception with a
' phase-specific error number.
Imports System.IO.Path
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.My.Component
Imports jalralorResourceManager = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager

''' <summary>
''' Phases are meant to run in lifecycle order because later phases read state set by earlier ones,
''' such as the saved parameters and the opened working presentation.
''' </summary>
Friend Class AU2x4107
    Inherits V1.AssignedUnit.Manager

#Region "Membres"
    ''' <summary>
    ''' Set only by SaveParamApplication at the end of a successful PreInit, and stays Nothing if
    ''' PreInit returns early. Init passes it to SaveParamPresentation and FinalTasks, and
    ''' TestComplete uses it for both restore calls.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Private iStartTag As Integer

    '   Mensuration des assigned units
    'C'est la partie static du plugin
    'Ce sont les informations qui vont alimenter les informations statiques que le plugin expose

    'Identifiant de la quest
    Public Overloads Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    'Chemins de copie des fichiers pour le dossier d'exercice
    Protected Overloads Property Paths() As V2007.Powerpoint.Component.Paths
        Get
            ' Casts the base field pioPaths to the PowerPoint Paths type, so an instance of an
            ' incompatible type there makes this getter throw InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes the shared base field, so the new value is what every later Paths read in
            ' this class sees.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes de Configuration"

    ''' <summary>
    ''' Checks run in order, and the first non-Ok ReadyState is returned at once, so later steps
    ''' such as saving parameters are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '--------------  Vérification de la présence de l'application en cours
            Dim oReadyState As ReadyState

            ' The installation check runs before anything touches the disk, so a missing
            ' application leaves the template folder untouched.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' FinTrace is repeated before each early return so every DebutTrace has a matching
                ' end entry in the trace.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'empty folder Template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' This check runs after the template folder has been emptied, so a non-Ok result here
            ' still leaves that folder cleared.
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The user's application settings are captured only after every readiness check has
            ' passed.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An existing WindowsApplicationException is rethrown unchanged, keeping its own error
            ' number, and only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim jalralorNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            ' The phase-specific code from enuExceptionNumber tells callers which lifecycle phase
            ' failed.
            jalralorNewEx.ErrorNumber = enuExceptionNumber.AU2x4107_PreInit_Error
            Trace.TraceError("Error : " & jalralorNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorNewEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the returned state comes from the base class, not from the last oReadyState
        ' checked here.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As ReadyState
        Dim oFileInfos As FileInfos
        Dim oFoldersInfos, oPathAndFiles As FolderInfos
        Dim docCurDocument As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFoldersInfos = New FolderInfos
            ' Source is the fixed source path, while the destination depends on Resources, the
            ' same folder PreTest and TestComplete use later.
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)

            ' Only one file pair is copied. The File_DestinationName_1 key is read again when the
            ' file is opened and when PreTest rebuilds its path, so all of these name the same
            ' file.
            oFileInfos = New FileInfos(CType(Resources, jalralorResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, jalralorResourceManager).GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Open below, which opens the file at the destination, not
            ' the source.
            FileSystem.FileCopy(oFoldersInfos)

            ' The application is brought to the front before opening so that ActiveWindow below
            ' refers to its window.
            ApplicationManager.Application.Activate()

            'Ouverture de la présentation
            docCurDocument = ApplicationManager.Application.Presentations.Open(GetFullPath(Combine(oFoldersInfos.DestinationFolder, CType(Resources, jalralorResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' The window is maximised only when Open returned a presentation. Otherwise the
            ' parameter steps still run.
            If Not docCurDocument Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramétres de powerpoint
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Receives both Paths and the saved parameters, so it depends on PreInit having filled
            ' pioUserParameters.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorNewEx.ErrorNumber = enuExceptionNumber.AU2x4107_Init_Error
            Trace.TraceError("Error : " & jalralorNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorNewEx
        Finally
            ' Clears the local references to the presentation and helper objects on every exit
            ' path, including after exceptions.
            oFoldersInfos = Nothing
            oFileInfos = Nothing
            oPathAndFiles = Nothing
            docCurDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Does its work only when at least one presentation is open. With none, it goes straight to
    ''' the base result without saving.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If ApplicationManager.Application.Presentations.Count > 0 Then
                My.Component.InitComplete.CommonTasks(ApplicationManager.Application.ActivePresentation)
                ' Switches to normal view on slide 1 before the save below.
                My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)
                ' Runs PowerPoint's built-in Save command through the ribbon so the prepared state
                ' is written to the working copy.
                ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            jalralorNewEx.ErrorNumber = enuExceptionNumber.AU2x4107_InitComplete_Error
            Trace.TraceError("Error : " & jalralorNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorNewEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function


    ''' <summary>
    ''' Every check must return Ok before the base PreTest is reached, and the first failing check
    ''' decides the returned state.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim docCurDocument As Presentation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oReadyState As ReadyState
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings the application forward before the working presentation is looked up and
            ' checked for activity.
            ApplicationManager.Activate()

            ' The path is rebuilt from Paths(Resources) and File_DestinationName_1, the same
            ' folder and file name Init copied and opened.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, docCurDocument, GetFullPath(Combine(Paths(Resources), CType(Resources, jalralorResourceManager).GetStringValue("File_DestinationName_1"))))

            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, docCurDocument)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Tag validation runs last, only once the presentation has been found and confirmed
            ' active.
            oReadyState = My.Component.PreTest.TagOk(Resources, docCurDocument)
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            jalralorNewEx.ErrorNumber = enuExceptionNumber.AU2x4107_PreTest_Error
            Trace.TraceError("Error : " & jalralorNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorNewEx
        Finally
            ' Clears the local presentation reference whether the checks passed, failed or threw.
            docCurDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim docCurDocument As Presentation = Nothing
        Dim oTag As New Tools.Tag
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A fresh Result is assigned to the ByRef argument before any check, so the caller never
        ' sees a previous outcome.
        result = New Result
        ' Scoring reads whichever presentation is active, not the file path PreTest checked.
        docCurDocument = ApplicationManager.Application.ActivePresentation

        Try
            With docCurDocument
                ' Order of checks: fewer than 3 slides, fewer than 3 tags, exactly 4 slides, more
                ' than 4 slides, then any slide tagged JALRALOR4. Only 3 slides, at least 3 tags
                ' and no JALRALOR4 tag reach a score of 100.
                If .Slides.Count < 3 Then
                    result.Score = 0
                    result.Message = CType(Resources, jalralorResourceManager).GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    ' A failed check is reported through a score of 0 and its message, while the
                    ' returned ReadyState is still Ok.
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'Contrôle de la présence des tags
                If oTag.CountTag(docCurDocument) < 3 Then
                    result.Score = 0
                    result.Message = CType(Resources, jalralorResourceManager).GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'Contrôle du nombre de slides de la présentation
                If .Slides.Count = 4 Then
                    'Contrôle de l'effacement de la diapositive
                    result.Score = 0
                    ' Example: 4 slides with at least 3 tags passes the first two checks and ends
                    ' here with message D.
                    result.Message = CType(Resources, jalralorResourceManager).GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ' Example: 5 slides with 4 tags reaches this branch and gets message A. So after
                ' these two branches only exactly 3 slides remain.
                ElseIf .Slides.Count > 4 Then
                    result.Score = 0
                    result.Message = CType(Resources, jalralorResourceManager).GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'Contrôle de la suppression des balises pour les diapositives d'origine
                For i = 1 To .Slides.Count
                    ' The first slide still carrying JALRALOR4 ends the test with message B.
                    If oTag.CheckTag(.Slides(i), "JALRALOR4") Then
                        ' Example: 3 slides, 3 tags and slide 2 tagged JALRALOR4 stops here with
                        ' message B, and slide 3 is never checked.
                        result.Score = 0
                        result.Message = CType(Resources, jalralorResourceManager).GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End With

            'tout est ok
            result.Score = 100
            ' The success message comes from the shared HtmlWellDone resource rather than from a
            ' Html_Response key.
            result.Message = Resources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim jalralorNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            jalralorNewEx.ErrorNumber = enuExceptionNumber.AU2x4107_Test_Error
            Trace.TraceError("Error : " & jalralorNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorNewEx

        Finally
            ' Clears the references to the presentation and tag helper on every exit path,
            ' including early returns.
            docCurDocument = Nothing
            oTag = Nothing
        End Try

        ' The "Ok" detail in the trace marks the full-score path, unlike the early exits, which
        ' trace their response key.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok whatever the score, so callers must read result.Score for the verdict.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState

        Dim oReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The result of the common checks decides whether the normal cleanup sequence below
            ' runs at all.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report None, the files in the exercise and template
                ' folders are still closed. A non-Ok close result is returned instead of None.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not oCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' For any other non-Ok state, the parameters are not restored and the presentation
                ' is left open.
                Return oReadyState
            End If

            'Restaurationd es paramétres de powerpoint
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'Fermeture de la présentation
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)


            'Fermeture des autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips the application settings restore, the folder cleanup and the
            ' quit step below.
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Application settings are restored after the presentation settings and after the
            ' working file is closed, the reverse of saving them in PreInit, then Init.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)


            'Ménage dans le reste des dossiers
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure here skips the quit step below.
            If Not oReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Pour les cas où le document à été ouvert en caché, on tue l'appli
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            jalralorNewEx.ErrorNumber = enuExceptionNumber.AU2x4107_TestComplete_Error
            Trace.TraceError("Error : " & jalralorNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorNewEx
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After full cleanup, the returned state comes from the base class.
        Return MyBase.TestComplete
    End Function


#End Region

#Region "constantes"
    ''' <summary>
    ''' One consecutive code per lifecycle phase of this class. These values should stay distinct
    ''' from other classes' codes so a logged number identifies both the class and the phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4107_PreInit_Error = 2031352
        AU2x4107_Init_Error = 2031353
        AU2x4107_InitComplete_Error = 2031354
        AU2x4107_PreTest_Error = 2031355
        AU2x4107_Test_Error = 2031356
        AU2x4107_TestComplete_Error = 2031357
    End Enum

#End Region
End Class
