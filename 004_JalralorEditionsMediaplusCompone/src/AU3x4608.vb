Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports Jalralor.Editions.Common
Imports Microsoft.Office.Interop.Word
Partial Friend Class AU3x4608
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Gets the application paths manager
    ''' </summary>
    ''' <value>A <see cref="Component.Paths">Paths</see> object</value>
    ''' <returns>A <see cref="Component.Paths">Paths</see> object</returns>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths, so code calling through a base-class reference gets
            ' the base property, not this one.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Performs preliminary initialization tasks. At this step, we should expect that
    ''' there are no information or intended user interaction displayed by the technical
    ''' components.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="Client.Plugin.Base.AssignedUnit.ReadyState">ReadyState</see> object
    ''' indicating success or failure of the task.
    ''' </returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As ReadyState

            ' Verify that Word is installed
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' If Word is not installed, return before clearing the template folder or touching
            ' user settings.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Clear the template folder content
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Standard tasks of pre-initialization
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' -- Save the user parameters
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch oEx As WindowsApplicationException
            ' Every exit path calls FinTrace so it stays paired with DebutTrace. A
            ' WindowsApplicationException is rethrown unchanged and keeps its own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's code from enuExceptionNumber, with
            ' the original kept as the inner exception.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4608.enuExceptionNumber.AU3x4608_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when all steps above have succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Performs initialization tasks, which may include interaction with the user.
    ''' Information messages to the user may be displayed at this time.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="Client.Plugin.Base.AssignedUnit.ReadyState">ReadyState</see> object
    ''' indicating success or failure of the task.
    ''' </returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfosTemplates As FolderInfos
        Try
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Only the file named by File_SourceName_1 is copied, and it is renamed to
            ' File_DestinationName_1 in the working folder.
            oFileInfos = New FileInfos(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            oFolderInfosTemplates = New FolderInfos
            oFolderInfosTemplates.SourceFolder = Me.Paths.SourceFilePath
            ' This is the folder PreInit emptied, so templates from an earlier run do not remain.
            oFolderInfosTemplates.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosTemplates)

            ' PreTest builds the same path from Paths.Path and File_DestinationName_1 to find this
            ' document, so both must change together.
            oDoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            oDoc.Activate()

            If Not oDoc Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            ' Standard tasks of Init
            My.Component.Init.SaveParamDocument(Me.pioUserParameters)

            ' Standard tasks of Init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4608.enuExceptionNumber.AU3x4608_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosTemplates = Nothing
            ' Only the local references are dropped. The document stays open in Word for the
            ' learner.
            oDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Performs final initialization tasks, which may include interaction with the user.
    ''' Information messages to the user may be displayed at this time.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="Client.Plugin.Base.AssignedUnit.ReadyState">ReadyState</see> object
    ''' indicating success or failure of the task.
    ''' </returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Standard tasks of InitComplete
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' View changes apply only when at least one document is open. Save writes the
                ' document after the view changes.
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

            ' This removes all wavy red lines in document
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False

            ' This removes all wavy green lines in document
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4608.enuExceptionNumber.AU3x4608_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Performs preliminary testing tasks. At this step, we should expect that
    ''' there are no information or intended user interaction displayed by
    ''' the technical components.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="Client.Plugin.Base.AssignedUnit.ReadyState">ReadyState</see> object
    ''' indicating success or failure of the task.
    ''' </returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As ReadyState

            ' Call standard tasks concerning the pre-test phase
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its own ReadyState at the first failure, so the later checks do
            ' not run and the learner sees only that first problem.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Activate the application
            My.Component.ApplicationManager.Activate()

            ' -- Get a reference onto the active Word document (we should have only one).
            ' -- If no document is active or if multiple documents are active, we have
            ' -- an error condition.
            oReadyState = My.Component.PreTest.GetDocument(Me.Resources, oDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' -- Ensure the document just retrieved has the foreground focus
            ' -- on the screen.
            oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, oDoc)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' -- Ensure bookmarks
            Dim aarBookmarksToFind As String() = New String() {"e01", "s01", "s02"}
            oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDoc, aarBookmarksToFind)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' -- Ensure there is at least one picture and only one in document
            oReadyState = My.Component.PreTest.isShapesOk(Me.Resources, oDoc)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Effectue la recherche des différents objets et son vérifie si les éléments existent/ ou sont dupliqués et si  leurs mises en page
            'sont bien ceux fournis par le graphiste.
            oReadyState = isPreTest608Ok(oDoc)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4608.enuExceptionNumber.AU3x4608_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Only the reference is cleared. The document is not closed here.
            oDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Performs final testing tasks. At this step, we can do some clean-up
    ''' and restore the initial user interface. We can also ask the user to
    ''' specify the state of the assigned unit (Ok, Ok with comment, Not Ok).
    ''' </summary>
    ''' <returns>
    ''' A <see cref="Client.Plugin.Base.AssignedUnit.ReadyState">ReadyState</see> object
    ''' indicating success or failure of the task.
    ''' </returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Standard tasks of TestComplete
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' With comments, the exercise files are closed but user parameters are not
                ' restored. The WithComments state is returned unless closing fails.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If oReadyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If

                ' Any other non-Ok state returns without closing files or restoring settings.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            Else

                ' -- Restore user parameters
                My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

                ' -- Close the document
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                ' -- Close all unwanted files
                oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                ' A failure here returns before RestoreParamApplication, so application and OS
                ' settings stay as the exercise left them.
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                ' -- Restore OS and application parameters
                My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

                ' -- Close all files (if any left open)
                oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4608.enuExceptionNumber.AU3x4608_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Méthode qui permet de vérifier que la distance entre l'habillage et le texte soit correcte
    ''' </summary>
    ''' <param name="oShape1">format auto d'un objet</param>
    ''' <param name="oShape2">format main d'un objet</param>
    ''' <returns>True/false</returns>
    Private Function isCorrectDistance(ByVal oShape1 As Microsoft.Office.Interop.Word.Shape, ByVal oShape2 As Microsoft.Office.Interop.Word.Shape) As Boolean
        ' Defaults to True, so a missing shape counts as correct. It becomes False if either
        ' shape's right wrap distance differs from the expected value.
        Dim bCorrectDistance As Boolean = True
        Dim fLeft As Single = 0
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectDistance")
        Try
            'Si l'unité est en cm
            If My.Component.ApplicationManager.Application.Options.MeasurementUnit = WdMeasurementUnits.wdCentimeters Then
                ' convertDecimalSeparator turns the resource text into a number for the
                ' comparison.
                fLeft = oCommon.convertDecimalSeparator(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_DistanceCm"))
            Else
                fLeft = oCommon.convertDecimalSeparator(CType(Me.Resources, V1.ResourceManager).GetStringValue("Var_DistancePouce"))
            End If

            ' Pour la position de l'objet poulet
            If Not oShape1 Is Nothing Then
                ' The comparison is exact, so the stored value must match what Word reports to the
                ' last digit.
                If Not oShape1.WrapFormat.DistanceRight = fLeft Then
                    bCorrectDistance = False
                End If
            End If

            ' Pour la position de l'objet texte libre (même distance)
            If Not oShape2 Is Nothing Then
                ' The same distance applies to both shapes. Either one can make the result False.
                If Not oShape2.WrapFormat.DistanceRight = fLeft Then
                    bCorrectDistance = False
                End If
            End If
            ' The success path returns from inside the Try, so FinTrace is called here rather than
            ' after End Try.
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDistance", "bCorrectDistance")
            Return bCorrectDistance

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDistance")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la distance de l'habillage par rapport au texte", ex)
            oEx.ErrorNumber = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.AU3x4608.enuExceptionNumber.AU3x4608_isCorrectDistance_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectDistance")
            Throw oEx
        Finally
            oCommon = Nothing
        End Try
    End Function

    ''' <summary>
    ''' exceptions of component
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4608_PreInit_Error = 2021696
        AU3x4608_Init_Error = AU3x4608_PreInit_Error + 1
        AU3x4608_InitComplete_Error = AU3x4608_Init_Error + 1
        AU3x4608_PreTest_Error = AU3x4608_InitComplete_Error + 1
        AU3x4608_Test_Error = AU3x4608_PreTest_Error + 1
        AU3x4608_TestComplete_Error = AU3x4608_Test_Error + 1
        AU3x4608_isCorrectDistance_Error = AU3x4608_TestComplete_Error + 1
        AU3x4608_isPreTest608Ok_Error = AU3x4608_isCorrectDistance_Error + 1
    End Enum

End Class
