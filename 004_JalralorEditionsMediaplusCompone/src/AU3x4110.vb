' Runs one Word exercise through the host's lifecycle. PreInit checks that the application is
' installed, empties the template folder and saves the user's application settings. Init copies
' the exercise file and opens it maximized, and InitComplete marks it unsaved. PreTest checks the
' open document, Test scores it, and TestComplete restores the settings and closes the files. The
' settings held in pioUserParameters are shared across these phases, so PreInit must run before
' Init, PreTest and TestComplete. Each phase pairs DebutTrace with FinTrace on every exit and
' wraps unexpected exceptions in WindowsApplicationException with a phase-specific number, while
' an existing WindowsApplicationException passes through unchanged.
Option Explicit On

Imports System.IO

Imports MsWord = Microsoft.Office.Interop.Word

Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x4110
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Local enumerations "

    ''' <summary>
    ''' Only the first member has an explicit value, and each later member is one more than the one
    ''' before. Inserting or reordering members therefore shifts every number after it; for example
    ''' Get110Document_Error is 2021227 + 6 = 2021233.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4110_PreInit_Error = 2021227        ' "2021227"
        AU3x4110_Init_Error                     ' "2021228"
        AU3x4110_InitComplete_Error             ' "2021229"
        AU3x4110_PreTest_Error                  ' "2021230"
        AU3x4110_Test_Error                     ' "2021231"
        AU3x4110_TestComplete_Error             ' "2021232"
        AU3x4110_Get110Document_Error           ' "2021233"
    End Enum

#End Region

#Region " Members "

