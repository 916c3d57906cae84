' Runs one Excel exercise through the plugin's staged lifecycle. PreInit validates the application
' and keeps the user's parameters. Init copies the exercise workbook into the learner's folder and
' opens it. PreTest runs a chain of checks on the open workbook, Test scores it by comparing the
' stacking order of two named shapes, and TestComplete closes the files and restores the saved
' parameters. The only state shared across stages is pioUserParameters: PreInit fills it and
' TestComplete reads it, so PreInit must have succeeded first. Every stage rethrows
' WindowsApplicationException unchanged and wraps any other exception with that stage's error
' number.
Option Explicit On
Option Strict On

Imports System.IO

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Each override calls the matching MyBase method only after its own work succeeds. Test is the
''' exception: it returns its own ReadyState and never calls MyBase.Test.
''' </summary>
Friend Class AU4x4423 : Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enum "
    ' #Region Enumeration que vous pouvez "customiser"
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One code per lifecycle stage, with consecutive values. Each stage's general catch block
        ''' puts its code in ErrorNumber, so a logged failure shows which stage raised it.
        ''' </summary>
        AU4x4423_PreInit_Error = 2005354
        AU4x4423_Init_Error = 2005355
        AU4x4423_InitComplete_Error = 2005356
        AU4x4423_PreTest_Error = 2005357
        AU4x4423_Test_Error = 2005358
        AU4x4423_TestComplete_Error = 2005359
    End Enum
    ' #End Region
#End Region

#Region " Overrides Property "

' #Region Overrides Property
    Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region " Properties "

    ' #Region Properties om_Paths
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the stored pioPaths to Component.Paths so this class can reach SourceFilePath,
            ' PersonalFolder, Item and TemplateFolder. CType throws InvalidCastException if
            ' another type was stored.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ' #End Region

#End Region

#Region " Declare "
    ' #Region Declare pr_
    Private pioUserParameters As Tools.UserParameters
    ' #End Region pr_
#End Region

#Region " Overrides Methods "

#Region " Overrides PreInit "

