' Sets up, checks and grades one Word exercise by overriding each phase of the base assigned-unit
' manager. PreInit checks the application and records the user's settings. Init copies the
' exercise file into place and opens it maximized, InitComplete saves it, PreTest validates the
' document, Test scores a table, and TestComplete restores settings and closes files. The settings
' captured in PreInit are kept in pioUserParameters and read again by Init, PreTest and
' TestComplete, so PreInit must complete first. Each phase passes WindowsApplicationException
' through unchanged and wraps any other exception with that phase's number from
' enuExceptionNumber.
Imports System.IO
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Class AU3x4511
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers put on the WindowsApplicationException that a phase builds when it wraps an
    ''' unexpected exception; each phase uses only its own member.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4511_PreInit_Error = 2021705
        AU3x4511_Init_Error = 2021706
        AU3x4511_InitComplete_Error = 2021707
        AU3x4511_PreTest_Error = 2021708
        AU3x4511_Test_Error = 2021709
        AU3x4511_TestComplete_Error = 2021710
    End Enum

    ''' <summary>
    ''' User settings returned by SaveParamApplication in PreInit. The field stays Nothing if
    ''' PreInit returned before that call, and it is handed to the save, check and restore helpers
    ''' in the later phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

#Region "Méthodes overridables"

#Region "Propriétés"
    ''' <summary>
    ''' Shadows the base Paths so callers get the Word component's Paths type; the getter casts the
    ''' base field pioPaths with DirectCast, which throws InvalidCastException if that field holds a
    ''' different type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' When the application check is not Ok, that state is returned as is, before the file system
    ''' is touched. Otherwise the template folder is emptied, so Init's copy into it starts from an
    ''' empty folder, and the base PreInit gives the final result.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oEnuReadyStateTestApplication As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oEnuReadyStateTestApplication.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oEnuReadyStateTestApplication
            End If

            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources)
            ' Recorded after CommonTasks; TestComplete later hands this same object to
            ' RestoreParamDocument and RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)


        Catch BAEx As WindowsApplicationException
            ' A WindowsApplicationException is not wrapped again; after the trace is closed, Throw
            ' rethrows it as is, keeping its stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged AU3x4511_PreInit_Error, which is logged before being thrown; every phase
            ' repeats this pattern with its own number.
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4511_PreInit_Error
            Diagnostics.Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file to the working folder under its destination name and copies into
    ''' the template folder. It then opens the copied file in the Word instance held by
    ''' ApplicationManager and records document settings before FinalTasks; the base Init gives the
    ''' returned state.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim oFichiersInfos As FileInfos
        Dim oDossierInfosSelection, oDossierInfosTemplate As FolderInfos
        Dim oOpenedDocument As Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            '##############################################################################################################################
            oDossierInfosSelection = New FolderInfos
            oDossierInfosSelection.SourceFolder = Paths.SourceFilePath
            oDossierInfosSelection.DestinationFolder = Paths(Me.Resources)

            ' The names come from resources File_SourceName_1 and File_DestinationName_1; the
            ' destination name is used again below to open the copy and in PreTest to find it.
            oFichiersInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oDossierInfosSelection.FileInfosList.Add(oFichiersInfos)
            FileSystem.FileCopy(oDossierInfosSelection)

            '##############################################################################################################################
            oDossierInfosTemplate = New FolderInfos
            ' Unlike the first FolderInfos, no FileInfos entry is added to this one before
            ' FileCopy.
            oDossierInfosTemplate.SourceFolder = Paths.SourceFilePath
            oDossierInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
            FileSystem.FileCopy(oDossierInfosTemplate)

            '##############################################################################################################################

            oOpenedDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(oDossierInfosSelection.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The file just opened is the one copied above, since its path joins the first
            ' FolderInfos destination folder with the same destination name; Path.GetFullPath
            ' turns a relative folder into an absolute path before Word opens it.
            oOpenedDocument.Activate()

            If Not oOpenedDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            ' Passes the settings captured in PreInit; if PreInit stopped early the field is still
            ' Nothing here.
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch BAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4511_Init_Error
            Diagnostics.Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAEx

        Finally

            ' Only the local references are dropped; the document itself stays open in Word for
            ' the following phases.
            oDossierInfosSelection = Nothing
            oFichiersInfos = Nothing
            oDossierInfosTemplate = Nothing

            oOpenedDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves the active document only when Word has at least one document open; with zero documents
    ''' nothing is saved and the base result is still returned.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                With My.Component.ApplicationManager.Application.ActiveDocument
                    .Save()
                End With
            End If

        Catch BAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4511_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the document checks in a fixed order: common tasks, locating the copied file, whether
    ''' it is the active document, the table, paragraph numbering against the saved settings, then
    ''' bookmarks. The first non-Ok state is returned unchanged, so a later check never runs on a
    ''' document that failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim oOpenedDocument As Document = Nothing
        Dim oEnuReadyStateDocumentDejaOuvert As ReadyState
        Dim oEnuReadyStateT1 As ReadyState
        Dim oEnuReadyStateB1 As ReadyState
        Dim aBookmarks() As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '#############################################################################################
            oEnuReadyStateT1 = My.Component.PreTest.CommonTasks(Me.Resources)

            If oEnuReadyStateT1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEnuReadyStateT1
            End If

            ' Brings the Word application forward after the common checks pass and before the
            ' document is looked up.
            My.Component.ApplicationManager.Activate()
            '#############################################################################################
            oEnuReadyStateB1 = My.Component.PreTest.GetDocument(Me.Resources, oOpenedDocument, Path.GetFullPath(Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' The path given to GetDocument is built from Paths(Me.Resources) and
            ' File_DestinationName_1, the same folder and name Init copied to.
            If oEnuReadyStateB1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEnuReadyStateB1
            End If

            '#############################################################################################
            oEnuReadyStateDocumentDejaOuvert = My.Component.PreTest.IsDocumentActive(Me.Resources, oOpenedDocument)
            If oEnuReadyStateDocumentDejaOuvert.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEnuReadyStateDocumentDejaOuvert
            End If

            '#############################################################################################
            oEnuReadyStateDocumentDejaOuvert = My.Component.PreTest.isTableOk(Me.Resources, oOpenedDocument, 2, 1, 2, 6, 12)
            If oEnuReadyStateDocumentDejaOuvert.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEnuReadyStateDocumentDejaOuvert
            End If

            '#############################################################################################
            oEnuReadyStateB1 = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, oOpenedDocument, Me.pioUserParameters)

            If oEnuReadyStateB1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEnuReadyStateB1
            End If


            '#############################################################################################
            ReDim aBookmarks(0)
            ' A single-element array, so only the bookmark named e01 is checked.
            aBookmarks(0) = "e01"

            oEnuReadyStateB1 = My.Component.PreTest.IsBookmarkOK(Me.Resources, oOpenedDocument, aBookmarks)

            If oEnuReadyStateB1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oEnuReadyStateB1
            End If

        Catch BAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4511_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAEx

        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreTest")
            oOpenedDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the first table of the active document by reading the first six cells of columns 1
    ''' and 2, column by column, into twelve slots. These are compared in order with resources
    ''' Var_A1 to Var_A6, then Var_B1 to Var_B6. A mismatch is a wrong answer, not a failure: it
    ''' still returns Ok, with score 0 and Html_Response_A, while only a full match scores 100 with
    ''' HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState


        Dim oOpenedDocument As Document = Nothing

        Dim i, j, compt As Integer

        ' The order of these twelve expected values must follow the fill order below: indexes 0 to
        ' 5 are column 1 rows 1 to 6, and indexes 6 to 11 are column 2 rows 1 to 6.
        Dim TabComparaison() As String = {Me.Resources.GetStringValue("Var_A1"), Me.Resources.GetStringValue("Var_A2"), Me.Resources.GetStringValue("Var_A3"), Me.Resources.GetStringValue("Var_A4"), Me.Resources.GetStringValue("Var_A5"), Me.Resources.GetStringValue("Var_A6"), _
                                Me.Resources.GetStringValue("Var_B1"), Me.Resources.GetStringValue("Var_B2"), Me.Resources.GetStringValue("Var_B3"), Me.Resources.GetStringValue("Var_B4"), Me.Resources.GetStringValue("Var_B5"), Me.Resources.GetStringValue("Var_B6")}

        ' Upper bound 11 gives twelve slots, one per cell read (2 columns × 6 cells), matching the
        ' twelve expected values.
        Dim TabTextTable(11) As String

        i = 0
        j = 0
        compt = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Result is created before anything is read, so the caller holds a Result even if reading
        ' fails. ActiveDocument is read outside the Try, so an error here is not wrapped with
        ' AU3x4511_Test_Error.
        oOpenedDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            '#############################################################################################
            compt = 0
            ' Worked example: i = 2, j = 3 is the third cell of column 2; column 1 already filled
            ' slots 0 to 5, so this cell lands in compt = 8 and is compared with Var_B3.
            For i = 1 To 2
                For j = 1 To 6

                    ' Word ends each cell's Range.Text with the end-of-cell marker, so an empty
                    ' cell gives only two characters. A shorter text is kept whole and then
                    ' scored as a mismatch. Only the first five
                    ' characters are compared; any text after them is ignored.
                    TabTextTable(compt) = Microsoft.VisualBasic.Strings.Left(oOpenedDocument.Tables.Item(1).Columns(i).Cells(j).Range.Text, 5)
                    compt += 1
                Next
            Next

            ' Stops at the first slot that differs, and no partial score is given, so one wrong
            ' cell out of twelve yields 0.
            For i = 0 To UBound(TabTextTable)

                If TabTextTable(i) <> TabComparaison(i) Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If
            Next

            ' Reached only when all twelve slots equal their expected values.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch BAEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4511_Test_Error
            Diagnostics.Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAEx

        Finally

            oOpenedDocument = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Cleans up after the run. When CommonTasks is not Ok, its state is returned, but if that
    ''' state is None, files in the working and template folders are closed first and a non-Ok close
    ''' result is returned instead. When it is Ok, document settings are restored while the working
    ''' file is still open. Then the working and other files are closed, application settings are
    ''' restored and folder files are closed, returning early on any non-Ok close.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Dim oEnuReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            oEnuReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oEnuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oEnuReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oEnuReadyStateTestProgramFilesJalralor As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    If oEnuReadyStateTestProgramFilesJalralor.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oEnuReadyStateTestProgramFilesJalralor
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oEnuReadyState
            End If

            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            oEnuReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oEnuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oEnuReadyState
            End If

            ' Application settings are restored only after CloseOtherFiles reports Ok; if it does
            ' not, this step and the folder cleanup below are skipped.
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' The same folder cleanup as in the None branch above, here as the last step of a
            ' normal run before the base TestComplete gives the result.
            oEnuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)

            If oEnuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oEnuReadyState
            End If

        Catch BAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4511_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WAEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
