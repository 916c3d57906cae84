' Runs a Word mail-merge exercise as a series of phase overrides that the base Manager calls in
' turn: PreInit, Init, InitComplete, PreTest and TestComplete. PreInit checks that the application
' is installed, empties the template folder and saves the user's application settings into
' pioUserParameters. Init copies the two resource-named files and opens the first one.
' InitComplete attaches the second file as the mail-merge data source. PreTest checks the
' document, its bookmark and its merge state, and TestComplete restores the saved settings and
' closes the files. Every phase uses the same error pattern and, on success, ends by returning the
' base implementation's result.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common

Friend Class AU3x4712
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Propriétés"

    '-----------------------------------------------------------------------
    ' Propriétés
    '-----------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Déclaration des variables internes"

    '-----------------------------------------------------------------------
    ' Déclaration des variables internes
    '-----------------------------------------------------------------------
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#End Region

#Region "Gestions des erreurs"

    '-----------------------------------------------------------------------
    ' Exceptions pour les MEP Classe 02
    '-----------------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase wraps unexpected exceptions with its own number from this enum, so a logged
        ''' error shows which phase failed.
        ''' </summary>
        AU3x4712_PreInit_Error = 2021917
        AU3x4712_Init_Error = 2021919
        AU3x4712_InitComplete_Error = 2021922
        AU3x4712_PreTest_Error = 2021924
        AU3x4712_Test_Error = 2021925
        AU3x4712_TestComplete_Error = 2021926
    End Enum

#End Region