' #Region Overrides PreInit
    Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit from this method, whether it returns or throws, is preceded by a FinTrace so
        ' each DebutTrace has a matching end.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim LiaReadyState As AssignedUnit.ReadyState

            ' An invalid application returns its ReadyState at once. CommonTasks, SaveParamUser
            ' and MyBase.PreInit are then skipped, and pioUserParameters is left unset.
            LiaReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return LiaReadyState
            End If
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' These saved parameters are what TestComplete passes to RestoreParamUser, so this
            ' line must run before the test stages end.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ioexp As Common.Exceptions.WindowsApplicationException
            ' Exceptions already wrapped by a helper are rethrown with a bare Throw. This keeps
            ' their stack trace and error number; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch exp As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged AU4x4423_PreInit_Error. It is logged through Trace.TraceError before it is
            ' thrown.
            Dim ioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exp)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4423_PreInit_Error)
            Trace.TraceError("Error : " & ioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw ioEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when validation returned Ok and no exception occurred.
        Return MyBase.PreInit()
    End Function
' #End Region

#End Region

#Region " Overrides Init, InitComplete "

' #Region Overrides Init
    Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' These locals describe a single copy job: the source folder, the destination folder and
        ' one source-to-destination file name pair.
        Dim ioJalralorFolders As FolderInfos
        Dim ioJalralorFiltes As FileInfos
        Dim LioExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ioJalralorFolders = New FolderInfos()
            'Qui contient les informations sur les dossiers utilisés pour effectuer les opérations de copie
            ioJalralorFolders.SourceFolder = Paths.SourceFilePath
            ' The destination folder comes from Paths.Item(Resources). PreTest and TestComplete
            ' use the same call, so all three stages refer to the same folder.
            ioJalralorFolders.DestinationFolder = Paths.Item(Resources)

            ' The file keys File_SourceName_1 and File_DestinationName_1 come from Resources.
            ' Later stages look up File_DestinationName_1 again to find this same workbook.
            ioJalralorFiltes = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioJalralorFolders.FileInfosList.Add(ioJalralorFiltes)

            'Copie le fichier du client Téléchargement dans le dossier Utilisateur\JALRALOR de l'apprenant
            Client.Plugin.Base.Component.FileSystem.FileCopy(ioJalralorFolders)

            ' The path is built from the copied file's destination location. For example, folder
            ' "D\Dest" plus name "ex.xlsx" gives "D\Dest\ex.xlsx", and GetFullPath then makes it
            ' absolute. The copy above must therefore finish before this call.
            LioExcelWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(ioJalralorFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            LioExcelWorkbook.Activate()
            ' This is an Application-level setting, so it affects every open workbook, not only
            ' the exercise file.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If LioExcelWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the exercise folder under the personal
            ' folder. GetFullPath normalises the result of Path.Combine.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch ioexp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch exp As Exception
            Dim ioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4423_Init_Error)
            Trace.TraceError("Error : " & ioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ioEx

        Finally
            ' Runs on both success and failure, and clears the local references to the workbook
            ' and the copy descriptors.
            LioExcelWorkbook = Nothing
            ioJalralorFiltes = Nothing
            ioJalralorFolders = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
' #End Region

' #Region Overrides InitComplete

    Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The Count guard means ActiveWorkbook is only used when a workbook is open. Right
            ' after Init, the active workbook is the copied exercise file.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ioexp As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch exp As Exception
            Dim ioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exp)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4423_InitComplete_Error)
            Trace.TraceError("Error : " & ioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ioEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

' #End Region

#End Region

#Region " Overrides PreTest, Test, TestComplete "

' #Region Overrides PreTest

    Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Each check returns a ReadyState. The first one that is not Ok is returned unchanged and
        ' the rest are skipped, so the order below decides which problem the learner is told about
        ' first.
        Dim LiaReadyState As AssignedUnit.ReadyState
        Dim LioExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            '-- CommonTasks - Début --
            LiaReadyState = My.Component.PreTest.CommonTasks(Resources)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If
            '-- CommonTasks - Fin --
            My.Component.ApplicationManager.Activate()

            LiaReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            ' GetWorkBook is handed LioExcelWorkbook while it is still Nothing, together with the
            ' expected full path of the copied file. Every check after this one receives that same
            ' variable.
            LiaReadyState = My.Component.PreTest.GetWorkBook(Resources, LioExcelWorkbook, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            ' This check identifies the workbook by its destination file name, not by the workbook
            ' object.
            LiaReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            LiaReadyState = My.Component.PreTest.IsWorkBookActive(Resources, LioExcelWorkbook)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            LiaReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, LioExcelWorkbook)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            LiaReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, LioExcelWorkbook, 0)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            ' This check receives the workbook, the index 1 and cell I9. The text box and picture
            ' checks below receive the same index 1.
            LiaReadyState = My.Component.PreTest.IsCommentOK(Resources, LioExcelWorkbook, 1, "I9")
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            LiaReadyState = My.Component.PreTest.IsTextBoxOK(Resources, LioExcelWorkbook, 1)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

            LiaReadyState = My.Component.PreTest.IsPictureOK(Resources, LioExcelWorkbook, 1)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return LiaReadyState
            End If

        Catch ioexp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch exp As Exception
            Dim ioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exp)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4423_PreTest_Error)
            Trace.TraceError("Error : " & ioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ioEx

        Finally
            LioExcelWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when all ten checks return Ok.
        Return MyBase.PreTest()
    End Function

' #End Region

' #Region Overrides Test

    Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim LioExcelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim LioExcelWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim LioShape As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim LioShape2 As Microsoft.Office.Interop.Excel.Shape = Nothing


        ' The caller's result is replaced by a new Result before anything else. An exception later
        ' in the method therefore leaves the caller with an empty Result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' This uses the active workbook rather than opening a file by path. It relies on PreTest
        ' having confirmed that the exercise workbook is open and active.
        LioExcelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Sheets is 1-based, so this is the first sheet. CType throws if that sheet is not a
            ' Worksheet, and the exception is wrapped as AU4x4423_Test_Error.
            LioExcelWorksheet = CType(LioExcelWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Shapes.Item looks shapes up by name, with the names taken from Resources. A missing
            ' shape throws, and the error ends up as AU4x4423_Test_Error.
            LioShape = LioExcelWorksheet.Shapes.Item(Resources.GetStringValue("Var_PictureName"))
            LioShape2 = LioExcelWorksheet.Shapes.Item(Resources.GetStringValue("Var_NameTextBox"))

            ' A larger ZOrderPosition is drawn in front. If the picture is at 2 and the text box
            ' at 1, then 1 < 2, the text box is behind the picture, and the score is 0. If the
            ' text box is at 3, it is in front and the score is 100.
            If LioShape2.ZOrderPosition < LioShape.ZOrderPosition Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' Even a failing answer returns Ok, because the outcome travels in result.Score
                ' and result.Message. The Finally block still runs before this return.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ioexp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch exp As Exception
            Dim ioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exp)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4423_Test_Error)
            Trace.TraceError("Error : " & ioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ioEx

        Finally
            LioExcelWorkbook = Nothing
            LioExcelWorksheet = Nothing
            LioShape = Nothing
            LioShape2 = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' The success path also returns a fresh Ok state without calling MyBase.Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

' #End Region

' #Region Overrides TestComplete

    Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim LiaReadyState As AssignedUnit.ReadyState

        Try
            '-- CommonTasks - Début --
            LiaReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If LiaReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim LiaReadyStateTmp As AssignedUnit.ReadyState

                    LiaReadyStateTmp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If LiaReadyStateTmp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return LiaReadyStateTmp
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return LiaReadyState
            End If
            '-- CommonTasks - Fin --

            LiaReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return LiaReadyState
            End If

            ' The ReadyState from CloseWorkingFile is not checked; a failure that does not throw
            ' lets the stage carry on.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme le reste des fichiers, en les sauvegardant
            LiaReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return LiaReadyState
            End If

            ' Restores the parameters saved in PreInit. This happens before the final folder
            ' cleanup and only if every earlier step returned Ok.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'Ferme tous les fichiers du dossier de LIVE
            LiaReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            If LiaReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return LiaReadyState
            End If

        Catch ioexp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch exp As Exception
            Dim ioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exp)
            ioEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4423_TestComplete_Error)
            Trace.TraceError("Error : " & ioEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ioEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every step above returned Ok.
        Return MyBase.TestComplete()
    End Function

' #End Region

#End Region

#End Region

End Class ' AU4x4423
