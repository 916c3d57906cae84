' Runs the lifecycle phases of a Word exercise. PreInit checks that the application is installed,
' empties the template folder and captures the user's application settings into pioUserParameters.
' Init copies the source file and the template into their working folders, opens the copy
' maximized and records document settings. PreTest reopens that copy and checks its bookmarks,
' paragraph count and styles. TestComplete restores the captured settings and closes the files.
' Each phase either returns the first non-Ok ReadyState it meets or, on success, returns the base
' class result; non-library exceptions are wrapped with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.IO


Partial Friend Class AU3x4814
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Variables "

    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then read by SaveParamDocument in Init and by
    ''' both Restore calls in TestComplete. Those phases therefore depend on PreInit having reached
    ''' its last step, which it does not do when the install check is not Ok.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters


#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Plain pass-through to pioPaths. Below it is used both for its members (SourceFilePath,
    ''' FullTemplatePath) and through its default indexer with Resources, which gives the working
    ''' folder where the copied file lives.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Only the first member has an explicit value, so each later one is one higher: Init_Error is
    ''' 2022020, LevelOk_Error is 2022019 + 7 = 2022026 and StyleParagraphOk_Error is 2022027.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4814_PreInit_Error = 2022019
        AU3x4814_Init_Error
        AU3x4814_InitComplete_Error
        AU3x4814_PreTest_Error
        AU3x4814_Test_Error
        AU3x4814_TestComplete_Error
        AU3x4814_CountParagraphOk_Error
        AU3x4814_LevelOk_Error
        AU3x4814_StyleParagraphOk_Error
    End Enum

#End Region

#Region " Fonctions "

#Region " Fonctions Lifecycle "

    ''' <summary>
    ''' Nothing on disk is touched until isApplicationInstalled reports Ok; any other state is
    ''' handed back unchanged to the caller.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim rdyReadyState As ReadyState
            rdyReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If rdyReadyState.ReadyState = enuReadyState.Ok Then
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdyReadyState
            End If
            ' Emptying the template folder here means the template copy made in Init lands in an
            ' empty folder.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' This value is kept for the rest of the lifecycle; see pioUserParameters.
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch wexException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps an exception that already carries an ErrorNumber intact instead
            ' of wrapping it a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with PreInit_Error (2022019), keeps the original as
            ' inner exception and is written to the trace before being thrown.
            Dim jalralorException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x4814_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", jalralorException.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileFrom As FileInfos
        Dim sourceFolder As FolderInfos
        Dim destFolder As FolderInfos
        Try
            Try
                'Copie du fichier crep
                sourceFolder = New FolderInfos()
                sourceFolder.SourceFolder = Paths.SourceFilePath
                sourceFolder.DestinationFolder = Paths(Resources)
                ' The pair of resource names lets the copy rename the file: File_SourceName_1 in
                ' SourceFilePath becomes File_DestinationName_1 in the working folder. PreTest
                ' later opens that same destination name.
                fileFrom = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                sourceFolder.FileInfosList.Add(fileFrom)
                FileSystem.FileCopy(sourceFolder)

                'Copie du template
                destFolder = New FolderInfos()
                destFolder.SourceFolder = Paths.SourceFilePath
                destFolder.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
                ' Same source folder, but the destination is the template folder that PreInit
                ' emptied.
                FileSystem.FileCopy(destFolder)

                'Ouverture fichier
                oDocument = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Path.GetFullPath(Path.Combine(sourceFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                oDocument.Activate()
                If Not oDocument Is Nothing Then
                    ' Maximizing goes through ActiveWindow, so it relies on the document just
                    ' activated being the active one.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                'Sauvegarde des paramètres du document
                My.Component.Init.SaveParamDocument(Me.pioUserParameters)

                My.Component.Init.FinalTasks(Resources, Paths)

            Catch wexException As Common.Exceptions.WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim jalralorException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                jalralorException.ErrorNumber = enuExceptionNumber.AU3x4814_Init_Error
                Trace.TraceError(String.Concat("Error : ", jalralorException.ToString()))
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw jalralorException
            End Try
        Finally
            ' Runs on success and on failure. Clearing oDocument only drops this reference; the
            ' document stays open in Word, which is what InitComplete then saves.
            sourceFolder = Nothing
            fileFrom = Nothing
            destFolder = Nothing
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no document open, ActiveDocument would raise an error, so the save is skipped
            ' instead.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch wexException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The message repeats the initialization text, but the number is InitComplete_Error
            ' (2022021), which tells the two phases apart.
            oException.ErrorNumber = enuExceptionNumber.AU3x4814_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim rdyState As ReadyState
            ' Each check below runs only if every earlier one returned Ok. The first non-Ok state
            ' is returned as-is, and base PreTest is reached only when all checks pass.
            rdyState = My.Component.PreTest.CommonTasks(Resources)
            If rdyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdyState
            End If
            ' The application is activated before the document is looked up, so the lookup and the
            ' active-document check run against the foreground instance.
            My.Component.ApplicationManager.Activate()

            'Chargement du fichier à modifier
            rdyState = My.Component.PreTest.GetDocument(Resources, oDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If rdyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdyState
            End If
            rdyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If rdyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdyState
            End If

            'Tests d'intégrité du résultat
            Dim tabBookmarks(0 To 4) As String
            'Initialisation du tableau listant les bookmark qui doivent être rencontrés sinon arrêt du traitement
            tabBookmarks(0) = "s01"
            tabBookmarks(1) = "s02"
            tabBookmarks(2) = "s03"
            tabBookmarks(3) = "s04"
            tabBookmarks(4) = "s05"

            ' All five bookmarks s01 to s05 must be present. If IsBookmarkOK returns a non-Ok
            ' state, that state is returned and neither paragraph check runs.
            rdyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, tabBookmarks)
            If rdyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdyState
            End If
            ' Paragraph count is checked before paragraph styles; a count failure stops the phase
            ' before the style check.
            rdyState = Me.CountParagraphOk(Resources, oDocument)
            If rdyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdyState
            End If
            rdyState = Me.StyleParagraphOk(Resources, oDocument)
            If rdyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x4814_PreTest_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw jalralorException
        Finally
            ' Only the local reference is released; the document is not closed here.
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim rstReadyState As ReadyState
            ' A None state is handled specially. The working and template folders are closed
            ' first, and if that close fails its state is returned instead. For example, if
            ' CommonTasks returns None and the close returns Ok, None is returned and base
            ' TestComplete is not called.
            rstReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If rstReadyState.ReadyState <> enuReadyState.Ok Then
                If rstReadyState.ReadyState = enuReadyState.None Then
                    Dim rstCloseState As ReadyState
                    rstCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rstCloseState.ReadyState <> enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return rstCloseState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rstReadyState
            End If

            'Restauration type paragraphe
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)
            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermeture du template
            rstReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the remaining files fails, application settings are not restored and the
            ' final folder-wide close does not run.
            If rstReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rstReadyState
            End If
            'Restauration des paramètres de Word
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)
            ' The last step closes whatever is still open in the working and template folders,
            ' after application settings have been restored.
            rstReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If rstReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rstReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            jalralorException.ErrorNumber = enuExceptionNumber.AU3x4814_TestComplete_Error
            Trace.TraceError("Error : " & jalralorException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw jalralorException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Returns True when the first paragraph of oRange is at outline level 2, or else when oStyle's
    ''' paragraph format is. The range is tested first, so a range at level 1 with a level-2 style
    ''' still gives True. With both arguments left as Nothing, the result is False. Errors are
    ''' numbered LevelOk_Error (2022026).
    ''' </summary>
    Private Function LevelOk(Optional ByVal oRange As Microsoft.Office.Interop.Word.Range = Nothing, Optional ByVal oStyle As Microsoft.Office.Interop.Word.Style = Nothing) As Boolean
        Dim rmbFunctionResult As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "LevelOk")
        Try

            If Not oRange Is Nothing AndAlso oRange.Paragraphs(1).OutlineLevel = Microsoft.Office.Interop.Word.WdOutlineLevel.wdOutlineLevel2 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LevelOk", "True")
                Return True
            End If
            ' Reached only when the range is missing or not at level 2. AndAlso keeps a Nothing
            ' style from being dereferenced.
            If Not oStyle Is Nothing AndAlso oStyle.ParagraphFormat.OutlineLevel = Microsoft.Office.Interop.Word.WdOutlineLevel.wdOutlineLevel2 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LevelOk", "True")
                Return True
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LevelOk", "False")
            Return False
        Catch wexException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LevelOk")
            Throw
        Catch ex As Exception
            Dim erException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LevelOk du point : " & Me.GetType.ToString, ex)
            erException.ErrorNumber = enuExceptionNumber.AU3x4814_LevelOk_Error
            Trace.TraceError("Error : " & erException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "LevelOk")
            Throw erException
        End Try
    End Function

#End Region

End Class