#End Region
    ''' <summary>
    ''' Application settings captured in PreInit and read by Init, PreTest and TestComplete, so it
    ''' is Nothing if those run without a successful PreInit.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so this class reads and writes pioPaths directly; code that holds the
    ''' object through the base type still reaches the base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Interface "

    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'TESTER LA PRESENCE D'Word 2007
            Dim lioReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state is handed back before the template folder is emptied, so nothing on
            ' disk changes when the installation check fails.
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            ' Emptied here because Init later copies into this same FullTemplatePath folder.
            BaseComponent.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'SAUVEGARDE DES PARAMETRES UTILISATEUR DE L'APPLICATION
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch posExcept As WindowsApplicationException

            ' This exception already carries its own error number, so after the trace is closed it
            ' is rethrown with a bare Throw, which keeps the original stack.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with the PreInit number and the original exception,
            ' logged, and thrown in its place.
            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4110_PreInit_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw Exc

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Only reached when every step succeeded; the base class supplies the final state.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As ReadyState

        Dim loWordDoc As MsWord.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fic As BaseComponent.FileInfos
        Dim folder As BaseComponent.FolderInfos
        Dim folderExe As BaseComponent.FolderInfos

        ' The outer Try exists for its Finally, which clears the locals on success and on both
        ' rethrow paths of the inner Try.
        Try

            'dossiers source et destination
            'fichier source et destination

            Try

                'Copie des fichiers EXE dans le dossier Formations
                folder = New BaseComponent.FolderInfos
                folder.SourceFolder = Paths.SourceFilePath
                ' The user's copy goes to Paths(Resources) under File_DestinationName_1, the same
                ' folder and name that Test later demands of the saved document.
                folder.DestinationFolder = Paths(Resources)
                fic = New BaseComponent.FileInfos( _
                       Resources.GetStringValue("File_SourceName_1"), _
                       Resources.GetStringValue("File_DestinationName_1"))
                folder.FileInfosList.Add(fic)

                BaseComponent.FileSystem.FileCopy(folder)

                'Copie des fichiers EXE dans le dossier Exe
                folderExe = New BaseComponent.FolderInfos
                folderExe.SourceFolder = Paths.SourceFilePath
                ' Unlike the first copy, no FileInfos entry is added here, so what is copied
                ' depends on how FileCopy handles an empty list.
                folderExe.DestinationFolder = Paths.FullTemplatePath(Resources)

                BaseComponent.FileSystem.FileCopy(folderExe)

                'ouverture du fichier
                'Ouverture du fichier source pour la rédaction de cet exercice.
                loWordDoc = My.Component.ApplicationManager.Application.Documents.Open( _
                           Path.GetFullPath(Path.Combine(folder.DestinationFolder, _
                           Resources.GetStringValue("File_DestinationName_1"))))
                ' The document was opened from the destination folder, joined with
                ' File_DestinationName_1 and normalised by GetFullPath; activating it makes the
                ' ActiveWindow below its window.
                loWordDoc.Activate()

                ' Maximize the window
                If Not (loWordDoc Is Nothing) Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWord.WdWindowState.wdWindowStateMaximize
                End If

                'SET FIRST PARAMETERS OF WORD DOCUMENT
                My.Component.Init.SaveParamDocument(pioUserParameters)

                'CHECK IF DS CONTROL CONSOLE IS OPEN OR NOT AND BRING IT TO FRONT ON TOP OF EVERYTHING
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch posExcept As WindowsApplicationException

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw

            Catch ex As Exception

                Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                Exc.ErrorNumber = enuExceptionNumber.AU3x4110_Init_Error
                Trace.TraceError("Error : " & Exc.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw Exc

            End Try

        Finally

            folder = Nothing
            fic = Nothing
            folderExe = Nothing
            loWordDoc = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' 1) sauvegarde du document sinon "Context is no more valid"

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Clearing Saved means Test scores 0 with Html_Response_A until the user saves the
                ' document themselves. The cast to _Document is used to set the flag, and the step
                ' is skipped when no document is open.
                CType(My.Component.ApplicationManager.Application.ActiveDocument, MsWord._Document).Saved = False
            End If

        Catch posExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4110_InitComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw Exc

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As ReadyState

        ' Must start as Nothing, because Get110Document leaves it unchanged when Word has no
        ' documents and then relies on it being Nothing.
        Dim loWordDoc As MsWord.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim loReadyState As ReadyState
            'TESTS COMMUNS
            loReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below returns its non-Ok state at once. Later checks can therefore assume
            ' the earlier ones passed; for example, IsDocumentActive only receives a document
            ' already found by name.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return loReadyState
            End If

            ' Check if WORD is visible ; activate it if necessary
            My.Component.ApplicationManager.Activate()

            'Obtenir une réference au document active 
            loReadyState = Get110Document(Resources, loWordDoc, Resources.GetStringValue("File_DestinationName_1"))
            ' A missing document yields ShowDialogAndStartAgain from Get110Document rather than an
            ' exception.
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return loReadyState
            End If

            'Vérification que le fichier ouvert par l'exercice est actif .
            loReadyState = My.Component.PreTest.IsDocumentActive(Resources, loWordDoc)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            '1 ) Verification de la valeur de l'entete
            loReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, loWordDoc, pioUserParameters)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            '5) Verification de l'existence et de la valeur des signets
            ' a)Texte de l'entete de la 1ere page
            Dim sBookMarks() As String = New String() {"e01"}

            ' Only bookmark e01 is checked; adding names to sBookMarks extends the check.
            loReadyState = My.Component.PreTest.IsBookmarkOK(Resources, loWordDoc, sBookMarks)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

        Catch posExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4110_PreTest_Error
            Trace.TraceError("Error " & Exc.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw Exc

        Finally

            loWordDoc = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' result is replaced with a new Result before any check, so the caller never sees values from
    ''' an earlier call. Both failed checks still return Ok with Score 0, because a wrong answer is
    ''' a graded outcome, not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim loWordDoc As MsWord.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Initialize default result
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Get a reference to the working document
        loWordDoc = My.Component.ApplicationManager.Application.ActiveDocument

        ' ActiveDocument is read before this Try, so a failure there propagates without the
        ' Test_Error number.
        Try
            'Document sauvegardé ?
            If loWordDoc.Saved = False Then
                ' Any unsaved change, including the flag cleared in InitComplete, fails here
                ' before the path check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Dans notre dossier MediaPlus / Formations ?
            If loWordDoc.FullName.ToLower <> Path.GetFullPath( _
            Path.Combine( _
                Paths(Resources), _
                Resources.GetStringValue("File_DestinationName_1"))).ToLower Then
                ' Reached when the document's full path differs from the copy Init opened. Both
                ' sides are lower-cased, so C:\A\Doc.docx and c:\a\doc.docx count as equal, while
                ' saving under another folder or name scores 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Full marks only when the document is saved and sits at the expected path.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch posExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4110_Test_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw Exc

        Finally

            loWordDoc = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim loReadyState As ReadyState

            'SAUVEGARDE DES PARAMETRES UTILISATEUR DE L'APPLICATION
            loReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes every file in the destination and
                ' template folders, and a failed close is returned in its place. Other non-Ok
                ' states return without closing anything.
                If loReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermeture des fichiers exos
                    Dim loCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If loCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loCloseState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            Else
                'RESTAURATION DES PARAMETRES DOCUMENT
                My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

                'FERMER LES FICHIERS EXEMPLES AVANT DE LES EFFACER
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                'FERMER TOUT LES FICHIERS (OREBO...) SAUF LES DOCUMENTS WORDS
                loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' A failure here returns before the application settings are restored and before
                ' the folder files are closed.
                If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return loReadyState
                End If

                'RESTAURATION DES PARAMETRES UTILISATEUR DE L'APPLICATION
                My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

                'Fermeture des fichiers exos
                loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                ' Runs last, after both parameter sets are restored, and covers both the
                ' destination and the template folders.
                If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return loReadyState
                End If
            End If

        Catch posExcept As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim Exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Exc.ErrorNumber = enuExceptionNumber.AU3x4110_TestComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw Exc

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every restore and close step succeeded.
        Return MyBase.TestComplete

    End Function

#End Region
    'RECUPERER LE FICHIER 110
    Private Function Get110Document(ByVal resources As V1.ResourceManager, ByRef oDocument As MsWord.Document,
                                    ByVal sDocumentName As String) As ReadyState
        ' Message box content that is filled and returned only when the document is not found.
        Dim loMessageBoxContent As New V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Get110Document")
        Try

            With My.Component.ApplicationManager.Application
                ' The ByRef parameter serves as the loop variable. A match exits with it set, and
                ' each non-match resets it to Nothing, so a full pass without a match leaves it
                ' Nothing. With no documents the loop never runs and the caller's value stays.
                For Each oDocument In .Documents
                    ' Name is the file name without its folder, so a file with the same name
                    ' opened from another folder also matches.
                    If oDocument.Name = sDocumentName Then
                        Exit For
                    Else
                        oDocument = Nothing
                    End If
                Next oDocument

                ' A document not found becomes ShowDialogAndStartAgain carrying a warning box with
                ' a single OK button, instead of an exception.
                If oDocument Is Nothing Then
                    ' Window was closed
                    With loMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_C")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Get110Document", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, loMessageBoxContent)
                End If

            End With

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Get110Document", "Ok")

            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch posEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Get110Document")

            Throw

        Catch ex As Exception

            Dim Exc As New WindowsApplicationException( _
                "Une erreur est survenue durant la récupération de la référence au document de travail de l'AU en cours", _
                ex)
            ' Wrapped with this function's own number, separate from that of the PreTest caller.
            Exc.ErrorNumber = enuExceptionNumber.AU3x4110_Get110Document_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Get110Document")

            Throw Exc

        End Try

    End Function

End Class
