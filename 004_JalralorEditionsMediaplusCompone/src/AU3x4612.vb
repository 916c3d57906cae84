' Takes a Word-based assigned unit through its lifecycle steps, each of which returns a ReadyState
' and returns early with the first non-OK result. PreInit checks that the application is
' installed, empties the template folder and saves the user's application settings into
' pioUserParameters. Init copies working files, opens one of them in Word and saves document
' settings. PreTest checks that this document is open, active, has the bookmarks it needs and
' valid shapes. TestComplete restores both sets of settings and closes files, so it relies on
' PreInit having filled pioUserParameters first.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports BaseComponent = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports MSWord = Microsoft.Office.Interop.Word

Friend Class AU3x4612
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables membres"
    ''' <summary>
    ''' Holds the settings captured by PreInit. Init passes it to SaveParamDocument and TestComplete
    ''' passes it to both restore calls. If PreInit stops before assigning it, those calls receive
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. The getter uses CType, so it throws
    ''' InvalidCastException if pioPaths holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region


#Region "Reserved names (don't modify)"

    '** Exception numbers
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' When a step catches an unexpected exception, it sets the matching number on the
        ''' WindowsApplicationException it throws, so logs show which step failed.
        ''' </summary>
        AU3x4612_PreInit_Error = 2021752
        AU3x4612_Init_Error = 2021753
        AU3x4612_InitComplete_Error = 2021754
        AU3x4612_PreTest_Error = 2021755
        AU3x4612_Test_Error = 2021756
        AU3x4612_TestComplete_Error = 2021757
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

        
#Region "All steps of AssignedUnit"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Réserver uniquement aux tâches indispensables (Ex : création de variable, instansication d'objet, etc...)
        'Le code suivant sera exécuté en qu'un environnement non approprié !
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim lioPreInit As AssignedUnit.ReadyState
            ' If the installation check is not OK, its ReadyState is returned unchanged and
            ' nothing else in PreInit runs, including the parameter save.
            lioPreInit = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not lioPreInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioPreInit
            End If

            ' Clears the template folder before Init copies into it, so files from an earlier run
            ' are not left beside the new copies.
            BaseComponent.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Add common tasks in PreInit step
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, which keeps its own ErrorNumber.
            ' Any other exception is wrapped below with the PreInit number.
            Throw
        Catch exp As Exception
            Dim lexpExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            lexpExc.ErrorNumber = enuExceptionNumber.AU3x4612_PreInit_Error
            Trace.TraceError("Error : " & lexpExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lexpExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is returned only after every PreInit task has completed without an
        ' exception.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        '# Variables
        Dim IOInfoCopy As BaseComponent.FolderInfos
        Dim lioWordDocument As MSWord.Document = Nothing  '# Fichier modèle à envoyer dans word
        Dim lioInfoCopy As BaseComponent.FileInfos
        Dim lioInfoCopy1 As BaseComponent.FileInfos
        Dim lioInfoCopyModels As BaseComponent.FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' First copy pass: the two files named by the File_SourceName_n and
            ' File_DestinationName_n resource keys go from SourceFilePath into the folder given by
            ' Paths(Resources).
            IOInfoCopy = New BaseComponent.FolderInfos
            IOInfoCopy.SourceFolder = Paths.SourceFilePath
            IOInfoCopy.DestinationFolder = Paths(Resources)

            lioInfoCopy = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                               Resources.GetStringValue("File_DestinationName_1"))
            lioInfoCopy1 = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_2"), _
                                                Resources.GetStringValue("File_DestinationName_2"))
            IOInfoCopy.FileInfosList.Add(lioInfoCopy)
            IOInfoCopy.FileInfosList.Add(lioInfoCopy1)
            BaseComponent.FileSystem.FileCopy(IOInfoCopy)

            ' Second copy pass, into the template folder. Unlike the first pass, no FileInfos are
            ' added to its list.
            lioInfoCopyModels = New BaseComponent.FolderInfos
            lioInfoCopyModels.SourceFolder = Paths.SourceFilePath
            lioInfoCopyModels.DestinationFolder = Paths.FullTemplatePath(Resources)
            BaseComponent.FileSystem.FileCopy(lioInfoCopyModels)
            ' Opens the copy of the second file, built from the destination folder and
            ' File_DestinationName_2. PreTest rebuilds the same path from Paths(Resources), so the
            ' two must stay in step.
            lioWordDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(IOInfoCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_2"))))
            ' Activating the document makes its window the active one, so the ActiveWindow
            ' maximize below applies to this document.
            lioWordDocument.Activate()

            If Not lioWordDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSWord.WdWindowState.wdWindowStateMaximize
            End If

            'Add component init tasks
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Add common tasks in Init step
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim lexpExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            lexpExc.ErrorNumber = enuExceptionNumber.AU3x4612_Init_Error
            Trace.TraceError("Error : " & lexpExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lexpExc
        Finally
            ' Runs on every exit path and only drops local references. The Word document is not
            ' closed here; it stays open for PreTest to find.
            IOInfoCopy = Nothing
            lioInfoCopy = Nothing
            lioInfoCopy1 = Nothing
            lioInfoCopyModels = Nothing
            lioWordDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init result is reached only when no exception was thrown.
        Return MyBase.Init()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim lioPreTest As AssignedUnit.ReadyState
        Dim lioWordDocument As MSWord.Document = Nothing  '# Fichier modèle à envoyer dans word
        Dim strArrayBookmarks As String()

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Add common tasks in PreTest step
            lioPreTest = My.Component.PreTest.CommonTasks(Resources)
            If Not lioPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioPreTest
            End If

            'Add component test tasks
            My.Component.ApplicationManager.Activate()

            ' Looks up the document at the same destination path that Init opened. The later
            ' checks work on lioWordDocument after this call.
            lioPreTest = My.Component.PreTest.GetDocument(Resources, lioWordDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))))
            If Not lioPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioPreTest
            End If

            lioPreTest = My.Component.PreTest.IsDocumentActive(Resources, lioWordDocument)
            If Not lioPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioPreTest
            End If

            'Définition des signets consommés par la classe
            strArrayBookmarks = New String() {"e01", "s01"}

            ' Both bookmarks listed above, e01 and s01, must be present in the document for
            ' PreTest to continue.
            lioPreTest = My.Component.PreTest.IsBookmarkOK(Resources, lioWordDocument, strArrayBookmarks)
            If Not lioPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioPreTest
            End If

            lioPreTest = My.Component.PreTest.isShapesOk(Resources, lioWordDocument)
            If Not lioPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lioPreTest
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim lexpExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            lexpExc.ErrorNumber = enuExceptionNumber.AU3x4612_PreTest_Error
            Trace.TraceError("Error : " & lexpExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lexpExc
        Finally
            ' Only the local reference is cleared; the document itself stays open in Word.
            lioWordDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest result is returned only after all four checks report OK.
        Return MyBase.PreTest()
    End Function


    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Add common tasks in TestComplete step

            Dim lioTestComplete As AssignedUnit.ReadyState
            ' A CommonTasks result other than OK stops the normal cleanup. When that state is
            ' None, this step still tries to close all files in the working and template folders.
            ' A failure there is returned instead; otherwise the original state is returned. For
            ' example, None from CommonTasks followed by OK from the close call returns None.
            lioTestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If lioTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                If lioTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lioReadyState As AssignedUnit.ReadyState

                    lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not lioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioTestComplete
            End If

            ' Document settings are restored from the values saved in Init before the working file
            ' is closed.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)


            ' A non-OK result from closing the other files returns before the application settings
            ' are restored.
            lioTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lioTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioTestComplete
            End If


            ' Application settings saved in PreInit are put back once the document-level cleanup
            ' is done.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Last pass over the working and template folders. Its non-OK result is returned
            ' instead of the base result.
            lioTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If lioTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioTestComplete
            End If


        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim lexpExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            lexpExc.ErrorNumber = enuExceptionNumber.AU3x4612_TestComplete_Error
            Trace.TraceError("Error : " & lexpExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lexpExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only when every close and restore call above
        ' has completed.
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
