' Runs one Word exercise through its lifecycle phases and grades how the learner set up footnotes.
' PreInit checks that the application is installed, empties the template folder and saves the
' application settings into pioUserParameters. Init copies the exercise file into the work folder
' and the template folder, opens the work copy in Word and applies document settings. PreTest
' checks that the copy is open, active and holds the expected bookmarks, and Test scores the
' active document. TestComplete restores the saved settings and closes the files. Each phase stops
' at the first non-Ok ReadyState and returns it; otherwise it ends with the base class result.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU3x4809
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then read by Init and TestComplete. The phases
    ''' must run in order: if PreInit returns early or fails before the save, this stays Nothing and
    ''' the later phases pass Nothing on.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' The generic catch of each phase stamps one of these numbers on the wrapped exception, so a
    ''' logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4809_PreInit_Error = 2021936
        AU3x4809_Init_Error = 2021938
        AU3x4809_InitComplete_Error = 2021940
        AU3x4809_PreTest_Error = 2021942
        AU3x4809_Test_Error = 2021943
        AU3x4809_TestComplete_Error = 2021944
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim ioGuid As System.Guid

            Return ioGuid
        End Get
    End Property

#Region "Init"

    ''' <summary>
    ''' Utilisé pour affecter un path spécifique (ex:g_strInstall dans 8x)
    ''' </summary>        	
    Protected Property Paths() As Component.Paths
        Get
            ' Reads and writes the base class field, so this class and the base share one Paths
            ' object. Paths(Resources) elsewhere goes through the default indexed member of
            ' Component.Paths and gives the work folder, while FullTemplatePath(Resources) gives
            ' the template folder.
            Return MyBase.pioPaths
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
#Region "Test si installation de l'application"
            ' If the installation check is not Ok, its state is returned as it is, before any
            ' folder is emptied or setting saved, and the base PreInit is not reached.
            Dim oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
#End Region

#Region "Nettoyage répertoire DestinationFolder"
            ' Clears the template folder first, so Init's second copy lands in a folder with no
            ' files left from an earlier run.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
#End Region

#Region "CommonTasks"
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
#End Region

#Region "Sauvegarde des parametres de l'application"
            ' Kept in the field so that Init can apply the document settings and TestComplete can
            ' restore both kinds of settings later.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
#End Region

        Catch Err As WindowsApplicationException
            ' A WindowsApplicationException from a helper is rethrown with a bare Throw, which
            ' keeps its own error number and stack. Any other exception is wrapped below with the
            ' PreInit number.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            'Déclaration de l'erreur
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            'Déclaration du Numéro d'erreur technique la combinaison donne le n° d'erreur technique
            Err.ErrorNumber = enuExceptionNumber.AU3x4809_PreInit_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw Err
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base PreInit then decides the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim WordDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFileInfos As FileInfos
        Dim oFoldersInfos As FolderInfos
        Dim oTemplateFoldersInfos As FolderInfos
        Try

#Region "Copie du template dans le Work Path"
            ' First copy: the source file named by File_SourceName_1 is copied into the work
            ' folder under the name File_DestinationName_1.
            oFoldersInfos = New FolderInfos
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)

            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFoldersInfos.FileInfosList.Add(oFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

#End Region

#Region "Copie du template dans le template Path"

            ' Second copy into the template folder, set up with no FileInfos entry, unlike the
            ' first copy.
            oTemplateFoldersInfos = New FolderInfos
            oTemplateFoldersInfos.SourceFolder = Paths.SourceFilePath
            oTemplateFoldersInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplateFoldersInfos)

#End Region

#Region "Ouvrir le document"

            ' Opens the work-folder copy, built from the same DestinationFolder and
            ' File_DestinationName_1 as the first copy, so the copy and the open must keep using
            ' matching names. PreTest later rebuilds this same path to find the document.
            WordDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))

            WordDocument.Activate()


            If Not WordDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
#End Region

#Region "Change Global Parameters"
            ' Applies document settings from the values PreInit saved.
            My.Component.Init.SaveParamDocument(pioUserParameters)
