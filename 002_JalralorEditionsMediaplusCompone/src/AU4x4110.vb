' Runs one Excel exercise through the plugin lifecycle: PreInit checks the application and saves
' the user's Excel settings, Init copies the source workbook into the working folder and opens it,
' InitComplete saves it, PreTest runs a chain of checks on the workbook, Test grades cell D5 of
' the first sheet, and TestComplete closes the files and restores the saved settings. The settings
' captured in PreInit live in pioUserParameters until TestComplete hands them back, so PreInit
' must have run for the restore to have data. In every phase except Test, the first ReadyState
' that is not Ok is returned at once; when all steps pass, the phase returns the base class
' result. WindowsApplicationException passes through unchanged, while any other exception is
' wrapped with the phase's number, logged with Trace.TraceError and rethrown.
Imports ExcelApp = Microsoft.Office.Interop.Excel
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports System.Data.OleDb
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Under TRACE, each override closes its trace with FinTrace before every Return and Throw, so each
''' exit path ends the trace it opened; keep that pairing when adding a new exit.
''' </summary>
Friend Class AU4x4110
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Sous-type et variables propres "

    ''' <summary>
    ''' Enumération des numéros d'erreur de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is set on the wrapping exception in the catch block of the phase it names;
        ''' the values run consecutively from PreInit to TestComplete.
        ''' </summary>
        AU4x4110_PreInit_Error = 2004864
        AU4x4110_Init_Error = 2004865
        AU4x4110_InitComplete_Error = 2004866
        AU4x4110_PreTest_Error = 2004867
        AU4x4110_Test_Error = 2004868
        AU4x4110_TestComplete_Error = 2004869
    End Enum

    ''' <summary>Sauvegarde des paramètres utilisateur</summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Built with the parameterless constructor on each read, so every instance reports the
            ' same value.
            Dim gui As New System.Guid()

            Return gui
        End Get
    End Property

    ''' <summary>
    ''' Propriété redéfinie pour cast vers la bonne interface
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' Shadows hides the base member, so code in this class sees the Excel component's
            ' Paths type, with SourceFilePath, PersonalFolder, TemplateFolder and the indexer
            ' taking Resources; CType throws InvalidCastException if the base field holds an
            ' object of another type.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            ' Writes straight into the base field, so the base class and this typed view always
            ' share one object.
            MyBase.pioPaths = Value
        End Set
    End Property

#Region " Methodes "

    ''' <summary>
    ''' Réalise les tâches de pré-initialisation de l'unité d'activité.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

#If TRACE Then
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
#End If
        Try
            'Contrôle du document
            Dim quiReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
#End If
                Return quiReadyState
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Kept for TestComplete, which passes it to RestoreParamUser with the same source
            ' path.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch Excep As WindowsApplicationException
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
#End If
            ' Rethrown as is, so an exception that already carries an error number keeps it.
            Throw

        Catch Excep As Exception
            ' Any other failure is wrapped so that callers only ever receive
            ' WindowsApplicationException from this phase.
            Dim NewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Excep)
            NewExcep.ErrorNumber = enuExceptionNumber.AU4x4110_PreInit_Error
            Trace.TraceError("Error : " & NewExcep.ToString())
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
#End If
            Throw NewExcep

        End Try
#If TRACE Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
#End If
        ' Reached only when every step above succeeded without throwing.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Réalise les tâches finales de l'unité d'activité.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

#If TRACE Then
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
#End If
        Dim oFichier As FileInfos
        Dim oDossierInfos As FolderInfos
        Dim wb As ExcelApp.Workbook = Nothing
        Try
            ' Builds a one-file copy job: the file named by the File_SourceName_1 resource goes
            ' from the source folder to the working folder under the name in
            ' File_DestinationName_1.
            oDossierInfos = New FolderInfos
            oDossierInfos.SourceFolder = Me.Paths.SourceFilePath
            oDossierInfos.DestinationFolder = Me.Paths(Me.Resources)

            oFichier = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oDossierInfos.FileInfosList.Add(oFichier)

            ' The copy must finish before Open, because the workbook is opened from the
            ' destination folder, not from the source.
            FileSystem.FileCopy(oDossierInfos)

            ' Opens the copy by its full path, the same path PreTest later hands to GetWorkBook.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oDossierInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes ActiveWindow below, and ActiveWorkbook in InitComplete and Test,
            ' refer to this copy while focus stays on it.
            wb.Activate()

            'masquage des commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'maximisation de la fenetre excel
            If Not wb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The final tasks receive the source path and the exercise folder resolved under the
            ' personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, _
            Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch Excep As WindowsApplicationException
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
#End If
            Throw

        Catch Excep As Exception
            Dim NewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Excep)
            NewExcep.ErrorNumber = enuExceptionNumber.AU4x4110_Init_Error
            Trace.TraceError("Error : " & NewExcep.ToString())
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
#End If
            Throw NewExcep

        Finally
            ' Runs on both the success and the failure path, dropping the local references to the
            ' workbook and the copy job.
            wb = Nothing
            oFichier = Nothing
            oDossierInfos = Nothing
        End Try

#If TRACE Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
#End If
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Réalise les tâches de qui se déroule après l'initialisation de l'unité d'activité.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

#If TRACE Then
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
#End If
        Try
            'si un WB est ouvert quelquepart, effectuer un save aprés les modifications
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch Excep As WindowsApplicationException
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
#End If
            Throw

        Catch Excep As Exception
            Dim NewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Excep)
            NewExcep.ErrorNumber = enuExceptionNumber.AU4x4110_InitComplete_Error
            Trace.TraceError("Error : " & NewExcep.ToString())
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
#End If
            Throw NewExcep

        End Try

#If TRACE Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
#End If
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Réalise les tâches de pré-test de l'unité d'activité.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim wb As ExcelApp.Workbook = Nothing

#If TRACE Then
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
#End If
        Dim quiReadyState As ReadyState

        Try

            ' The checks run in a fixed order and the first one that is not Ok is returned, so a
            ' later check can rely on every earlier one having passed.
            quiReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            ' The application is brought forward before the edit mode check and the workbook
            ' checks.
            My.Component.ApplicationManager.Activate()

            quiReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            'recup de la référence d'objet du workbook de travail
            quiReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, wb, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            ' This check is given the working file name rather than the workbook reference.
            quiReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))


            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            'page active contrôle
            quiReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wb)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            'nombre de feuilles d'origine contrôle
            quiReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wb)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            'nom des feuilles contrôle
            quiReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wb, 0)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            ' One row holding 1 and "D5"; D5 is the cell that Test grades on the first sheet.
            Dim arrCells(,) As Object = {{1, "D5"}}

            quiReadyState = My.Component.PreTest.IsValidCell(Me.Resources, wb, arrCells)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            ' The same address D11 is checked twice, with 1 and then 2, and both checks must pass.
            quiReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wb, 1, "D11")
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If

            quiReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wb, 2, "D11")
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
                Return quiReadyState
            End If


        Catch Excep As WindowsApplicationException
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
            Throw

        Catch Excep As Exception
            Dim NewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Excep)
            NewExcep.ErrorNumber = enuExceptionNumber.AU4x4110_PreTest_Error
            Trace.TraceError("Error : " & NewExcep.ToString())
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
            Throw NewExcep

        Finally
            ' Clears the local reference whether the checks passed, failed or threw.
            wb = Nothing

        End Try

#If TRACE Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
#End If
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Réalise les tâches de test de l'unité d'activité.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim fichier As ExcelApp.Workbook = Nothing
        Dim wks As ExcelApp.Worksheet = Nothing
        Dim rngCell As ExcelApp.Range = Nothing

        Dim com As New Tools.Common

        ' A fresh Result is assigned before anything else, so the caller never gets a previous
        ' result back, even when grading throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Grading reads the active workbook, not one looked up by name, so it depends on the
        ' activity check done in PreTest.
        fichier = My.Component.ApplicationManager.Application.ActiveWorkbook
#If TRACE Then
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
#End If
        Try

            ' Sheets is 1-based in Excel, so this is the first sheet of the workbook.
            wks = fichier.Sheets(1)
            rngCell = wks.Range("D5")


            ' Text is the displayed text, so an empty cell gives score 0 with the Html_Response_A
            ' message.
            If rngCell.Text.ToString() = "" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
#End If
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' A typed constant gives score 0, and "#1" in the Html_Response_B message is replaced
            ' by the cell's value, for example 12 when the user typed 12.
            If rngCell.HasFormula.Equals(False) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", rngCell.Value().ToString())
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
#End If
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Formulas flagged by isErrorFormula are rejected before the formula text is compared.
            If com.isErrorFormula(rngCell, Me.Resources) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
#End If
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'nom de formule correct si chaine formule = 
            Dim strFormule As String
            ' Removing spaces lets "= B5 - C5" match the accepted form "=B5-C5".
            strFormule = Replace(rngCell.Formula.ToString(), " ", "")

            ' Nine spellings are accepted, each computing B5 minus C5; any other text, for example
            ' "=C5-B5" or "=B5+(-C5)", gives score 0 with the Html_Response_C message.
            If Not strFormule = "=B5-C5" And Not strFormule = "=+B5-C5" And _
            Not strFormule = "=-C5+B5" And Not strFormule = "=-(C5-B5)" And _
            Not strFormule = "=-(-B5+C5)" And Not strFormule = "=--B5+-C5" And _
            Not strFormule = "=--B5-+C5" And Not strFormule = "=+-C5--B5" And _
            Not strFormule = "=-+C5--B5" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
#End If
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is given only after the empty, constant, error and formula checks have all
            ' passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Excep As WindowsApplicationException
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
#End If
            Throw

        Catch Excep As Exception
            Dim NewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), Excep)
            NewExcep.ErrorNumber = enuExceptionNumber.AU4x4110_Test_Error
            Trace.TraceError("Error : " & NewExcep.ToString())
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
#End If
            Throw NewExcep

        Finally
            ' The local references, including the helper object, are cleared on every path, early
            ' returns included.
            fichier = Nothing
            wks = Nothing
            rngCell = Nothing
            com = Nothing

        End Try

#If TRACE Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
#End If
        ' Every graded outcome, pass or fail, returns Ok; only Result.Score and Result.Message
        ' tell them apart, and the base Test is never called.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Réalise les tâches d'après test de l'unité d'activité.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

#If TRACE Then
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
#End If

        Dim quiReadyState As ReadyState

        Try

            quiReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report None, all files in the working and template folders
                ' are closed before None is returned; if that close fails, its own state is
                ' returned instead.
                If quiReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim quiCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not quiCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
                        Return quiCloseReadyState
                    End If
                End If
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
                Return quiReadyState
            End If


            'controle mode edition
            quiReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
                Return quiReadyState
            End If

            ' The working file is closed with argument 1, and the call's return value is not
            ' checked.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            quiReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
                Return quiReadyState
            End If

            ' The settings saved in PreInit are put back only after the working file and the other
            ' files have been closed.
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'fermeture de tous les classeurs office ouverts dans Mes Documents
            quiReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Not quiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
                Return quiReadyState
            End If

        Catch Excep As WindowsApplicationException
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
            Throw

        Catch Excep As Exception
            Dim NewExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType.ToString(), Excep)
            NewExcep.ErrorNumber = enuExceptionNumber.AU4x4110_TestComplete_Error
            Trace.TraceError("Error : " & NewExcep.ToString())
#If TRACE Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
            Throw NewExcep
        End Try
#If TRACE Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
#End If
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
