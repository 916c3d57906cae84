' Runs one Word exercise through the phases the base Manager defines: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, in that order. PreInit checks that Word is installed, empties
' the template folder and keeps the user's application settings in pioUserParameters. Init copies
' the exercise file, opens it maximized and hands those settings to SaveParamDocument. PreTest
' confirms the document and its bookmark, and Test grades the tracked revisions. TestComplete
' restores the settings and closes files. In every phase a non-Ok helper state ends the phase
' early, a WindowsApplicationException is rethrown unchanged, and any other exception is wrapped
' with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Imports Jalralor.Editions.Common.Exceptions

Imports Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Imports WordExerciseComponent = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component

''' <summary>
''' Automatise les contrôles de l'exercice 4905
''' </summary>
Partial Friend Class AU3x4905
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


    ''' <summary>
    ''' Filled by PreInit, passed to SaveParamDocument in Init, and read by both Restore calls in
    ''' TestComplete. If PreInit did not run first, those calls would receive Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and reads and writes the pioPaths field. The code below also calls
    ''' it with Resources, as Paths(Resources), to get the working folder, and uses FullTemplatePath
    ''' for the template folder.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace is paired with a FinTrace on every way out of the method, including
        ' early returns and both catch blocks, so the trace never shows an unclosed phase.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' appel de la tache commune de PreInit
        Try
            ' Checked first, so nothing on disk is touched when Word is missing; the helper's
            ' non-Ok state is passed straight back to the caller.
            Dim prs As AssignedUnit.ReadyState = WordExerciseComponent.PreInit.isApplicationInstalled(Resources)
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return prs
            End If

            'on vide le template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' The template folder is emptied before the common tasks run, so Init later copies
            ' into an empty folder.
            WordExerciseComponent.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The returned settings object is the one TestComplete restores, so it must be
            ' captured here, before Init changes any document settings.
            pioUserParameters = WordExerciseComponent.PreInit.SaveParamApplication(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown with its original error number so an error raised by a helper is not
            ' wrapped a second time.
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Other exceptions become a WindowsApplicationException carrying this phase's number
            ' from enuExceptionNumber, with the original kept as the inner exception.
            nex.ErrorNumber = enuExceptionNumber.AU3x4905_PreInit_Error
            Trace.TraceError("Error : " + nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw nex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fois As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim fds As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim fdd As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim doc As Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            '-------------------------------------------------------------
            ' Copie du fichier de la source vers la destination
            '--------------------------------------------------------------

            fds = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The first copy sends File_SourceName_1 from the source folder to the working folder,
            ' renamed as File_DestinationName_1.
            fds.SourceFolder = Paths.SourceFilePath
            fds.DestinationFolder = Paths(Resources)
            fois = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fds.FileInfosList.Add(fois)

            Client.Plugin.Base.Component.FileSystem.FileCopy(fds)

            '-------------------------------------------------------------
            ' Copie du fichier de la source vers le template
            '--------------------------------------------------------------
            fdd = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The second copy uses the same source folder but targets the template folder that
            ' PreInit emptied.
            fdd.SourceFolder = Paths.SourceFilePath
            fdd.DestinationFolder = Paths.FullTemplatePath(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fdd)

            '-------------------------------------------------------------
            ' ouverture du fichier
            '--------------------------------------------------------------
            doc = WordExerciseComponent.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(fds.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The path opened here is the working-folder destination from the first copy, made
            ' absolute with GetFullPath; PreTest rebuilds the same path from Paths(Resources).
            doc.Activate()

            If Not doc Is Nothing Then
                WordExerciseComponent.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            '---------------------------------------------------------------
            ' Initialisation de l'application
            '---------------------------------------------------------------
            WordExerciseComponent.Init.SaveParamDocument(pioUserParameters)
            ' Settings are saved only after the exercise document is open and maximized, so they
            ' are taken from that state.
            WordExerciseComponent.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x4905_Init_Error
            Trace.TraceError("Error : " + nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw nex
        Finally
            ' Only the local references are cleared; the opened document stays open in Word for
            ' the later phases.
            fds = Nothing
            fois = Nothing
            fdd = Nothing
            doc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Guarded by the count because Word's ActiveDocument raises an error when no document
            ' is open; with zero documents, nothing is saved and the phase still succeeds.
            If WordExerciseComponent.ApplicationManager.Application.Documents.Count > 0 Then
                WordExerciseComponent.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x4905_InitComplete_Error
            Trace.TraceError("Error : " + nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw nex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim doc As Document = Nothing
        Try
            '------------------------------------------------------------------
            ' La méthode commonTasks effectue deux opérations : elle importe 
            ' les modifications de l'awu 4800 et enregistre les 
            ' modifications du document de travail
            '-------------------------------------------------------------------
            Dim prs As AssignedUnit.ReadyState = WordExerciseComponent.PreTest.CommonTasks(Resources)
            ' The checks run in order and the first non-Ok state is returned, so later checks
            ' assume the earlier ones passed.
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prs
            End If

            WordExerciseComponent.ApplicationManager.Activate()

            '-------------------------------------------------------------------
            ' ouvre le document et vérifie que l'award est en cours
            '-------------------------------------------------------------------
            prs = WordExerciseComponent.PreTest.GetDocument(Resources, doc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prs
            End If

            prs = WordExerciseComponent.PreTest.IsDocumentActive(Resources, doc)
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prs
            End If

            '-------------------------------------------------------------------
            ' vérifie que les signets sont présents dans le document
            '-------------------------------------------------------------------
            Dim bookmarks() As String = New String() {"e01"}
            ' Only the bookmark "e01" is required at this stage; Test checks a different set of
            ' bookmarks.
            prs = WordExerciseComponent.PreTest.IsBookmarkOK(Resources, doc, bookmarks)
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return prs
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x4905_PreTest_Error
            Trace.TraceError("Error : " + nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw nex
        Finally
            doc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Any Result the caller passed in is replaced, so only Score and Message set below reach
        ' the caller. Every graded outcome, pass or fail, returns an Ok ReadyState; the verdict is
        ' carried by Score, which is 0 or 100.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Test grades whatever document is active rather than reopening the working file; PreTest
        ' checked that it is open and active.
        Dim doc As Document = WordExerciseComponent.ApplicationManager.Application.ActiveDocument
        Try
            Dim i As Integer
            '-----------------------------------------------------
            ' Vérifie si l'utilisateur a activé le suivi 
            '-----------------------------------------------------
            If doc.Revisions.Count = CInt(Resources.GetStringValue("Var_ModificationCount")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-----------------------------------------------------
            ' Vérifie l'auteur des modifications (au choix :
            ' lent ou rapide
            '-----------------------------------------------------
            For i = 1 To doc.Revisions.Count
                ' Word collections are 1-based, hence 1 To Count. Each revision's author must
                ' equal one of two resource names. Because the operator is And, not AndAlso, both
                ' lookups run for every revision; the first revision by any other author gives
                ' response D.
                If doc.Revisions(i).Author <> Resources.GetStringValue("Var_RevisionOwner1") And doc.Revisions(i).Author <> Resources.GetStringValue("Var_RevisionOwner2") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Vérifie si les signets sont toujours présents dans le document
            If Not doc.Bookmarks.Exists("s01") Or Not doc.Bookmarks.Exists("s02") Or Not doc.Bookmarks.Exists("s03") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie les changements de révisions
            If Not IsRevisionMarieOk(doc) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-----------------------------------------------------
            ' Vérifie que les corrections dans le document 
            ' ont toutes une marque de révision
            '-----------------------------------------------------
            If doc.Range.Text.IndexOf(Resources.GetStringValue("Var_Correction1")) <> -1 _
            Or doc.Range.Text.IndexOf(Resources.GetStringValue("Var_Correction2")) <> -1 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-----------------------------------------------------
            ' Vérifie que toutes les acceptations et refus 
            ' des révisions ont été faites
            '-----------------------------------------------------
            If doc.Revisions.Count <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            ' Reached only when no check above returned early.
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x4905_Test_Error
            Trace.TraceError("Error : " + nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw nex
        Finally
            doc = Nothing
        End Try

        ' The "Ok" tag distinguishes a full pass in the trace from the lettered failures.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            '---------------------------------------------------------------
            ' Exécution des tâches communes
            '---------------------------------------------------------------
            Dim prs As AssignedUnit.ReadyState = WordExerciseComponent.TestComplete.CommonTasks(Resources)
            ' A None state from the common tasks is handled apart from other non-Ok states: the
            ' working and template folders are still emptied of open files first. If that cleanup
            ' fails, its state is returned in place of the original one.
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If prs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim sprs As AssignedUnit.ReadyState = WordExerciseComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If sprs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return sprs
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prs
            End If

            'on restore les parametres document utilisateur
            WordExerciseComponent.TestComplete.RestoreParamDocument(pioUserParameters)

            'on ferme le document de travail
            WordExerciseComponent.TestComplete.CloseWorkingFile(Resources, 1)

            'on ferme les autres document sauvegardés et non sauvegardés
            prs = WordExerciseComponent.TestComplete.CloseOtherFiles(Resources)
            ' CloseWorkingFile's result is not checked, but a failure to close the other files
            ' stops the phase before application settings are restored.
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prs
            End If

            'on restaure les parametres application de l'utilisateur
            WordExerciseComponent.TestComplete.RestoreParamApplication(pioUserParameters)

            '--------------------------------------------------------
            ' on ferme tous les fichiers ouverts dans les répertoires de travail
            '--------------------------------------------------------
            prs = WordExerciseComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The last step closes anything still open in the working and template folders, the
            ' two folders Init copied into.
            If prs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return prs
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU3x4905_TestComplete_Error
            Trace.TraceError("Error : " + nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Error numbers stored in WindowsApplicationException.ErrorNumber, one for each phase of this
    ''' class and one for IsRevisionMarieOk. Each is unique, so a logged error points to the phase
    ''' that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4905_PreInit_Error = 2021857
        AU3x4905_Init_Error = 2021858
        AU3x4905_InitComplete_Error = 2021859
        AU3x4905_PreTest_Error = 2021860
        AU3x4905_Test_Error = 2021861
        AU3x4905_TestComplete_Error = 2021862
        AU3x4905_IsRevisionMarieOk_Error = 2021863
    End Enum


End Class
