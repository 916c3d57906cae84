' Drives one Word exercise through the assigned-unit lifecycle by overriding the base manager's
' phases: PreInit, Init, InitComplete, PreTest and TestComplete. PreInit checks that Word is
' installed, empties the template folder, runs the common tasks and captures the user's settings
' into pioUserParameters. Init copies the exercise files, opens and maximises the working document
' and stores document settings. PreTest validates the document, template and bookmarks.
' TestComplete restores the captured settings and closes files. pioUserParameters is filled in
' PreInit and read later, so PreInit must succeed first. In each override, unexpected exceptions
' are wrapped with a phase-specific error number, and an end trace is written on every exit path.
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Friend Class AU3x4703
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " - Constants Of Class - "

#Region " - Exception error code - "
    ''' <summary>
    ''' Each value is set as ErrorNumber when a phase's catch block wraps an unexpected exception,
    ''' so logged failures can be told apart by phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>Erreur lors du PreInit de l'unité assignée</summary>
        AU3x4703_PreInit_Error = 2021778
        ''' <summary>Erreur lors de l'Init de l'unité assignée</summary>
        AU3x4703_Init_Error = 2021779
        ''' <summary>Erreur lors de l'InitComplete de l'unité assignée</summary>
        AU3x4703_InitComplete_Error = 2021780
        ''' <summary>Erreur lors du PreTest de l'unité assignée</summary>
        AU3x4703_PreTest_Error = 2021781
        ''' <summary>Erreur lors du Test de l'unité assignée</summary>
        AU3x4703_Test_Error = 2021782
        ''' <summary>Erreur lors du TestComplete de l'unité assignée</summary>
        AU3x4703_TestComplete_Error = 2021783
    End Enum
#End Region

#End Region

#Region " - Properties Of Assigned Unit - "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property
#End Region

#Region " - Properties Of Class - "

#Region " - Private - "

    ''' <summary>
    ''' Settings snapshot returned by SaveParamApplication in PreInit, then passed to
    ''' SaveParamDocument in Init and to both restore calls in TestComplete; it stays Nothing until
    ''' PreInit reaches that call.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

#End Region


