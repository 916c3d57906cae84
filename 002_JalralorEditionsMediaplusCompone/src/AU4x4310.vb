' Runs one graded Excel exercise through the base Manager's lifecycle phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit validates the environment and saves the
' user's parameters into a field that TestComplete later restores, so both must run on the same
' instance in that order. Init copies the exercise workbook into the destination folder and opens
' the copy. PreTest checks that copy's state, Test grades the first sheet's page setup, and
' TestComplete closes files and restores the user's settings. Each phase is bracketed by
' DebutTrace/FinTrace, and any unexpected exception is wrapped with a phase-specific error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.StringHelper
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp

''' <summary>
''' A phase that stops early returns the helper's non-Ok ReadyState rather than the base result. In
''' every phase, FinTrace is called on each exit path (early return, catch and normal end) so that
''' every DebutTrace has a matching end trace.
''' </summary>
Friend Class AU4x4310
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declaration "

    ''' <summary>
    ''' Error numbers, one per phase, set on wrapped exceptions in the matching catch block. A
    ''' WindowsApplicationException raised by a helper is rethrown unchanged and keeps its own
    ''' number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4310_PreInit_Error = 2005170
        AU4x4310_Init_Error = 2005171
        AU4x4310_InitComplete_Error = 2005172
        AU4x4310_PreTest_Error = 2005173
        AU4x4310_Test_Error = 2005174
        AU4x4310_TestComplete_Error = 2005175
    End Enum

    'Le fichier paramétrage utilisateur
    Private pioUserParameters As Tools.UserParameters

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' A new Guid object is built on each call, but from the same literal, so the value
            ' identifying this unit never changes.
            Return New Guid("{9F44F6DC-1190-4d70-9B0A-0161B7A3A055}")
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Excel component's Paths type. Both accessors use the base
    ''' field pioPaths, so the base class and this view share one stored value. The CType in the
    ''' getter fails if the base holds a different Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#Region "PreInit"
    ''' <summary>
    ''' The checks run in a fixed order: application validity, the process's common tasks, printer
    ''' presence, then saving the user parameters. MyBase.PreInit is reached only if the application
    ''' and printer checks both return Ok.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lioReadyState As ReadyState
            lioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            'Put here all common tasks for a given process. The common tasks are stored in the component by process.
            'Call these tasks here.  
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Vérifie la présence d'une imprimante
            lioReadyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            ' If there is no printer, the method returns before pioUserParameters is assigned. The
            ' field then keeps its earlier value, which is Nothing on a fresh instance, and
            ' TestComplete still passes it to RestoreParamUser.
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

            'Save the user's parameters if necessary, before assigning the fraud files.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any non-application exception is wrapped so that callers only ever see
            ' WindowsApplicationException. The original exception is kept as the inner exception.
            Dim CustomException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            CustomException.ErrorNumber = enuExceptionNumber.AU4x4310_PreInit_Error
            Trace.TraceError("Error : " & CustomException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw CustomException
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region
#Region "Init"
    ''' <summary>
    ''' Builds a single source-to-destination file mapping from the File_SourceName_1 and
    ''' File_DestinationName_1 resources. It copies the file from SourceFilePath to
    ''' Paths(Resources), then opens the copy, so the user works on the copy and never on the source
    ''' file. Later phases find the workbook by the same destination path and name.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos As FolderInfos
        Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType.ToString, "Init")
        Try

            pioFolderInfos = New FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            FileSystem.FileCopy(pioFolderInfos)


            'Ouverture du workbook
            pioWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The workbook is activated so that the ActiveWindow used below to maximise the window
            ' belongs to this workbook.
            pioWorkbook.Activate()
            ' This application-wide setting hides the red comment markers in all open workbooks,
            ' not only this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not pioWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Call any tasks defined in the component that represent common tasks to a given process.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim CustomException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            CustomException.ErrorNumber = enuExceptionNumber.AU4x4310_Init_Error
            Trace.TraceError("Error : " & CustomException.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw CustomException
        Finally
            ' Clearing these variables only drops the local references. The workbook is
            ' deliberately left open in Excel for the user to work in.
            pioWorkbook = Nothing
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region
#Region "InitComplete"
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The Count check avoids calling Save through ActiveWorkbook when Excel has no
            ' workbook open, so saving is skipped rather than failing.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim CustomException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            CustomException.ErrorNumber = enuExceptionNumber.AU4x4310_InitComplete_Error
            Trace.TraceError("Error : " & CustomException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw CustomException
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region
#Region "PreTest"
    ''' <summary>
    ''' Runs a chain of checks and returns the first one that is not Ok. The order matters:
    ''' pioWorkbook starts as Nothing and is handed to GetWorkBook before the later checks receive
    ''' it.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lioReadyState As ReadyState

        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'perform any common tasks
            lioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'si l'utilisateur à fermé l'application, on la relance
            My.Component.ApplicationManager.Activate()

            'Check if the AU is in Edit Mode
            lioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            ' Rebuilds the same destination path that Init opened, combining Paths(Resources) with
            ' the File_DestinationName_1 resource.
            lioReadyState = My.Component.PreTest.GetWorkBook(Resources, pioWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'Check if the first workbook is Hide
            lioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'en cours d'édition
            lioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, pioWorkbook)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'est-ce que tous les onglets on été créés
            lioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, pioWorkbook)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'Le nom des onglets
            lioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, pioWorkbook, 0)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

            'la valeur du commentaire de la cellule
            lioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioWorkbook, 1, "N22")
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim CustomException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            CustomException.ErrorNumber = enuExceptionNumber.AU4x4310_PreTest_Error
            Trace.TraceError("Error : " & CustomException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw CustomException
        Finally
            pioWorkbook = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region
#Region "Test"
    ''' <summary>
    ''' result is replaced with a new Result before the Try, so the caller gets a fresh object even
    ''' if grading throws. Grading stops at the first rule that fails and reports it through the
    ''' response resources. A wrong answer still returns Ok, because the ReadyState only signals
    ''' that the test ran; the grade itself is carried in result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        'Initialisation du résultat
        result = New Result()
        'Déclaration des variables
        Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' The active workbook is read outside the Try, so a failure in that read is not wrapped
        ' with the Test error number.
        Dim pioWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Insertion de la variable pioWorksheet
            pioWorksheet = CType(pioWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            'Si les colonnes à répéter n'ont pas été saisies
            If pioWorksheet.PageSetup.PrintTitleColumns = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf pioWorksheet.PageSetup.PrintTitleColumns <> "$A:$B" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si des lignes à répéter ont été saisies alors faute (C)
            If pioWorksheet.PageSetup.PrintTitleRows <> "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si la zone d'impression n'est pas vide alors faute (D)
            If pioWorksheet.PageSetup.PrintArea <> "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The full score is given only when all three page-setup rules pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            'L'erreur remonte obligatoirement jusqu'au moteur
            Dim CustomException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            CustomException.ErrorNumber = enuExceptionNumber.AU4x4310_Test_Error
            Trace.TraceError("Error : " & CustomException.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw CustomException
        Finally

            pioWorkbook = Nothing
            pioWorksheet = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' CommonTasks decides the path first. On None, all files in the exercise folders are closed
    ''' before None is returned, unless the close itself fails, in which case that failure state is
    ''' returned instead. On an Ok result, the method goes on to the edit-mode check, closes the
    ''' working file, closes other files, restores the user parameters and finally closes the
    ''' exercise folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            lioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If lioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lioReturnState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lioReturnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lioReturnState
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If
            lioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If

            ' Its return value is ignored, so only an exception thrown here stops the sequence.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Check if there are other files open
            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If
            ' The user parameters are restored only after the working file and other open files
            ' have been closed. This uses the object saved in PreInit, which is Nothing if PreInit
            ' returned early.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lioReadyState
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim CustomException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            CustomException.ErrorNumber = enuExceptionNumber.AU4x4310_TestComplete_Error
            Trace.TraceError("Error : " & CustomException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw CustomException
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
