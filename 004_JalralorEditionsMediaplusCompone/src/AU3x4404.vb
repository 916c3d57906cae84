' Drives one Word-based unit through the phases PreInit, Init, InitComplete, PreTest and
' TestComplete, each of which calls the base implementation only when every local step succeeds.
' PreInit checks the installation, empties the template folder and snapshots the application
' settings into pioUserParameters. Init copies the working file into place, opens it in Word and
' saves the document settings. PreTest checks that this document is open, active and holds its
' bookmark, and TestComplete restores both sets of settings and closes files. Every phase returns
' a non-Ok ReadyState as soon as a check fails, and it brackets its work with DebutTrace and
' FinTrace on every exit path.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports em = Jalralor.Editions.Mediaplus.Client.Plugin
Imports mo = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4404
    Inherits em.Base.V1.AssignedUnit.Manager

#Region "Assigned Unit - Declaration(s)"

    ''' <summary>
    ''' Objet contenant les informations si nécessaires des différents paramètres (modifiée ou non) de l'application
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Classe - Enumeration(s)"

    ''' <summary>
    ''' Each phase that wraps an unexpected error stamps one of these codes as ErrorNumber, so
    ''' callers can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Erreur durant la phase de pré-initialisation
        ''' </summary>
        AU3x4404_PreInit_Error = 2021151
        ''' <summary>
        ''' Erreur durant la phase d'initialisation
        ''' </summary>
        AU3x4404_Init_Error = 2021152
        ''' <summary>
        ''' Erreur durant la phase d'initialisation complète
        ''' </summary>
        AU3x4404_InitComplete_Error = 2021153
        ''' <summary>
        ''' Erreur durant la phase de pre-test
        ''' </summary>
        AU3x4404_PreTest_Error = 2021154
        ''' <summary>
        ''' Erreur durant la phase de test
        ''' </summary>
        AU3x4404_Test_Error = 2021155
        ''' <summary>
        ''' Erreur durant la phase de pretestcomplete
        ''' </summary>
        AU3x4404_TestComplete_Error = 2021156
    End Enum
#End Region

#Region "Assigned Unit - Propertie(s)"

#Region "Public"

    ''' <summary>
    ''' Identifiant de l'unité assignée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Protected"

    ''' <summary>
    ''' Envoie et récupère l'objet Paths
    ''' </summary>
    Protected Shadows Property Paths() As mo.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As mo.Component.Paths)
            ' Reads and writes pioPaths and hides the base Paths member behind the Word
            ' component's own Paths type.
            pioPaths = value
        End Set
    End Property


#End Region

#End Region