#End Region

#Region "Final Tasks"

            My.Component.Init.FinalTasks(Me.Resources, Paths)

#End Region

        Catch Err As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            'Déclaration de l'erreur
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            'Déclaration du Numéro d'erreur technique  la combinaison donne le n° d'erreur technique
            Err.ErrorNumber = enuExceptionNumber.AU3x4809_Init_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw Err
        Finally
            ' Only the local references are cleared, on both success and failure. The opened
            ' document stays open in Word for the learner, and TestComplete closes it.
            oFoldersInfos = Nothing
            oFileInfos = Nothing
            oTemplateFoldersInfos = Nothing
            WordDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

#End Region

#Region "Test"

    Public Overrides Function PreTest() As ReadyState
        Dim Doc As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            ' Each check below returns the first non-Ok state it meets. Later checks run only
            ' after the earlier ones passed.
            Dim oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Brings Word forward before the document is looked up and its active state is
            ' checked.
            My.Component.ApplicationManager.Activate()

            ' Doc starts as Nothing and is handed to GetDocument with the work-folder path built
            ' as in Init. The next two checks then use that Doc.
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, Doc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, Doc)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

#Region "IsBookmarkOK"
            ' The exercise document must hold bookmarks named e01 and t01 for the pre-test to
            ' pass.
            Dim Bookmarks As String() = {"e01", "t01"}

            oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, Doc, Bookmarks)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

#End Region

        Catch Err As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Déclaration de l'erreur
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            'Déclaration du Numéro d'erreur technique  la combinaison donne le n° d'erreur technique
            Err.ErrorNumber = enuExceptionNumber.AU3x4809_PreTest_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw Err
        Finally
            Doc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New Result
        ' Grades whatever document is active, not the one PreTest found, so it relies on PreTest
        ' having confirmed the work copy is active. This read sits outside the Try, so an error
        ' here propagates without the Test error number.
        oDoc = My.Component.ApplicationManager.Application.ActiveDocument
        Try

            ' The footnote numbering style must be lowercase letters (a, b, c…). The style is
            ' checked first, so a document with the wrong style and three footnotes gets Response
            ' A, not B.
            If oDoc.Footnotes.NumberStyle <> Microsoft.Office.Interop.Word.WdNoteNumberStyle.wdNoteNumberStyleLowercaseLetter Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Zero or one footnote passes this check. Two or more gives a score of 0 with Response
            ' B.
            If oDoc.Footnotes.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Both checks passed, so the score is full. In every graded case the ReadyState is Ok;
            ' the verdict travels only in result.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Err As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            'Déclaration de l'erreur
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            'Déclaration du Numéro d'erreur technique la combinaison donne le n° d'erreur technique
            Err.ErrorNumber = enuExceptionNumber.AU3x4809_Test_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw Err
        Finally
            oDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' If CommonTasks returns None, files in the work and template folders are still
            ' closed. A failure from that closing is returned in place of None. Any other non-Ok
            ' state is returned without closing anything.
            Dim oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Me.Resources)

                    If oReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

#Region "Restauration des parametres du document"
            ' Document settings are restored before the working file is closed. Then the other
            ' files are closed, the application settings are restored, and finally everything in
            ' both folders is closed.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
#End Region

#Region "Fermeture du document travail"
            ' The state returned by CloseWorkingFile is not checked, so the sequence goes on even
            ' if closing the working file did not succeed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
#End Region

#Region "Fermeture des autres documents"
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
#End Region

#Region "ApplicationRestore"
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
#End Region

#Region "Fermeture de tous les fichiers dans les répertoires de travail Template et Exercice"

            ' Last cleanup step, covering the same two folders that Init copied into.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Me.Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
#End Region

        Catch Err As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'Déclaration de l'erreur
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            'Déclaration du Numéro d'erreur technique et la combinaison donne le n° d'erreur technique
            Err.ErrorNumber = enuExceptionNumber.AU3x4809_TestComplete_Error
            'Trace de l'erreur
            Trace.TraceError("Error : " & Err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw Err
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