#End Region

    ''' <summary>
    ''' Typed view over the inherited pioPaths field; the getter's CType throws InvalidCastException
    ''' if that field holds an object of a different type, and the setter writes straight into the
    ''' shared base field.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " - PreInit Killing MS Workd - "

    ''' <summary>
    ''' Returns early, without touching the file system, when the installation check is not Ok;
    ''' otherwise it clears the template folder, runs the common tasks and captures settings before
    ''' deferring to the base result.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'isApplicationInstalled
            Dim loReadyStateResult As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok, not only failures, stops the phase here, so the folder is
            ' not emptied and pioUserParameters stays unset.
            If Not loReadyStateResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyStateResult
            End If

            ' Empty the full template path
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))

            ' Common PreInit work receives the application process name taken from Resources along
            ' with the resources themselves.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Captured as the last step, so any earlier exception leaves the snapshot unset for
            ' later phases.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged,
            ' keeping whatever ErrorNumber they carry.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception and logged
            ' before being thrown.
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4703_PreInit_Error
            Trace.TraceError("Error : " & loEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class supplies the final ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise document into the working folder and the template files into the
    ''' template folder, opens the copied document, and then records document settings and runs the
    ''' final tasks.
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim oFiles As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oFiles.SourceFolder = Paths.SourceFilePath
            ' The destination is Paths(Resources), the same folder PreTest later combines with
            ' File_DestinationName_1 to locate the document.
            oFiles.DestinationFolder = Paths(Resources)
            ' One source/destination pair is registered, so the copied file may be renamed on the
            ' way, as given by the two resource keys.
            oFiles.FileInfosList.Add(New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1")))
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFiles)

            ' The template folder PreInit emptied receives the exercise's template.
            Dim oTemplates As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oTemplates.SourceFolder = Paths.SourceFilePath
            oTemplates.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplates)

            ' The opened path is built from the copy's destination folder and destination name, so
            ' it points at the file FileCopy just wrote; the document is also activated so later
            ' ActiveWindow and ActiveDocument calls refer to it.
            My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(oFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))).Activate()
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            ' Document settings are saved only after the document is open, using the snapshot
            ' PreInit captured.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4703_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " - Init Complete Chargement de l'application - "

    ''' <summary>
    ''' Saves the active document once loading is complete; when no document is open the save is
    ''' skipped and the phase just returns the base state.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The cast to the _Document interface is used to reach Save on the active
                ' document.
                CType(My.Component.ApplicationManager.Application.ActiveDocument, Microsoft.Office.Interop.Word._Document).Save()
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4703_InitComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " - Document Deployment - "

    ''' <summary>
    ''' Runs a chain of readiness checks and returns the first state that is not Ok, so later checks
    ''' never run once one fails; if, for example, hasTemplate fails, the active-document and
    ''' bookmark checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' Starts as Nothing, is passed to GetDocument and then reused by the active-document and
        ' bookmark checks; the outer Finally clears the reference on every exit, including the
        ' early returns.
        Dim loWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Try

            Dim loReadyStateResult As ReadyState
            Try
                'On vérifie :
                '1 si la numérisation a été passée,
                '2 si le template est présent dans le bon dossier
                'Ce sont les top départ, il n'y a plus à aller plus loin si ces éléments ne sont pas présents
                loReadyStateResult = My.Component.PreTest.CommonTasks(Resources)
                If Not loReadyStateResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyStateResult
                End If

                ' Word is brought forward before the document is looked up.
                My.Component.ApplicationManager.Activate()
                ' The path is rebuilt the same way Init built it, so the check targets the copied
                ' working document.
                loReadyStateResult = My.Component.PreTest.GetDocument(Resources, loWordDocument, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                If Not loReadyStateResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyStateResult
                End If

                'il faut maintenant vérifier que les dotm sont présents
                loReadyStateResult = My.Component.PreTest.hasTemplate(Me.Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"), Resources)
                If Not loReadyStateResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyStateResult
                End If

                loReadyStateResult = My.Component.PreTest.IsDocumentActive(Resources, loWordDocument)
                If Not loReadyStateResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyStateResult
                End If

                ' The upper bound 2 gives three slots, indices 0 to 2, one for each bookmark name
                ' the document must contain.
                Dim loBMList(2) As String
                loBMList(0) = "e01"
                loBMList(1) = "s01"
                loBMList(2) = "t01"

                ' The document found by GetDocument is checked for the three bookmark names.
                loReadyStateResult = My.Component.PreTest.IsBookmarkOK(Resources, loWordDocument, loBMList)
                If Not loReadyStateResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return loReadyStateResult
                End If
            Catch ex As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                loEx.ErrorNumber = enuExceptionNumber.AU3x4703_PreTest_Error
                Trace.TraceError("Error : " & loEx.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw loEx
            End Try
        Finally
            loWordDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only reached when every check returned Ok.
        Return MyBase.PreTest()
    End Function


#End Region

#Region " - TestComplete -"

    ''' <summary>
    ''' Restores the user's settings and closes files, stopping at the first close step that is not
    ''' Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim loReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A common-tasks state other than Ok ends the phase here; for None it first tries to
            ' close everything in the working and template folders.
            If Not loReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                If loReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim loTmpReadyState As ReadyState
                    loTmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' For example, if CommonTasks gives None and that cleanup also fails, the
                    ' cleanup's state is returned; if the cleanup gives Ok, the original None is
                    ' returned.
                    If Not loTmpReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loTmpReadyState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            'restore the user parameters
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' The document settings above are restored while the working file is still open,
            ' before this call closes it.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' fermer tous les fichiers qui seraient encore ouvert (autres que le template)
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not loReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            ' Application settings are restored after the other files are closed and before the
            ' final sweep that also closes the template.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' fermer tous les fichiers qui seraient encore ouvert (Y compris le template)
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not loReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x4703_TestComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
