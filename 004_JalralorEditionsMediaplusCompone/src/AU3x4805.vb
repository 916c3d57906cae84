' Drives one Word exercise through a fixed lifecycle of PreInit, Init, InitComplete, PreTest, Test
' and TestComplete, which must run in that order. PreInit checks the application and saves the
' user's application settings into pioUserParameters, and TestComplete later restores them from
' that field. Init copies the exercise file into the working and template folders, opens it, and
' saves the document settings. PreTest checks the opened document's state, Test grades its header
' and footer setup, and TestComplete restores settings and closes the files. Each stage rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own stage error
' number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word


Friend Class AU3x4805
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Set by PreInit and read by Init and TestComplete, so those stages need PreInit to have
    ''' reached its save step first; if PreInit returns early, this field stays Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Each lifecycle stage has its own consecutive number, so a wrapped exception's ErrorNumber
    ''' shows which stage failed; for example, a failure inside PreTest carries 2021822.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ' PREINIT
        AU3x4805_PreInit_Error = 2021819
        ' INIT
        AU3x4805_Init_Error = 2021820
        ' INITCOMPLETE
        AU3x4805_InitComplete_Error = 2021821
        ' PRETEST
        AU3x4805_PreTest_Error = 2021822
        'TEST
        AU3x4805_Test_Error = 2021823
        'TESTCOMPLETE
        AU3x4805_TestComplete_Error = 2021824
    End Enum


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim lioGuid As System.Guid
            Return lioGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member with the Word component's Paths type, so this class reaches
    ''' FullTemplatePath and SourceFilePath. Paths(Resources) gives the working folder that Init
    ''' copies into and that PreTest and TestComplete use again.
    ''' </summary>
    Protected Shadows Property Paths() As Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Stops at the installation check and returns its state without touching any folders; the base
    ''' PreInit runs only after every step here succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state returns before the template folder is emptied and before user
            ' parameters are saved.
            lioReadyState = My.Component.PreInit.IsApplicationInstalled(Resources)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            ' supprimer le contenu du dossier .\Template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Common preparation for the application's process. It runs before
            ' SaveParamApplication, so the saved parameters are taken after these tasks have run.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Keeps the user's application settings so TestComplete can pass them back to
            ' RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch lex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lex
        Catch ex As Exception
            ' Any exception not already a WindowsApplicationException is wrapped here, with the
            ' original kept as inner exception, and tagged with the PreInit number.
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = enuExceptionNumber.AU3x4805_PreInit_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file, opens the working copy in Word, maximizes its window, then records
    ''' document settings before the final Init tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWord As Microsoft.Office.Interop.Word.Document
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim lioFolderInfos As FolderInfos
        Dim lioFileInfos As FileInfos
        Dim lioFolderInfos2 As FolderInfos
        Try

            ' ouvrir le document
            lioFolderInfos = New FolderInfos
            ' The file is copied from the source folder into the working folder Paths(Resources),
            ' under the name File_DestinationName_1 from the resources.
            lioFolderInfos.SourceFolder = Paths.SourceFilePath
            lioFolderInfos.DestinationFolder = Paths(Resources)

            ' ajouter le fichier Word dans la description des fichiers à copier
            lioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            lioFolderInfos.FileInfosList.Add(lioFileInfos)

            ' copier le fichier Word dans le dossier temporaire
            FileSystem.FileCopy(lioFolderInfos)

            ' The second copy targets the template folder that PreInit emptied. It starts with a
            ' new FolderInfos and adds no FileInfos entry, unlike the first copy.
            lioFolderInfos2 = New FolderInfos
            lioFolderInfos2.SourceFolder = Paths.SourceFilePath
            lioFolderInfos2.DestinationFolder = Paths.FullTemplatePath(Resources)
            ' copier le fichier Word dans le dossier enitemplate
            FileSystem.FileCopy(lioFolderInfos2)

            ' Opens the copy in the working folder, not the source file, so the user edits and
            ' Test grades that copy. GetFullPath turns the combined path into an absolute one.
            loWord = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(lioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            loWord.Activate()
            If (Not loWord Is Nothing) Then
                ' Maximise la fenetre du document
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' stocker les paramètres utilisateurs pour le document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' tâches executées à la fin de la phase Init
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch lex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lex
        Catch ex As Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = enuExceptionNumber.AU3x4805_Init_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lioEx
        Finally
            ' Runs on every exit, including exceptions, and drops the local references to the
            ' document and copy descriptions.
            lioFolderInfos = Nothing
            lioFileInfos = Nothing
            lioFolderInfos2 = Nothing
            loWord = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the active document only when Word has at least one open document, so the working copy
    ''' on disk matches what was opened before testing starts.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch lex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = enuExceptionNumber.AU3x4805_InitComplete_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lioEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Runs checks in a fixed order, and the first non-Ok state is returned at once, skipping later
    ''' checks and MyBase.PreTest. Only a document that passes all of them reaches Test.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim loWord As Microsoft.Office.Interop.Word.Document
        Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Les tâches standards à exécuter dans cette phase pour la quasi totalité des automations
        Try

            lioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Brings the application forward before looking up the document, which later checks
            ' need to be active.
            My.Component.ApplicationManager.Activate()

            ' Builds the same working-folder path Init opened, and GetDocument fills loWord by
            ' reference for the later checks.
            lioReadyState = My.Component.PreTest.GetDocument(Resources, loWord, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' vérifier que le document est actif
            lioReadyState = My.Component.PreTest.IsDocumentActive(Resources, loWord)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If
            ' One-element array naming the single bookmark the document must contain.
            Dim larSignets(0) As String
            larSignets(0) = "e01"
            lioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, loWord, larSignets)

            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Checks the document's section count against 2. Test later reads Sections.Item(2), so
            ' it depends on this check for a second section.
            lioReadyState = My.Component.PreTest.CountSectionOk(Resources, loWord, 2)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

        Catch lex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lex
        Catch ex As Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = enuExceptionNumber.AU3x4805_PreTest_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lioEx
        Finally
            loWord = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Grades the active document with three checks in order; the first that fails sets Score 0 and
    ''' its own message and returns. A wrong answer still returns an Ok ready state, because it is a
    ''' graded result and not an error. Example: a document that keeps a different first page header
    ''' gets Html_Response_A, whatever its other settings.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim loWord As Microsoft.Office.Interop.Word.Document
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Read outside the Try, so an exception here escapes without the Test error number.
        loWord = My.Component.ApplicationManager.Application.ActiveDocument

        ' Exécuter les tests et renseigner les différentes propriétés du result
        Try
            If loWord.PageSetup.DifferentFirstPageHeaderFooter <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf loWord.PageSetup.OddAndEvenPagesHeaderFooter = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf loWord.Sections.Item(2).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' renseigner result si la réponse de l'utilisateur était correcte
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch lex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = enuExceptionNumber.AU3x4805_Test_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lioEx
        Finally
            loWord = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ' Restaurer l'environnement et fermer l'application
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state means the common tasks did not complete. Unless the state is None,
            ' files in the working and template folders are closed before returning.
            lioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lioCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If that cleanup also fails, its state is returned in place of the
                    ' common-task state; otherwise the original state is returned.
                    If lioCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' Closes the working file. The 1 appears to match the _1 suffix of the resource file
            ' names used in Init and PreTest.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Last step. It closes whatever remains open in both folders, and only an Ok result
            ' lets the base TestComplete run.
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If lioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If
        Catch lex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lex
        Catch ex As Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = enuExceptionNumber.AU3x4805_TestComplete_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lioEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