#Region "Appel des événements"

    '-----------------------------------------------------------------------
    ' Etapes successives : PréInit
    '-----------------------------------------------------------------------

    Public Overrides Function PreInit() As ReadyState
        ' Every exit path below closes this trace with a matching FinTrace call, including early
        ' returns and rethrows, so the begin and end entries stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ioReadyState As ReadyState

            ' A non-Ok state returns right away, skipping the folder cleanup and the parameter
            ' save, so pioUserParameters stays unset for the later phases.
            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            ' Clears the template folder before Init copies fresh files into it.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' These are the user's application settings, saved before the exercise changes
            ' anything. TestComplete hands this same object to RestoreParamApplication, so PreInit
            ' must run before Init and TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own number, so it is rethrown
            ' unchanged and only the trace is closed.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ioEx As System.Exception
            ' Any other exception is wrapped with the class name and the PreInit number, with the
            ' original exception kept as the inner exception.
            Dim ioExAu As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioExAu.ErrorNumber = enuExceptionNumber.AU3x4712_PreInit_Error

            Trace.TraceError("Error : " & ioExAu.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioExAu
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when every step above succeeded without an early return.
        Return MyBase.PreInit()
    End Function

    '-----------------------------------------------------------------------
    ' Etapes successives : Init
    '-----------------------------------------------------------------------

    Public Overrides Function Init() As ReadyState
        Dim ioFolderInfos As FolderInfos
        Dim ioFileInfos As FileInfos
        Dim ioFolderInfosTemplate As FolderInfos
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' The inner Try turns failures into WindowsApplicationException. The outer Finally
            ' clears the local references whether the phase succeeds or throws.
            Try

                'Récupérer les fichiers nécessaires au bon fonctionnement du test(en précisant le chemin d'accés complet)
                ioFolderInfos = New FolderInfos
                ' The files are copied from the shared source folder into the working folder,
                ' which is resolved from Resources.
                ioFolderInfos.SourceFolder = Paths.SourceFilePath
                ioFolderInfos.DestinationFolder = Paths(Resources)

                ' The source and destination names come in pairs from resource keys. Pair 1 is the
                ' working document that is opened below, and pair 2 later becomes the merge data
                ' source in InitComplete.
                ioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                ioFolderInfos.FileInfosList.Add(ioFileInfos)

                ioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
                ioFolderInfos.FileInfosList.Add(ioFileInfos)

                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

                'Ouvrir le fichier de travail créé dans le dossier Jalralor
                'Copier des fichiers dans le dossier Template
                ioFolderInfosTemplate = New FolderInfos
                ' The template copy uses the same source folder but adds no FileInfos, so what
                ' gets copied depends entirely on FileCopy's handling of an empty list.
                ioFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
                ioFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfosTemplate)

                ' The path is rebuilt from the destination folder and the destination name of pair
                ' 1, so it points at the copy and not at the source file.
                oDoc = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                oDoc.Activate()
                If Not oDoc Is Nothing Then
                    ' Maximizes the active Word window once the working document has been opened
                    ' and activated.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                'système de sauvegarde
                My.Component.Init.SaveParamDocument(pioUserParameters)
                ' Runs after the document settings are saved, as the last step before the base
                ' Init.
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ioEx As System.Exception
                Dim ioExAu As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
                ioExAu.ErrorNumber = enuExceptionNumber.AU3x4712_Init_Error

                Trace.TraceError("Error : " & ioExAu.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw ioExAu
            End Try

        Finally
            ' Clearing the locals, including the Word document reference, happens on both success
            ' and failure.
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            ioFolderInfosTemplate = Nothing
            oDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    '-----------------------------------------------------------------------
    ' Etapes successives : InitComplete
    '-----------------------------------------------------------------------

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no document open, the merge setup and the save are skipped without error, and
            ' the base InitComplete still runs.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Works on ActiveDocument, which is expected to be the working file that Init
                ' opened and activated.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                ' Attaches the copy of pair 2 from the working folder as the data source of a
                ' form-letter merge. The main document type is set first so that OpenDataSource
                ' applies to a form letter.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))))

                ' Saving keeps the updated fields and the merge link in the working file for the
                ' PreTest checks.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ioEx As System.Exception
            Dim ioExAu As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioExAu.ErrorNumber = enuExceptionNumber.AU3x4712_InitComplete_Error

            Trace.TraceError("Error : " & ioExAu.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioExAu
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '-----------------------------------------------------------------------
    ' Etapes successives : PréTest
    '-----------------------------------------------------------------------

    Public Overrides Function PreTest() As ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim ioReadyState As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Each check below returns its non-Ok state immediately, so the first failing check
            ' decides the result and the later checks are not run.
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' GetDocument fills oDoc with the document found at the working-folder copy of pair 1,
            ' and that document is then passed to the later checks.
            ioReadyState = My.Component.PreTest.GetDocument(Resources, oDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDoc)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Only bookmark e01 is expected in the working document.
            Dim listeSignetsAttendus As String() = {"e01"}
            ioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDoc, listeSignetsAttendus)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' The last check confirms that the merge setup made in InitComplete is still present
            ' in the document.
            ioReadyState = My.Component.PreTest.isMergedDocument(Resources, oDoc)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ioEx As System.Exception
            Dim ioExAu As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ioEx)
            ioExAu.ErrorNumber = enuExceptionNumber.AU3x4712_PreTest_Error

            Trace.TraceError("Error : " & ioExAu.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioExAu
        Finally
            ' The document reference is released on every path, including the early returns inside
            ' the Try.
            oDoc = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    '-----------------------------------------------------------------------
    ' Etapes successives : TestComplete
    '-----------------------------------------------------------------------

    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ioReadyState As ReadyState

            ' A None state still triggers a sweep of the working and template folders. For
            ' example, if CommonTasks returns None and the sweep returns Ok, the caller gets None.
            ' If the sweep fails, the caller gets the sweep's own state instead. Any other non-Ok
            ' state returns without a sweep.
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim ioResult As ReadyState
                    ioResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioResult
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Document settings are restored while the working file is still open, before
            ' CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' A failure here returns before the application settings are restored and before the
            ' folder sweep runs.
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            ' Application settings are put back only after the working file and the other files
            ' have been closed.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A final sweep closes anything still open in the working or template folder. A non-Ok
            ' result replaces the base TestComplete result.
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ioEx As System.Exception
            Dim ioExAu As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ioEx)
            ioExAu.ErrorNumber = enuExceptionNumber.AU3x4712_TestComplete_Error

            Trace.TraceError("Error : " & ioExAu.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioExAu
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every close and restore step above returned
        ' Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Propriétés"

    '-----------------------------------------------------------------------
    ' Propriétés
    '-----------------------------------------------------------------------
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Shadows the base Paths with the Word component's Paths type, so the calls above can
            ' use FullTemplatePath and SourceFilePath.
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

End Class
