' Drives one processing unit through its lifecycle hooks against a Word document. PreInit checks
' the installation, empties the template folder and captures application settings into
' pioUserParameters. Init copies two resource-named files into the working folder, opens the
' second one in Word and records document settings. InitComplete adjusts the view and saves,
' PreTest runs a chain of readiness checks on that document, and TestComplete restores the
' captured settings and closes files. Each hook stops at the first non-OK ReadyState and returns
' it, otherwise it ends by returning the base class's hook; pioUserParameters is shared, so
' PreInit has to run before Init and TestComplete read it.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports WordInterop = Microsoft.Office.Interop.Word

Partial Class AU3x4606
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " CODE ERROR "

    '---------------------------------------------------------------
    ' Type de donnée énuméré répertoriant les différentes erreurs
    ' que peut soulever cette classe.
    '---------------------------------------------------------------
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value and the rest count up by one in declaration
        ''' order, so Init_Error is 2021673, PreTest_Error 2021675, TestComplete_Error 2021677 and
        ''' isPreTest606Ok_Error 2021678; inserting a member in the middle shifts every later
        ''' number.
        ''' </summary>
        AU3x4606_PreInit_Error = 2021672
        AU3x4606_Init_Error
        AU3x4606_InitComplete_Error
        AU3x4606_PreTest_Error
        AU3x4606_Test_Error
        AU3x4606_TestComplete_Error
        AU3x4606_isPreTest606Ok_Error
    End Enum


#End Region