#Region "Assigned Unit - Event(s)"

    ''' <summary>
    ''' Tâches relatives à la pré-initialisation du traitement
    ''' </summary>
    Public Overrides Function PreInit() As em.Base.AssignedUnit.ReadyState
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim ioReadyState As em.Base.AssignedUnit.ReadyState

            ioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok goes back to the caller unchanged, before the template
            ' folder is touched.
            If ioReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            ' The full template folder is cleared here so that the copy Init makes into it starts
            ' from an empty folder.
            em.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Snapshot of the application settings taken before any work, so TestComplete can put
            ' them back afterward.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch oAppExcept As WindowsApplicationException
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and tagged as a
            ' pre-initialisation error, and the original is kept as the inner exception.
            Dim oAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                             Me.GetType.ToString, ex)
            oAppExcept.ErrorNumber = enuExceptionNumber.AU3x4404_PreInit_Error
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAppExcept
        End Try

        tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded, so the result is the base class's
        ' readiness.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Tâches relatives à l'initialisation du traitement
    ''' </summary>
    Public Overrides Function Init() As em.Base.AssignedUnit.ReadyState
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim ioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim ioDocConso As em.Base.Component.FileInfos = Nothing
        Dim ioFolderTplInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            ' Source is the common source folder and destination is the working folder that
            ' Paths.Item gives for these resources.
            ioFolderInfos = New em.Base.Component.FolderInfos
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' The source and destination names are read from resources. The destination name is
            ' reused below to open the copy and in PreTest to find it again, so the three uses
            ' must stay in step.
            ioDocConso = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ioFolderInfos.FileInfosList.Add(ioDocConso)

            em.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            'Recopie du fichier modèle dans le full template path
            ioFolderTplInfos = New Client.Plugin.Base.Component.FolderInfos
            ioFolderTplInfos.SourceFolder = Paths.SourceFilePath
            ioFolderTplInfos.DestinationFolder = Paths.FullTemplatePath(Resources)

            ' Copies into the template folder that PreInit emptied, with no FileInfos entries
            ' added to this FolderInfos.
            em.Base.Component.FileSystem.FileCopy(ioFolderTplInfos)

            'ouverture du document à maquetter
            ioDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' The document opened is the copy in the destination folder, not the source file. Its
            ' window is then maximised.
            ioDocument.Activate()
            If ioDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Relies on pioUserParameters having been filled by PreInit.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oAppExcept As WindowsApplicationException
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                       Me.GetType.ToString, ex)
            oAppExcept.ErrorNumber = enuExceptionNumber.AU3x4404_Init_Error
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oAppExcept
        Finally
            ' The local references, including the Word document, are cleared on success and on
            ' failure alike.
            ioFolderInfos = Nothing
            ioDocConso = Nothing
            ioFolderTplInfos = Nothing
            ioDocument = Nothing
        End Try

        tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Only a run without exceptions reaches the base Init.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Tâches relatives à l'initialisation complète du traitement
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'sauvegarde du document à la fin de l'exécution
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Word's ActiveDocument fails when no document is open, hence the count check.
                ' Whatever document is active at that moment is saved to its own path.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch oAppExcept As WindowsApplicationException
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                       Me.GetType.ToString, ex)
            oAppExcept.ErrorNumber = enuExceptionNumber.AU3x4404_InitComplete_Error
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oAppExcept
        End Try

        tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' A failure to save is wrapped with the InitComplete code. Otherwise the base result is
        ' returned.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Tâches relatives au pré-test du traitement
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim ioDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            Dim ioBaseReadyState As em.Base.AssignedUnit.ReadyState
            Dim oarrBookMark() As String

            ' Common checks come first. A non-Ok result stops the phase before Word is activated.
            ioBaseReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioBaseReadyState
            End If

            ' Word is brought to the front before the document is looked up and checked for
            ' activity.
            My.Component.ApplicationManager.Activate()

            ' The path is built the same way as in Init, from the working folder and
            ' File_DestinationName_1, so the lookup targets the copy opened there. ioDocument is
            ' then handed to the next two checks.
            ioBaseReadyState = My.Component.PreTest.GetDocument(Resources, ioDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioBaseReadyState
            End If

            ioBaseReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioDocument)
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioBaseReadyState
            End If

            ' An array with upper bound 0 holds exactly the one bookmark name "e01". Checking more
            ' names means enlarging the array.
            oarrBookMark = New String(0) {"e01"}
            ioBaseReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioDocument, oarrBookMark)
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioBaseReadyState
            End If

        Catch oAppExcept As WindowsApplicationException
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                       Me.GetType.ToString, ex)
            oAppExcept.ErrorNumber = enuExceptionNumber.AU3x4404_PreTest_Error
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAppExcept
        Finally
            ' The document reference is dropped whether the checks pass, fail or throw.
            ioDocument = Nothing
        End Try

        tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All three checks returned Ok, so the base PreTest decides the final state.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Tâches relatives à la complétion du test du traitement
    ''' </summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim ioBaseReadyState As em.Base.AssignedUnit.ReadyState
        Try

            ' The result of the common tasks decides the path. Ok goes on to the full cleanup
            ' below, and anything else returns early.
            ioBaseReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' The None state gets a cleanup before returning. Files in the working and
                ' template folders are closed, and if that fails its state replaces None. For
                ' example, None followed by a failed close returns the close result, while None
                ' followed by a successful close returns None. Other non-Ok states return without
                ' any closing.
                If ioBaseReadyState.ReadyState = em.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioBaseReadyState2 As em.Base.AssignedUnit.ReadyState

                    ioBaseReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioBaseReadyState2.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioBaseReadyState2
                    End If
                End If

                tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioBaseReadyState
            End If

            ' Document settings are restored first, while the working file is still open, using
            ' the snapshot saved in PreInit.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' The result of closing the working file is not checked, and the sequence carries on
            ' either way.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Other open files are closed before the application settings are restored. A failure
            ' here stops the phase with those settings still changed.
            ioBaseReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioBaseReadyState
            End If

            ' Puts back the application settings that PreInit saved, mirroring
            ' SaveParamApplication.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A final sweep closes anything still open in the working and template folders. Its
            ' non-Ok state is returned as the phase result.
            ioBaseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ioBaseReadyState.ReadyState <> em.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioBaseReadyState
            End If
        Catch oAppExcept As WindowsApplicationException
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' The message names the test-complete phase, and ErrorNumber carries the matching
            ' code.
            Dim oAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                               Me.GetType.ToString, ex)
            oAppExcept.ErrorNumber = enuExceptionNumber.AU3x4404_TestComplete_Error

            tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAppExcept
        End Try


        tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only a run in which every step returned Ok reaches the base TestComplete.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
