' Runs one Excel exercise through the host's lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks Excel and saves the user's settings into
' pioUserParameters, which TestComplete passes back to RestoreParamUser, so PreInit must run
' before TestComplete. Init copies the exercise workbook into the working folder and opens it
' there. PreTest and Test then check that copy, and TestComplete closes the files. Inside each
' phase's Try, an exception that is not already a WindowsApplicationException is wrapped in one
' that carries that phase's error number, and each exit from the Try calls FinTrace to match the
' earlier DebutTrace.
Option Strict On
Option Explicit On
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports xls = Microsoft.Office.Interop.Excel
Imports System.IO
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

'''<summary>
''' Excel 
'''</summary>
Friend Class AU4x4207
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    '----------------------------------------------------------------------------------------------------
    ' INIT
    '----------------------------------------------------------------------------------------------------

    '*** Numeros d'Exceptions spécifiques ***
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own consecutive number, from 2005022 to 2005027. The catch block of
        ''' that phase sets it as ErrorNumber, so a caller can tell which phase failed.
        ''' </summary>
        AU4x4207_PreInit_Error = 2005022
        AU4x4207_Init_Error = 2005023
        AU4x4207_InitComplete_Error = 2005024
        AU4x4207_PreTest_Error = 2005025
        AU4x4207_Test_Error = 2005026
        AU4x4207_TestComplete_Error = 2005027
    End Enum


    ''' <summary>
    ''' Set by PreInit and read only by TestComplete. If PreInit returns early or throws before the
    ''' assignment, the field stays Nothing when it reaches RestoreParamUser.
    ''' </summary>
    Dim pioUserParameters As Tools.UserParameters 'Stockage des paramètres utilisateur avant l'execution 

    '----------------------------------------------------------------------------------------------------
    ' PROPRIETES
    '----------------------------------------------------------------------------------------------------

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            ' Narrows the base field pioPaths to Component.Paths. CType throws
            ' InvalidCastException if that field holds an object of an unrelated type. Calls
            ' written as Paths(Me.Resources) go through this getter first and then apply the
            ' argument to the returned object.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '----------------------------------------------------------------------------------------------------
    ' METHODES
    '----------------------------------------------------------------------------------------------------

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each DebutTrace below is paired with a FinTrace on every return and rethrow inside the
        ' Try, so the trace stays balanced.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '---------------------------------------------------------------------------
            ' Vérification de la version d'Excel retourne le message d'erreur codé
            '---------------------------------------------------------------------------

            Dim mRetour As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Stops at the first failed application check and returns its coded state unchanged.
            ' Common tasks and saving the user's settings are skipped, so pioUserParameters is not
            ' set.
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return mRetour

            End If

            '--------------------------------------------------------------------------------
            ' Tâches communes de pré-initialisation
            '--------------------------------------------------------------------------------

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            '------------------------------------------------------------------------------------------
            ' Assignation des parametres relatifs au profil utilisateur
            '------------------------------------------------------------------------------------------

            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException

            ' An exception that is already a WindowsApplicationException is rethrown as is, which
            ' keeps the ErrorNumber it already carries.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with the original as its inner exception and logged
            ' before it is thrown.
            Dim oExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcep.ErrorNumber = enuExceptionNumber.AU4x4207_PreInit_Error
            Trace.TraceError("Error : " & oExcep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oExcep

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base implementation supplies the final state only after this unit's own checks have
        ' passed.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfo As FileInfos
        Dim FolderInfo As FolderInfos
        Dim oExcel As xls.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Copie des fichier(s) vers le dossier Jalralor
            FolderInfo = New FolderInfos
            ' Builds a copy job for one file pair: the source name is copied from SourceFilePath
            ' into the folder given by Paths(Me.Resources), under the destination name. Both names
            ' come from resource keys.
            FolderInfo.SourceFolder = Paths.SourceFilePath
            FolderInfo.DestinationFolder = Paths(Me.Resources)
            fileInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfo.FileInfosList.Add(fileInfo)
            FileSystem.FileCopy(FolderInfo)

            ' Opens the copy in the destination folder, not the source file. PreTest later
            ' rebuilds the same combined path to find this workbook.
            oExcel = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(FolderInfo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            oExcel.Activate()

            ' le window state ne sert semble t il à rien....
            ApplicationManager.Application.DisplayCommentIndicator = xls.XlCommentDisplayMode.xlNoIndicator
            ' Comment indicators are turned off for the whole application. The window is maximized
            ' only when a workbook reference was obtained.
            If oExcel IsNot Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = xls.XlWindowState.xlMaximized

            ' Tâches finales propres à l'unité
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim oExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcep.ErrorNumber = enuExceptionNumber.AU4x4207_Init_Error
            Trace.TraceError("Error : " & oExcep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oExcep

        Finally
            ' Runs on both success and failure. Clearing these locals only drops the references;
            ' the opened workbook stays open in Excel.
            oExcel = Nothing

            fileInfo = Nothing

            FolderInfo = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'si un classeur est ouvert 
            If (ApplicationManager.Application.Workbooks.Count > 0) Then
                ' The Count guard means at least one workbook is open. This saves whichever
                ' workbook is active, which is the one activated in Init unless another one has
                ' been activated since.
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim oExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcep.ErrorNumber = enuExceptionNumber.AU4x4207_InitComplete_Error
            Trace.TraceError("Error : " & oExcep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oExcep

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim mRetour As ReadyState
        Dim doc As xls.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Every check in this chain returns a ReadyState. The first state that is not Ok is
            ' returned at once, and the checks after it are skipped.
            mRetour = My.Component.PreTest.CommonTasks(Me.Resources)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' Excel is brought forward before the edit-mode check and the workbook checks that
            ' follow.
            ApplicationManager.Activate()

            mRetour = My.Component.PreTest.IsInEditMode(Me.Resources)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' The path is built the same way as in Init, so it names the copied workbook. doc
            ' starts as Nothing and is passed to the checks that follow.
            mRetour = My.Component.PreTest.GetWorkBook(Me.Resources, doc, Path.GetFullPath(Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' This check gets only the workbook's file name, not the doc reference.
            mRetour = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            mRetour = My.Component.PreTest.IsWorkBookActive(Me.Resources, doc)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            mRetour = My.Component.PreTest.IsSheetNumberOK(Me.Resources, doc)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' Checks the sheet names, passing index 0.
            mRetour = My.Component.PreTest.IsSheetsNameOK(Me.Resources, doc, 0)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' On teste l'intitulé à A5
            Dim plage(,) As Object = {{1, "A5"}}

            ' plage holds one row: sheet 1 and the address A5. That is where Test later expects
            ' the merged title cell.
            mRetour = My.Component.PreTest.IsValidCell(Me.Resources, doc, plage)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' Vérification du commentaire
            mRetour = My.Component.PreTest.IsCommentOK(Me.Resources, doc, 1, "E12")
            ' The first comment check, on sheet 1 at E12; any failure returns at once.
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' A second comment check on sheet 1, at L11.
            mRetour = My.Component.PreTest.IsCommentOK(Me.Resources, doc, 1, "L11")
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            ' The next three checks all look at D11, on sheets 2, 3 and 4 in turn.
            mRetour = My.Component.PreTest.IsCommentOK(Me.Resources, doc, 2, "D11")
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            mRetour = My.Component.PreTest.IsCommentOK(Me.Resources, doc, 3, "D11")
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

            mRetour = My.Component.PreTest.IsCommentOK(Me.Resources, doc, 4, "D11")
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return mRetour

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim oExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExcep.ErrorNumber = enuExceptionNumber.AU4x4207_PreTest_Error
            Trace.TraceError("Error : " & oExcep.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oExcep

        Finally

            ' Clears the workbook reference on every path out of the Try; the workbook stays open.
            doc = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the active workbook by setting result.Score and result.Message. A failing grade still
    ''' returns Ok: the outcome is carried in result, not in the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Dim oExcel As xls.Workbook = Nothing
        Dim oSheet As xls.Worksheet = Nothing
        Dim oA5 As xls.Range = Nothing
        Dim oA510 As xls.Range = Nothing
        result = New Result

        ' This runs before DebutTrace and outside the Try. An exception here is neither wrapped
        ' with AU4x4207_Test_Error nor traced.
        oExcel = ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Sheets is indexed from 1, so this is the first sheet in tab order.
            oSheet = DirectCast(oExcel.Sheets(1), xls.Worksheet)
            oA5 = oSheet.Range("A5")

            ' On verifie que la cellule est bien fusionnée
            If Convert.ToBoolean(oA5.MergeCells) = False Then
                ' A5 is not merged, so the score is 0 and the message comes from Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' on verfi que la plage A5:A10 est bien fusionnée en A5:A10
            oA510 = oA5.MergeArea
            ' MergeArea.Address gives absolute A1 notation by default. If A4:A10 is merged, A5
            ' passes the merge check, but its area "$A$4:$A$10" fails here. A merge of A5:A12
            ' gives "$A$5:$A$12" and fails too. Only A5 through A10 exactly passes.
            If oA510.Address <> "$A$5:$A$10" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' On vérifie que la cellule A5 contient bien l'intitulé du TP
            If oA5.Value IsNot Nothing Then
                ' The cell value is compared as text with the resource string. With no Option
                ' Compare line, VB's default binary comparison applies, so case and extra spaces
                ' count as a mismatch.
                If oA5.Value.ToString <> Me.Resources.GetStringValue("Var_CellA5Value") Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                ' An empty A5 gets the same response as wrong text: Html_Response_A.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The score is 100 only when the merge, the merge area and the text all pass, in that
            ' order.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim sMsg As String = "Une erreur est survenue durant la phase dd test de la classe : " & Me.GetType.ToString
            Dim eExcept As New WindowsApplicationException(sMsg, ex)
            eExcept.ErrorNumber = enuExceptionNumber.AU4x4207_Test_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw eExcept

        Finally
            ' Runs after the early returns above as well, and only releases references.
            oExcel = Nothing
            oSheet = Nothing
            oA5 = Nothing
            oA510 = Nothing

        End Try

        ' The "Ok" trace is reached only on the full-marks path; the other outcomes return earlier
        ' with their own trace label.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Début
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Bloc Commun
            Dim mRetour As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common tasks do not return Ok, the unit returns early. If the state is
            ' None, the files in the working and template folders are closed first. If that close
            ' fails, its state is returned instead of the original.
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If mRetour.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim mRetourClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If mRetourClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return mRetourClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return mRetour
            End If

            ' Reuses PreTest's edit-mode check and returns before any workbook is closed.
            mRetour = My.Component.PreTest.IsInEditMode(Me.Resources)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return mRetour
            End If

            ' Fermeture du classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Fermeture de tous les classeurs restant
            mRetour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The remaining workbooks are closed before the user's settings are restored below.
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return mRetour
            End If

            ' Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, pioUserParameters)

            ' The folder-wide close runs after the settings are restored; those settings are the
            ' values PreInit saved in pioUserParameters.
            mRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If mRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return mRetour
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim sMsg As String = "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString
            Dim eExcept As New WindowsApplicationException(sMsg, ex)
            eExcept.ErrorNumber = enuExceptionNumber.AU4x4207_TestComplete_Error
            Trace.TraceError("Error : " & eExcept.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw eExcept

        End Try

        ' Fin
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' As in the other phases, the base result is returned only when every step above returned
        ' Ok.
        Return MyBase.TestComplete

    End Function

End Class
