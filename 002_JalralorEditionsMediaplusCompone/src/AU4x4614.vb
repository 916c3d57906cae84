' Runs one Excel exercise through a series of phase overrides: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, which only make sense in that order. PreInit checks the host
' application and saves the user's settings into pioUserParameters. TestComplete later passes
' those settings to RestoreParamUser, so both phases must run on the same instance. In between,
' Init copies the source workbook into the working folder and opens the copy, InitComplete saves
' it, PreTest checks its structure, and Test scores the chart on its second sheet. Each phase
' returns the first non-Ok ReadyState it meets and reports unexpected exceptions with a
' phase-specific number from enuExceptionNumber.
#Region "Imports namespaces"
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.MiscFunctions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
#End Region

Class AU4x4614
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Assigned unit's variables"
    ''' <summary>
    ''' Assigned only in PreInit, after the application check passes, and read only in TestComplete;
    ''' if PreInit stops early, it stays Nothing.
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
#End Region ' Assigned unit's variables

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view of the same base field pioPaths, so reads and
    ''' writes through either name share storage; CType raises InvalidCastException if pioPaths
    ''' holds an object of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(Me.pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region  ' Properties

#Region "Public Methods"


#Region "Preinit  Methods"

    ''' <summary>
    ''' Phase de pré-init de la classe AU4x4614.
    ''' </summary>
    ''' <returns>Le statut de la phase de pré-init</returns>
    ''' <remarks>
    ''' Aucune (Voir fiche de conception) 
    ''' </remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim roReadyState As ReadyState

        ' Every exit path below, including early returns and rethrows, calls FinTrace with the
        ' same class and phase name so each DebutTrace gets a matching end entry.
        DebutTrace(Me.GetType().ToString(), "PreInit")

        ' WindowsApplicationException is rethrown unchanged so the error number set deeper down
        ' survives; any other exception is wrapped, given this phase's own number, logged with
        ' Trace.TraceError and then thrown.
        Try

            'Vérifie que l'application est Excel
            roReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok result from the application check ends the phase at once, so CommonTasks
            ' and SaveParamUser do not run and pioUserParameters is not set.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return roReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' The settings captured here are the ones TestComplete restores, so this must stay
            ' after the application check and before any phase that changes Excel settings, such
            ' as Init hiding comment indicators.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException = _
                New WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4614_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)

            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx

        Finally

        End Try
        FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the phase returns whatever the base PreInit reports, so the checks above can
        ' block the phase but cannot force an Ok result.
        Return MyBase.PreInit()

    End Function

#End Region ' Preinit  Methods

#Region "Init  Methods"

    ''' <summary>
    ''' Phase d'init de la classe AU4x4614.
    ''' </summary>
    ''' <returns>Le statut de la phase d'init</returns>
    ''' <remarks>
    ''' Aucune (Voir fiche de conception) 
    ''' </remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim roFileInfos As FileInfos
        Dim roFolderInfos As FolderInfos
        Dim roWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' The folder pair and file pair built here tell FileCopy what to copy: the file named
            ' by File_SourceName_1 under SourceFilePath becomes File_DestinationName_1 under the
            ' destination folder.
            roFolderInfos = New FolderInfos

            ' On indique les chemins du répertoire du fichier source et de destination.

            roFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The default Paths(Resources) member gives the working folder; PreTest and
            ' TestComplete read the same member, so they all point at one place.
            roFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' On indique le nom du fichier source et le nom de destination du fichier.

            roFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                        Me.Resources.GetStringValue("File_DestinationName_1"))

            ' On ajoute le fichier à la liste des fichiers de la structure des répertoires.

            roFolderInfos.FileInfosList.Add(roFileInfos)
            ' The copy happens before Open, so the workbook opened next is the working copy and
            ' the source file is left untouched.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(roFolderInfos)

            ' The full path is built from the destination folder and File_DestinationName_1;
            ' PreTest rebuilds this exact path to find the workbook, so both must use the same
            ' resource key.
            roWkb = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                                    roFolderInfos.DestinationFolder, _
                                                    Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating first makes ActiveWindow below refer to this workbook's window before it
            ' is maximized.
            roWkb.Activate()

            ' DisplayCommentIndicator is an Application-level setting, so hiding the comment
            ' markers affects every open workbook, not only the copy.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not (roWkb Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            ' The cast to the V1 interface Paths type is what exposes PersonalFolder; the exercise
            ' folder is resolved under it to an absolute path before it is passed to FinalTasks.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                                    CType(Me.Paths, Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, _
                                                    Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException = _
                New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4614_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)

            FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx

        Finally
            ' Clearing these locals only drops the references; the workbook stays open for
            ' InitComplete and the later phases.
            roWkb = Nothing

            roFileInfos = Nothing
            roFolderInfos = Nothing


        End Try
        FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function
#End Region ' Init  Methods
#Region "InitComplete Methods"

    ''' <summary>
    ''' Phase d'initComplete de la classe AU4x4614.
    ''' </summary>
    ''' <returns>Le statut de la phase d'initComplete</returns>
    ''' <remarks>
    ''' Aucune (Voir fiche de conception) 
    ''' </remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' With no workbook open, ActiveWorkbook is Nothing and Save would fail, so the save is
            ' skipped in that case; otherwise whichever workbook is active gets saved, which after
            ' Init is the working copy.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException = _
                New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4614_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)

            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEx

        Finally

        End Try
        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region ' InitComplete Methods