#Region " DEFINITIONS "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, then passed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreParamApplication in TestComplete; if PreInit returned early
    ''' or threw before that call, it is still Nothing when those later hooks use it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region


#Region " PROPRIETES "

    '---------------------------------------------------------------
    ' Procedure de "property get" qui retourne le GUID de l'unité
    ' de traitement.
    '---------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Each read constructs a new Guid with the parameterless constructor; no field backs
            ' the property, so every call yields an equal value.
            Dim retVal As New System.Guid
            Return retVal
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths; the class uses it three ways: SourceFilePath as the copy source,
    ''' Paths(Resources) through the Component.Paths default member as the working folder, and
    ''' FullTemplatePath(Resources) as the template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " METHODES PUBLIQUES "

    '---------------------------------------------------------------
    ' Procedure de preinitilaisation de l'objet
    '---------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Opens a trace pair; every return and rethrow below calls FinTrace with the same name
        ' first, so start and end entries stay matched.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            '---------------------------------------------------------------
            ' Place toute les classes de l'application en état d'execution.
            '---------------------------------------------------------------
            Dim state As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Anything other than OK from the installation check ends PreInit here, so the
            ' template folder is left as it is, pioUserParameters stays unset and the base PreInit
            ' is not called.
            If (state.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            '---------------------------------------------------------------
            ' Namespace Component donc le code sera le même pour toutes les 
            ' composantes dans tout les modules confondus, d'où l'ajout des 
            ' routines communes dans la classe Global au niveau du namespace
            '---------------------------------------------------------------

            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            ' Runs after the template folder has been emptied, with the process name read from
            ' Resources.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '---------------------------------------------------------------
            ' Chargement des parametres de l'éditeur VB
            '---------------------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            '---------------------------------------------------------------
            ' Gestion des erreurs
            '---------------------------------------------------------------
        Catch appliExcept As WindowsApplicationException
            ' An exception already of this type is rethrown with a bare Throw, which keeps its own
            ' ErrorNumber and stack trace instead of wrapping it a second time.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception and tagged
            ' AU3x4606_PreInit_Error (2021672), so the caller can tell which hook failed.
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU3x4606_PreInit_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw appliExcept
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class supplies the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

    '---------------------------------------------------------------
    ' Procedure d'initilaisation de l'objet
    '---------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Only a local reference; the Finally block drops it, and Init does not close the document
        ' it opens.
        Dim pioDocument As WordInterop.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim cFichierSource1, cFichierSource2 As FileInfos
        Dim cFolderInfosSource, cFolderInfosDestination As FolderInfos
        Try
            ' First copy: two named files go from the source folder into the working folder, each
            ' given by a source name and a destination name read from resource keys
            ' (File_SourceName_1 with File_DestinationName_1, File_SourceName_2 with
            ' File_DestinationName_2).
            cFolderInfosSource = New FolderInfos
            cFolderInfosSource.SourceFolder = Paths.SourceFilePath
            cFolderInfosSource.DestinationFolder = Paths(Resources)

            ' Resources is cast to the V1 ResourceManager to reach GetStringValue; if the cast
            ' fails, the InvalidCastException is caught below and wrapped as AU3x4606_Init_Error.
            cFichierSource1 = New FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), _
                                            CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1") _
                                            )
            cFichierSource2 = New FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_2"), _
                                            CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2") _
                                            )
            cFolderInfosSource.FileInfosList.Add(cFichierSource1)
            cFolderInfosSource.FileInfosList.Add(cFichierSource2)
            FileSystem.FileCopy(cFolderInfosSource)

            ' Second copy uses the same source folder but targets the template folder, and no
            ' entries are added to its FileInfosList, unlike the first.
            cFolderInfosDestination = New FolderInfos
            cFolderInfosDestination.SourceFolder = Paths.SourceFilePath
            cFolderInfosDestination.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(cFolderInfosDestination)

            ' Opens the file copied under File_DestinationName_2, using the working folder made
            ' absolute by GetFullPath; PreTest builds the same path for GetDocument, so a change
            ' to the key or folder has to be made in both places.
            pioDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(cFolderInfosSource.DestinationFolder, CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))))
            pioDocument.Activate()

            If ((Not pioDocument Is Nothing)) Then
                ' Maximizes Word's active window, which is the window of the document activated
                ' just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WordInterop.WdWindowState.wdWindowStateMaximize
            End If


            '---------------------------------------------------------------
            ' Chargement des parametres du document
            '---------------------------------------------------------------
            My.Component.Init.SaveParamDocument(pioUserParameters)

            '---------------------------------------------------------------
            ' Namespace Component donc le code sera le même pour toutes les 
            ' composantes dans tout les modules confondus, d'où l'ajout des 
            ' routines communes dans la classe Global au niveau du namespace
            '---------------------------------------------------------------
            My.Component.Init.FinalTasks(Resources, Paths)

            '---------------------------------------------------------------
            ' Gestion des erreurs
            '---------------------------------------------------------------
        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU3x4606_Init_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw appliExcept
        Finally
            ' Runs after success and after either Catch block, clearing the local references, the
            ' Word document object included.
            cFolderInfosSource = Nothing
            cFichierSource1 = Nothing
            cFolderInfosDestination = Nothing
            pioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' Only the success path reaches this line, after the document settings and the final tasks
        ' have run.
        Return MyBase.Init()
    End Function

    '---------------------------------------------------------------
    ' Procedure de post-initilaisation de l'objet
    '---------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' The view change and the Save both need an open document, so they are skipped when
            ' Word has none; Save writes whichever document is active, normally the one Init
            ' opened.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = WordInterop.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If


            '---------------------------------------------------------------
            ' Shows spelling errors in the document.
            '---------------------------------------------------------------
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False


            '---------------------------------------------------------------
            ' Shows grammatical errors in the document.
            '---------------------------------------------------------------
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False

            '---------------------------------------------------------------
            ' Gestion des erreurs
            '---------------------------------------------------------------
        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            ' The message text is the same as Init's, so the ErrorNumber
            ' AU3x4606_InitComplete_Error (2021674) is what tells the two phases apart.
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            appliExcept.ErrorNumber = enuExceptionNumber.AU3x4606_InitComplete_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw appliExcept
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '---------------------------------------------------------------
    ' Procedure de pretest de l'objet
    '---------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioDocument As WordInterop.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        ' Each check below overwrites this state in turn; the first result that is not OK goes
        ' back to the caller and every later check is skipped.
        Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            '---------------------------------------------------------------
            ' Methodes fournies permettant de verifier si le test
            ' concerne un point correspondant a l'unite de traitement
            ' et valide l'état de préparation des classes et l'ouverture
            ' du document.
            '---------------------------------------------------------------
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Example: if the common tasks return a non-OK state, Word is not activated and the
            ' document is never looked up.
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            ' Brings Word forward before the document lookup and the active-document check that
            ' follow.
            My.Component.ApplicationManager.Activate()
            ' Searches for the same full path Init opened; pioDocument starts as Nothing and the
            ' checks that follow receive this same variable, so they rely on GetDocument to fill
            ' it.
            pioReadyState = My.Component.PreTest.GetDocument(Resources, pioDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))))
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If
            ' Confirms that the document found is the active one before its bookmarks and shapes
            ' are inspected.
            pioReadyState = My.Component.PreTest.IsDocumentActive(Resources, pioDocument)
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            '---------------------------------------------------------------
            ' Tableau comportant la liste des signets a tester
            '---------------------------------------------------------------
            Dim piaBookmarkList() As String
            ' With explicit bounds, Visual Basic requires the initializer count to match, so
            ' adding a fifth bookmark name also means changing 0 To 3 to 0 To 4.
            piaBookmarkList = New String(0 To 3) {"e01", "s01", "s02", "s03"}
            ' A non-OK result here returns at once, so isShapesOk and isPreTest606Ok are not run
            ' for that document.
            pioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, pioDocument, piaBookmarkList)
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            '---------------------------------------------------------------
            ' Routines communes de test
            '---------------------------------------------------------------
            pioReadyState = My.Component.PreTest.isShapesOk(Resources, pioDocument)
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If

            '---------------------------------------------------------------
            ' test specifique pour l'AU
            '---------------------------------------------------------------
            pioReadyState = isPreTest606Ok(pioDocument)
            ' Last check, specific to this unit; exceptions from it that are not
            ' WindowsApplicationException are wrapped below as AU3x4606_PreTest_Error (2021675).
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return pioReadyState
            End If
            '---------------------------------------------------------------
            ' Gestion des erreurs
            '---------------------------------------------------------------
        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            ' Tagged 2021675 whichever check raised the exception, so the ErrorNumber alone does
            ' not say which step failed.
            appliExcept.ErrorNumber = enuExceptionNumber.AU3x4606_PreTest_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw appliExcept
        Finally
            ' Drops only the local reference; PreTest does not close the document.
            pioDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only when all six checks returned OK.
        Return MyBase.PreTest()
    End Function

    '---------------------------------------------------------------
    ' Procedure de post-test de l'objet
    '---------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            '---------------------------------------------------------------
            ' Namespace Component donc le code sera le même pour toutes les 
            ' composantes dans tout les modules confondus, d'où l'ajout des 
            ' routines communes dans la classe Global au niveau du namespace
            '---------------------------------------------------------------
            Dim pioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Common tasks decide whether the rest of the teardown runs at all.
            pioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                ' Example: a None result still triggers the folder-wide close of the working and
                ' template folders; if that close is OK the caller receives None, not OK, and if
                ' it fails its own state is returned instead. Any other non-OK state returns
                ' without that cleanup, and in both cases no settings are restored.
                If (pioReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim pioReadyState2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    pioReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If (pioReadyState2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return pioReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            '---------------------------------------------------------------
            ' Chargement des parametres du document
            '---------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            '---------------------------------------------------------------
            ' Permet de fermer le classeur de données.
            '---------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            '---------------------------------------------------------------
            ' Fermeture de Word comportant les deux fichiers manuels
            '---------------------------------------------------------------
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' By this point document settings are restored and the working file closed;
            ' application settings are restored only after this check passes, and the folder-wide
            ' close runs last.
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            '---------------------------------------------------------------
            ' Chargement des parametres de l'application
            '---------------------------------------------------------------
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            '---------------------------------------------------------------
            ' Fermeture du Client
            '---------------------------------------------------------------
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A failure of the final close is returned as is; success falls through to the base
            ' TestComplete.
            If (pioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            '---------------------------------------------------------------
            ' Gestion des erreurs
            '---------------------------------------------------------------
        Catch appliExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim appliExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            ' Tagged 2021677; steps that return a state are checked, but exceptions from any step,
            ' the restores included, end up here unless they are already
            ' WindowsApplicationException.
            appliExcept.ErrorNumber = enuExceptionNumber.AU3x4606_TestComplete_Error
            Trace.TraceError("Error : " & appliExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw appliExcept
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only after the folder-wide close returned OK.
        Return MyBase.TestComplete()
    End Function
#End Region


End Class
