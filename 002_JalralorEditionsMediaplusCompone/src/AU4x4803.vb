' Grades an Excel exercise in which one cell must carry a single hyperlink, with a screen tip, to
' a second copied file. It does this by overriding the base manager's phase methods. PreInit
' validates the application and saves the user parameters, and Init copies two resource-named
' files and opens the first as a workbook. InitComplete closes Word and saves the active workbook,
' PreTest runs a chain of state checks, and Test scores the hyperlink. TestComplete closes files
' and restores the saved parameters, so PreInit must run before it for that restore to have data.
' Every phase traces its start and end, rethrows WindowsApplicationException unchanged and wraps
' any other exception under its own enuExceptionNumber value.
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.IO


Partial Friend Class AU4x4803
    Inherits Base.V1.AssignedUnit.Manager


    ''' <summary>
    ''' Error numbers, one per phase plus one for closing the Word file, set on the
    ''' WindowsApplicationException that a phase builds when it wraps an unexpected exception, so
    ''' the caller can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4803_PreInit_Error = 2005634
        AU4x4803_Init_Error = 2005635
        AU4x4803_InitComplete_Error = 2005636
        AU4x4803_PreTest_Error = 2005637
        AU4x4803_Test_Error = 2005638
        AU4x4803_TestComplete_Error = 2005639
        AU4x4803_CloseWordFile_Error = 2005640
    End Enum


    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete to restore the user's settings; it stays
    ''' Nothing if PreInit never reaches the save step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    'pour word 
    Dim oAppliWord As Microsoft.Office.Interop.Word.Application


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region "Module properties"

    ''' <summary>
    ''' Exposes the base class's pioPaths as the component-specific Paths type; the getter casts on
    ''' every read, and the setter stores the value without any check.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region " Pre-Init "
    ''' <summary>
    ''' Returns the first non-Ok state from validation as is; the base PreInit result is returned
    ''' only after validation, common tasks and the parameter save all succeed.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Dim ReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Any state other than Ok stops the phase before the common tasks run or the user
            ' parameters are saved.
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' The saved parameters are kept in a field because TestComplete, a later call, needs
            ' them for the restore.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_PreInit_Error
            Trace.TraceError("Error : " & er.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw er

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise files and opens the working workbook; the copy must come before
    ''' Workbooks.Open, since the open reads the copied file from the destination folder.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim oNewFile As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oCurrentWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' Files are read from the source path and written to the folder returned by
            ' Paths.Item(Resources), the same folder that PreTest later uses to locate the
            ' workbook.
            oFolderInfos = New FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' Pair 1 is the workbook the learner edits. Pair 2's destination name is the exact
            ' address that Test expects the hyperlink to hold.
            oNewFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oNewFile)
            oNewFile = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oNewFile)

            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' GetFullPath turns the combined folder and file name into an absolute path before
            ' Excel opens it.
            oCurrentWorkbook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oCurrentWorkbook.Activate()

            ' Hides the red comment markers for the whole Excel session, not just for this
            ' workbook.
            ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            If oCurrentWorkbook IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' The personal exercise folder is built from PersonalFolder and
            ' JalralorExerciseFolder, which is separate from the copy destination used above.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_Init_Error
            Trace.TraceError("Error : " & er.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw er
        Finally
            oCurrentWorkbook = Nothing
            oNewFile = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function

#End Region

#Region " Init complete "

    ''' <summary>
    ''' Closes Word before saving. It saves only when at least one workbook is open, because
    ''' ActiveWorkbook has nothing to return when the Workbooks collection is empty.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            CloseWordFile()

            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_InitComplete_Error
            Trace.TraceError("Error : " & er.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw er
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region " Pre-Test "

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state, so the order decides
    ''' which problem the user is told about. Only when every check passes does the base PreTest
    ''' result come back.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim ReadyState As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


            ' Excel is brought forward after the common tasks and before the edit-mode check, so
            ' the later checks run against the activated application.
            ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' oWorkBook starts as Nothing and is passed here with the full path of the copied
            ' first file; the checks that follow receive this same variable.
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' The comment check targets cell K50, with 1 passed as the sheet argument.
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "K50")
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_PreTest_Error
            Trace.TraceError("Error : " & er.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw er

        Finally
            ' Releases the workbook reference on every exit path, including the early returns
            ' inside the Try block.
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region " test "

    ''' <summary>
    ''' Scores 100 only when the reference cell has exactly one hyperlink, that link's address
    ''' equals the second file's destination name, and its screen tip is not empty. Any failed
    ''' condition sets score 0 and its own message. Every branch still returns Ok, because a wrong
    ''' answer is a result, not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Workbook = Nothing
        Dim oWorkSheet As Worksheet = Nothing
        ' result is replaced before any check, so the caller's variable is overwritten even when
        ' an exception is thrown later.
        result = New Result
        oWorkBook = ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            Dim sCell As String
            ' Sheets(1) is the first sheet in Excel's 1-based collection.
            oWorkSheet = oWorkBook.Sheets(1)

            'Vérification Pas de lien hypertexte :
            sCell = Resources.GetStringValue("Var_RefCell")

            ' Exactly one link is required. A cell with none, or with two, gets score 0 and
            ' Html_Response_C before the address is ever read.
            If oWorkSheet.Range(sCell).Hyperlinks.Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification lien hypertexte vers le fichier 2
            If oWorkSheet.Range(sCell).Hyperlinks.Item(1).Address <> Resources.GetStringValue("File_DestinationName_2") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification aucune infobulle
            If oWorkSheet.Range(sCell).Hyperlinks.Item(1).ScreenTip = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks pass in order C, A, then B.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_Test_Error
            Trace.TraceError("Error : " & er.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw er
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

#End Region

#Region " test complete "
    ''' <summary>
    ''' Cleans up after the test: it checks edit mode, closes the working file and the other files,
    ''' restores the user parameters, closes Word, then closes everything in the exercise and
    ''' template folders. Any non-Ok state ends the phase early.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim ReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from the common tasks still triggers the folder-wide close. A
                ' failed close is returned in its place, otherwise the original None is returned.
                ' Other non-Ok states return with no close attempted.
                If ReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If CloseReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return CloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Uses the parameters that PreInit stored, so the restore depends on PreInit having
            ' completed earlier on this same instance.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            CloseWordFile()

            ' Runs last, after the working file and the other files have been closed and Word has
            ' been shut, so it closes whatever is still open in those folders.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            er.ErrorNumber = enuExceptionNumber.AU4x4803_TestComplete_Error
            Trace.TraceError("Error : " & er.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw er
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

End Class