#Region "PreTest Methods"

    ''' <summary>
    ''' Phase de pré-test de la classe AU4x4614.
    ''' </summary>
    ''' <returns>Le statut de la phase de pré-test</returns>
    ''' <remarks>
    ''' Aucune (Voir fiche de conception) 
    ''' </remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim roReadyState As ReadyState
        Dim roWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'Effectue les vérifications communes aux unités assignés
            roReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The checks run in a fixed order and stop at the first failure. For example, if the
            ' workbook is not hidden-checked as expected, the sheet, comment and pivot checks are
            ' never reached.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            ' The application is activated after the common checks pass and before the edit-mode
            ' check and any workbook access.
            My.Component.ApplicationManager.Activate()

            ' The edit-mode check comes before any call that touches the workbook, so the rest of
            ' PreTest only runs once it reports Ok.
            roReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            ' roWkb starts as Nothing, and every later check dereferences it, so this lookup must
            ' stay ahead of them and must succeed before they run.
            roReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, roWkb, System.IO.Path.GetFullPath( _
                                     System.IO.Path.Combine(Me.Paths(Me.Resources), _
                                                Me.Resources.GetStringValue("File_DestinationName_1"))))
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            'Verifie que le classeur est caché
            roReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' This check is given the destination file name rather than roWkb, so it identifies
            ' the workbook by the same resource key used in Init.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If


            'Verifie que le classeur qui doit être actif est actif
            roReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, roWkb)
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            'Verifie que le classeur a le nombre de feuilles attendues
            roReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, roWkb)
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            'Verifie le nom des feuilles
            roReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, roWkb, 0)
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            'Verifie que la feuille active est la bonne
            roReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, _
                                    CType(roWkb.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            'Vérifie que le commentaire existe
            roReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, roWkb, 1, "K79")
            ' Checks a comment at K79, passing 1 as the third argument; the next check repeats
            ' this with 2 and K13.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If


            'Vérifie que le commentaire existe
            roReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, roWkb, 2, "K13")
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If

            'Verifie le nombre d'objets tableau croisé dynamique de la feuille
            roReadyState = My.Component.PreTest.IsPivotTableNumberOK(Me.Resources, CType(roWkb.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            ' The pivot-table count is checked on the same second sheet that Test later inspects
            ' for a pivot chart.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return roReadyState
            End If


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException = _
                New WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4614_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)

            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEx

        Finally
            roWkb = Nothing
        End Try
        FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check above returned Ok; the final status then comes from the
        ' base PreTest.
        Return MyBase.PreTest()
    End Function

#End Region ' PreTest Methods

#Region "Test Methods"

    ''' <summary>
    ''' Phase de test de la classe AU4x4614.
    ''' </summary>
    ''' <returns>Le statut de la phase de test</returns>
    ''' <remarks>
    ''' Aucune (Voir fiche de conception) 
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim poFinalWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim poSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim roOChts As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim roOCht As Microsoft.Office.Interop.Excel.ChartObject = Nothing

        ' A fresh Result is assigned before any other work, so the caller's ByRef argument is
        ' replaced on every path that gets past this line.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' The workbook is taken from ActiveWorkbook rather than reopened by path, so this relies
        ' on PreTest having confirmed that the working copy is the active workbook.
        poFinalWkb = My.Component.ApplicationManager.Application.ActiveWorkbook
        poSheet = CType(poFinalWkb.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)
        ' These lookups run before DebutTrace and outside the Try, so an exception raised here
        ' reaches the caller as it is, without the wrapping and tracing done below.
        roOChts = CType(poSheet.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects)

        DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' Outcomes are tested in order. For example, with no chart the score is 0 with
            ' Html_Response_A; with two charts, Count is 2, which is greater than 1, so the score
            ' is 0 with Html_Response_C. Each of these cases still returns an Ok ReadyState,
            ' because the score and message carry the grade.
            If roOChts.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If roOChts.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ChartObjects is 1-based, so Item(1) is the single chart left after the two count
            ' checks.
            roOCht = CType(roOChts.Item(1), Microsoft.Office.Interop.Excel.ChartObject)

            ' In the Excel object model, PivotLayout is Nothing for a chart that is not built on a
            ' pivot table, so one plain chart scores 0 with Html_Response_B.
            If roOCht.Chart.PivotLayout Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when there is exactly one chart on the second sheet and it
            ' has a PivotLayout.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException = _
                New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " _
                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4614_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)

            FinTrace(Me.GetType().ToString(), "Test")
            Throw oEx

        Finally
            ' The Finally block also runs on the early Returns above, so these references are
            ' released on every graded outcome.
            poFinalWkb = Nothing
            poSheet = Nothing
            roOChts = Nothing
            roOCht = Nothing
        End Try
        ' Only the success path reaches this point; it traces "Ok" and returns directly without
        ' calling the base Test.
        FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region ' Test Methods

#Region "TestComplete Methods"

    ''' <summary>
    ''' Phase de testComplete de la classe AU4x4614.
    ''' </summary>
    ''' <returns>Le statut de la phase de testComplete</returns>
    ''' <remarks>
    ''' Aucune (Voir fiche de conception) 
    ''' </remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim roReadyState As ReadyState

        DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            roReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, open files in the working and template folders
                ' are closed first. A failure there is returned instead; otherwise the original
                ' None state is still returned and the phase stops.
                If roReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim roReady As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                                      Me.Paths.TemplateFolder(Me.Resources), _
                                                                                      Me.Resources)
                    If roReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return roReady
                    End If
                End If
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If


            'Verifie qu'il n'y a pas un enregistrement en attente
            roReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' This repeats the PreTest edit-mode check, because the workbooks below cannot be
            ' closed until it passes.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If

            'Ferme le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme les autres classeurs qui sont ouverts
            roReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseWorkingFile, just above, runs with 1 and its result is not checked; the other
            ' open workbooks are closed only after it.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If

            'Rétablit les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, _
                                        Me.Paths.SourceFilePath, _
                                        pioUserParameters)

            'Vérification de fermeture des fichiers de travail et du modèle
            roReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                                               Me.Paths.TemplateFolder(Me.Resources), _
                                                                               Me.Resources)
            ' This final pass confirms that nothing is still open in the working and template
            ' folders. It runs after the user's settings are restored, so a failure here returns
            ' that status even though RestoreParamUser has already run.
            If roReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return roReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception

            Dim oEx As WindowsApplicationException = _
                New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4614_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)

            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEx

        End Try
        FinTrace(Me.GetType().ToString(), "TestComplete")
        ' As in the other phases, a full success hands the final status to the base
        ' implementation.
        Return MyBase.TestComplete()
    End Function

#End Region ' TestComplete Methods

#End Region ' Public Methods

#Region "Enumerations"

    ''' <summary>
    ''' One code per phase, in phase order and with consecutive values, so a logged ErrorNumber
    ''' identifies which phase of this class failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4614_PreInit_Error = 2005514
        AU4x4614_Init_Error = 2005515
        AU4x4614_InitComplete_Error = 2005516
        AU4x4614_PreTest_Error = 2005517
        AU4x4614_Test_Error = 2005518
        AU4x4614_TestComplete_Error = 2005519
    End Enum

#End Region ' Enumerations

End Class ' Unit AU4x4614
