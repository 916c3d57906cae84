' Grades one spreadsheet exercise in Excel by overriding the base manager's lifecycle stages. The
' stages run in this order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit
' saves the user's Excel settings and TestComplete restores them, so both stages must run on the
' same instance. Init copies the exercise workbook into a working folder and opens it there, and
' PreTest checks that the workbook is still open and intact. Test resets several window and page
' settings, shows the named custom view, and scores the result by what that view restores. Every
' stage follows the same rule for errors: its own exception type is rethrown unchanged, and any
' other exception is wrapped with a stage-specific number from enuExceptionNumber.
Option Strict On
Option Explicit On 
Option Infer Off

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Xl = Microsoft.Office.Interop.Excel
Imports System.IO

Friend Class AU4x4506
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Private members"
    ''' <summary>
    ''' Holds the settings captured in PreInit and handed back to RestoreParamUser in TestComplete;
    ''' it stays Nothing if PreInit returned early or failed.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the GUID for this assigned unit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Property qui renvoit l'objet Paths dérivée de la classe V1.paths de la version 2007
    ''' </summary>
    ''' <value>Component.Paths</value>
    ''' <returns>Component.Paths</returns>
    ''' <remarks>Change Property type</remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field is cast to the 2007 Paths type, so if it holds any other type, every
            ' access to Paths throws an InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region ' Properties

#Region " IMPLEMENTATION OF 'Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnit.IManager' "

    ''' <summary>
    ''' Classe permettant de définir les tâches de pré-initialisation
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit from this method, including early returns and both Catch blocks, closes the
        ' trace that is opened here.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'PreInit -> Pas d'unité d'affection
            Dim pioReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Stops at the first check that fails and returns its state, so no settings are saved
            ' for an application that is not valid.
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pioReadyState
            End If
            ' Runs only after the application check has passed, and before the printer check.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            pioReadyState = ApplicationManager.IsPrinterExist(Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return pioReadyState
            End If
            ' The saved parameters are kept on the instance; TestComplete depends on this value to
            ' restore the user's settings.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any exception that is not already the component's own type is wrapped here, with the
            ' original exception as its inner exception, and given the PreInit error number.
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_PreInit_Error)
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when every local check has passed.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Classe permettant de définir les tâches d'initialisation
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oJalralorFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oJalralorFolderInfos As Client.Plugin.Base.Component.FolderInfos
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oWorkbook As Xl.Workbook = Nothing
        Try
            'Copy des fichiers sources dans le dossier de travail
            oJalralorFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source file is copied from the source folder into the working folder that Paths
            ' returns for these resources.
            oJalralorFolderInfos.SourceFolder = Paths.SourceFilePath
            oJalralorFolderInfos.DestinationFolder = Paths(Resources)

            ' Only one file is copied, and its source and destination names both come from
            ' resource keys; Open below uses the same destination key.
            oJalralorFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                    Resources.GetStringValue("File_DestinationName_1"))
            oJalralorFolderInfos.FileInfosList.Add(oJalralorFileInfos)

            ' The copy has to finish before Open runs, because the workbook is opened from the
            ' destination folder and not from the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oJalralorFolderInfos)

            'Ouverture du fichier
            oWorkbook = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oJalralorFolderInfos.DestinationFolder, _
                        Resources.GetStringValue("File_DestinationName_1"))))


            ' The workbook is cast to _Workbook to call Activate, which avoids the clash between
            ' the Activate method and the Activate event on the Workbook interface.
            CType(oWorkbook, Xl._Workbook).Activate()
            ' This sets Excel to show no comment indicators while the exercise is open.
            ApplicationManager.Application.DisplayCommentIndicator = Xl.XlCommentDisplayMode.xlNoIndicator

            If oWorkbook IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized
            End If

            ' The final tasks receive both the source path and the exercise folder under the
            ' user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_Init_Error)
            Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw jalralorEx
        Finally
            ' Clearing the local references in Finally applies on both success and failure; the
            ' workbook itself stays open in Excel.
            oWorkbook = Nothing
            oJalralorFileInfos = Nothing
            oJalralorFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Classe permettant de définir les tâches de post - initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The save is skipped when no workbook is open, because ActiveWorkbook would then have
            ' nothing to save.
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_InitComplete_Error)
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Classe permettant de définir les tâches de pré-test
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As ReadyState
        Dim oWorkbook As Xl.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check below returns its state at the first failure, so a check only runs when
            ' every earlier check has passed.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Excel is brought forward before the edit-mode check and the workbook checks that
            ' follow.
            ApplicationManager.Activate()
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' oWorkbook is still Nothing at this point; the later checks receive the same
            ' variable, so they depend on what GetWorkBook leaves in it.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Path.GetFullPath(Path.Combine(Paths(Resources), _
                        Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' The hidden-workbook check looks the workbook up by its destination file name, not
            ' through oWorkbook.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            ' Checks the comment on sheet 1 at cell H24.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "H24")
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString), ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw jalralorEx

        Finally
            oWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' permet de définir les tâches de test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkbook As Xl.Workbook = Nothing
        Dim oWorksheet As Xl.Worksheet = Nothing
        Dim oOutlineLevel As Tools.OutlineLevel = Nothing
        Dim oRange As Xl.Range = Nothing
        Dim oRangeRow As Xl.Range = Nothing
        ' A new Result is created before anything else, so the caller always gets a fresh object
        ' even if a later step throws.
        result = New Result()

        ' These two lines run before the Try block, so if they fail, the exception is not wrapped
        ' and the trace is never opened.
        oWorkbook = ApplicationManager.Application.ActiveWorkbook
        oWorksheet = CType(oWorkbook.Sheets(1), Xl.Worksheet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            oOutlineLevel = New Tools.OutlineLevel(oWorksheet)

            ' VB's Or operator is not short-circuit, so isModifiedOutline is evaluated even when
            ' summary rows are already not below the detail. The check fails if either condition
            ' is true.
            If Not (oWorksheet.Outline.SummaryRow = Xl.XlSummaryRow.xlSummaryBelow) Or oOutlineLevel.isModifiedOutline() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_F")
                ' A failed check still returns an Ok state; the failure is reported only through a
                ' score of 0 and the matching response message. The first check that fails decides
                ' which message is shown.
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vue personnalisé             
            If hasNoView(oWorkbook) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Zoom, outline level, orientation and centring are deliberately set to values
            ' different from the expected ones. The checks that follow can then pass only if
            ' showing the custom view puts the expected values back.
            ApplicationManager.Application.ActiveWindow.Zoom = 100

            ' Collapsing to outline level 1 hides the detail rows; the loop below checks that the
            ' view shows them again.
            oWorksheet.Outline.ShowLevels(1)

            oWorksheet.PageSetup.Orientation = Xl.XlPageOrientation.xlLandscape
            oWorksheet.PageSetup.CenterHorizontally = False

            'Zoom lors de l'ouverture de la vue
            oWorkbook.CustomViews(Resources.GetStringValue("Var_ViewName")).Show()
            ' Example: if the view was saved at 110% zoom, Show restores 110 and this check
            ' passes. If it was saved at 100%, the value reset above remains and the check fails.
            If Convert.ToInt32(ApplicationManager.Application.ActiveWindow.Zoom) <> 110 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A4:F22 covers sheet rows 4 to 22; for example, Rows(1) is row 4 and Rows(19) is row
            ' 22.
            oRange = oWorksheet.Range("A4:F22")
            For iIndex As Integer = 1 To oRange.Rows.Count
                oRangeRow = CType(oRange.Rows(iIndex), Xl.Range)
                ' Rows 9, 15 and 21 are excluded, so those rows may be hidden or visible. Any
                ' other row in 4 to 22 that is hidden fails the check.
                If Not oRangeRow.Row = 9 And Not oRangeRow.Row = 15 And Not oRangeRow.Row = 21 Then
                    If CBool(oRangeRow.Hidden) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next iIndex

            'Orientation du papier = Portrait
            If oWorksheet.PageSetup.Orientation <> Xl.XlPageOrientation.xlPortrait Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Centrage horizontal 
            If Not oWorksheet.PageSetup.CenterHorizontally Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'TEST GLOBAL
            result.Score = 100
            ' Full marks are given only when every check above has passed.
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString), ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_Test_Error)
            Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw jalralorEx
        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
            oOutlineLevel = Nothing
            oRange = Nothing
            oRangeRow = Nothing
        End Try
        ' The trace is closed with "Ok" even when the score is 0, because failed checks return
        ' before reaching this line.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' permet de définir les tâches de post - exécution
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' If the common tasks return any state other than Ok, the method returns early with
            ' that state.
            Dim pioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers closing every file in the working and template
                ' folders. A failed close takes priority over the original state; otherwise the
                ' original None state is returned.
                If pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Si warning, ignorer sauf au dernier point
                    Dim pioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If pioCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return pioCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If

            ' The edit-mode check reuses the PreTest helper and must pass before any file is
            ' closed.
            pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If
            ' The working file is closed before the other files, and before the user's parameters
            ' are restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return pioReadyState
            End If

            ' This restores the settings captured in PreInit; if PreInit did not reach
            ' SaveParamUser, the value passed here is Nothing.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Files left in the working and template folders are closed last, after the user's
            ' settings have been restored.
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return pioReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString), ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' The base TestComplete runs only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region ' IMPLEMENTATION OF 'Client.Plugin.Base.AssignedUnit.IManager'

#Region "Private functions"
    ''' <summary>
    ''' Returns False as soon as a custom view's name exactly equals the resource view name. It
    ''' returns True when no view matches, which includes a workbook with no custom views at all.
    ''' Under VB's default binary comparison, a view whose name differs only in letter case does not
    ''' count as a match.
    ''' </summary>
    Private Function hasNoView(ByVal oWorkbook As Xl.Workbook) As Boolean

        Dim oCustomView As Xl.CustomView = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasNoView")
        Try

            For Each oCustomView In oWorkbook.CustomViews
                If oCustomView.Name = Resources.GetStringValue("Var_ViewName") Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "hasNoView", "False")
                    Return False
                End If
            Next

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "hasNoView")
            Throw
        Catch ex As System.Exception
            Dim jalralorEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction hasNoView du point : " & Me.GetType().ToString, ex)
            jalralorEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4506_hasNoView_Error)
            Trace.TraceError("Error : " & jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "hasNoView")
            Throw jalralorEx

        Finally
            oCustomView = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "hasNoView", "True")
        Return True

    End Function
#End Region

#Region "--- Structures and enumerations ---"
    ''' <summary>
    ''' Each lifecycle stage and hasNoView has its own number, which is set on the wrapping
    ''' exception so a logged error shows which stage failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        [AU4x4506_PreInit_Error] = 2005394
        [AU4x4506_Init_Error] = 2005395
        [AU4x4506_InitComplete_Error] = 2005396
        [AU4x4506_PreTest_Error] = 2005397
        [AU4x4506_Test_Error] = 2005398
        [AU4x4506_TestComplete_Error] = 2005399
        [AU4x4506_hasNoView_Error] = 2005400
    End Enum

#End Region

End Class
