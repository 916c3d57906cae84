' Runs one Excel exercise through its assessment phases. PreInit checks the application and saves
' the user's parameters. Init copies a source workbook into the working folder and opens it.
' PreTest checks the workbook's state. Test scores the window zoom against an expected value.
' TestComplete closes the files and restores the saved parameters. Every phase traces its entry
' and exit, passes WindowsApplicationException through unchanged, and wraps any other exception
' with that phase's error number. TestComplete needs the parameters captured by PreInit on the
' same instance.
Imports XL = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports System.IO

Imports Mplus = Jalralor.Editions.Mediaplus
Imports MplusI = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports MplusB = Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus

Friend Class AU4x4201
    Inherits MplusB.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Error numbers run consecutively, one per phase. Each is assigned only in that phase's
    ''' catch-all branch, so a wrapped error tells which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4201_PreInit_Error = 2004966
        AU4x4201_Init_Error = 2004967
        AU4x4201_InitComplete_Error = 2004968
        AU4x4201_PreTest_Error = 2004969
        AU4x4201_Test_Error = 2004970
        AU4x4201_TestComplete_Error = 2004971
    End Enum

    ''' <summary>
    ''' Set only in PreInit, after the application check passes, and read back in TestComplete. If
    ''' PreInit returned early or threw before saving, it stays Nothing when RestoreParamUser
    ''' receives it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Overloads hides the base property and exposes the shared pioPaths field as the Excel
    ''' component's Paths type. CType raises InvalidCastException if pioPaths holds an object of an
    ''' unrelated type. The setter writes the same field the base class holds.
    ''' </summary>
    Protected Overloads Property Paths() As Mplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Mplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Mplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The base PreInit runs only when every local step succeeds; a non-Ok application check is
    ''' returned as is.
    ''' </summary>
    Public Overrides Function PreInit() As MplusB.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim loReadyState As MplusB.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here skips CommonTasks and the parameter save, so nothing is changed for
            ' an invalid application.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            ' Runs with the application process name before the user parameters are captured on
            ' the next lines.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ''Sauvegarde des paramètres utilisateurs modifiés par l'unité
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack and the error number already set by the helper
            ' that raised it.
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so the detail survives under
            ' this phase's error number.
            Dim loEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4201_PreInit_Error
            Trace.TraceError("Error : " + loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after the parameters were saved.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies one file and opens the copy, so the user always works on a fresh copy in
    ''' Paths(Resources), never on the source in SourceFilePath.
    ''' </summary>
    Public Overrides Function Init() As MplusB.AssignedUnit.ReadyState
        Dim oFileinfos As MplusB.Component.FileInfos
        Dim oFoldersInfos As MplusB.Component.FolderInfos
        Dim oWorkBook As XL.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Mise en place de la procédure
        Try
            'copie des fichiers
            oFoldersInfos = New MplusB.Component.FolderInfos()
            ' The copy goes from the source folder to the folder returned by Paths(Resources).
            ' PreTest and TestComplete look in that same folder.
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)
            ' One source/destination pair, both names taken from resources. The destination name
            ' is reused below to open the file and in PreTest to find it.
            oFileinfos = New MplusB.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileinfos)
            ' The copy must finish before Workbooks.Open on the next line, which opens the
            ' destination path.
            MplusB.Component.FileSystem.FileCopy(oFoldersInfos)
            'ouverture des fichiers
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation makes this workbook the one behind ActiveWindow, which the next lines,
            ' InitComplete and Test all use.
            oWorkBook.Activate()

            ' Hides comment indicators for the whole Excel application. PreTest still checks that
            ' the comments exist in given cells.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XL.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkBook Is Nothing Then
                ' Maximises the window of the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' Receives the source path and the exercise folder resolved under the user's personal
            ' folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4201_Init_Error
            Trace.TraceError("Error : " + loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loEx
        Finally
            'libération de la mémoire
            oWorkBook = Nothing
            ' Clearing these locals releases only the references; the workbook stays open in Excel
            ' for the later phases.
            oFileinfos = Nothing
            oFoldersInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init's ready state is returned only when the copy, open and final tasks all
        ' succeeded.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Saves whatever workbook is active so the copied file on disk reflects the state Init left it
    ''' in.
    ''' </summary>
    Public Overrides Function InitComplete() As MplusB.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Execute les tâches de fin de mise en place de la procédure
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The count check keeps ActiveWorkbook from being touched when Excel has no
                ' workbook open.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Reuses the Init message text; only the error number tells this phase apart.
            Dim loEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4201_InitComplete_Error
            Trace.TraceError("Error : " + loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok ready state. Later checks depend
    ''' on earlier ones: the workbook must be found before its sheets and comments are inspected.
    ''' </summary>
    Public Overrides Function PreTest() As MplusB.AssignedUnit.ReadyState
        Dim loReadyState As MplusB.AssignedUnit.ReadyState
        Dim o4x4201Workbook As XL.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Common prerequisites come first; failing them skips even activating Excel.
            loReadyState = My.Component.PreTest.CommonTasks(Resources)
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'si on est sur excel
            My.Component.ApplicationManager.Activate()

            'Controle que le l'utilisateur est en mode creation de document
            loReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Checked after Activate, so the edit-mode check sees the application that was just
            ' brought forward.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Verifie que le fichier excel 4.4.201 est toujours ouvert
            loReadyState = My.Component.PreTest.GetWorkBook(Resources, o4x4201Workbook, _
                Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' o4x4201Workbook starts as Nothing and goes to GetWorkBook along with the full path
            ' of the copied file. Every check below uses it only after this step returns Ok.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            ''Verifie si le classeur est masqué
            loReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Looks the workbook up by its destination file name, not by the object obtained
            ' above.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            ' Requiring the copied workbook to be active lets Test read ActiveWorkbook and
            ' ActiveWindow without finding it again.
            loReadyState = My.Component.PreTest.IsWorkBookActive(Resources, o4x4201Workbook)
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            ' The sheet count is checked before the names and the per-sheet comments below, which
            ' address sheets by index.
            loReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, o4x4201Workbook)
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Vérifie que les noms des feuilles sont corrects
            loReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, o4x4201Workbook, 0)
            ' Receives 0 as its third argument.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            'Vérifie si les commentaires sont présents dans le feuilles
            loReadyState = My.Component.PreTest.IsCommentOK(Resources, o4x4201Workbook, 1, "E13")
            ' Comments are expected at E13 and L11 on sheet 1, and at D11 on each of sheets 2, 3
            ' and 4. The first missing one ends PreTest.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.IsCommentOK(Resources, o4x4201Workbook, 1, "L11")
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.IsCommentOK(Resources, o4x4201Workbook, 2, "D11")
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.IsCommentOK(Resources, o4x4201Workbook, 3, "D11")
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.IsCommentOK(Resources, o4x4201Workbook, 4, "D11")
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            ' Normal view and the window caption are checked last, after the workbook content is
            ' confirmed.
            loReadyState = My.Component.PreTest.IsNormalView(Resources)
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

            loReadyState = My.Component.PreTest.IsCaptionWindowCorrect(Resources)
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return loReadyState
            End If

        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim loEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4201_PreTest_Error
            Trace.TraceError("Error : " + loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loEx
        Finally
            ' Only the local reference is cleared; the workbook itself stays open.
            o4x4201Workbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Every check returned Ok, so the base PreTest's state is returned.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Always replaces the caller's result with a new object. The score is all or nothing: 100 when
    ''' the zoom matches, 0 otherwise.
    ''' </summary>
    Public Overrides Function Test(ByRef result As MplusI.AssignedUnit.Result) As MplusB.AssignedUnit.ReadyState
        Dim o4x4201Workbook As XL.Workbook = Nothing
        result = New MplusI.AssignedUnit.Result
        o4x4201Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Test que le zoom de l'affichage correspond à la valeur attendue pour ce document
            If My.Component.ApplicationManager.Application.ActiveWindow.Zoom.ToString <> Resources.GetStringValue("Var_ZoomValue") Then
                ' A wrong zoom is a graded outcome, not an error: the ready state is still Ok, and
                ' only the score and message change.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Returns early with the trace tagged by the response key, so the Ok path's trace
                ' at the end is skipped.
                Return New MplusB.AssignedUnit.ReadyState(MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4201_Test_Error
            Trace.TraceError("Error : " + loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loEx
        Finally
            o4x4201Workbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' A new Ok state is returned here instead of the base Test's result.
        Return New MplusB.AssignedUnit.ReadyState(MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise and restores the environment. The working file is closed first, then the
    ''' other files. The user parameters are restored next, and a final check confirms that nothing
    ''' in the working or template folders is still open.
    ''' </summary>
    Public Overrides Function TestComplete() As MplusB.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Controle des prérequis de testcomplete
            Dim loReadyState As MplusB.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common check reports None, an attempt is made to close all files in the
                ' working and template folders. A failure of that attempt is returned in place of
                ' the original state.
                If loReadyState.ReadyState = MplusB.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim loCloseReadyState As MplusB.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If loCloseReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok common state, including None after a successful close, ends
                ' TestComplete before the parameters are restored.
                Return loReadyState
            End If

            'Controle que l'utilisateur est en mode creation de document
            loReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check is shared with PreTest; no file is closed while it fails.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Controle que tous les classeurs excels sont fermés
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Runs after the working file is closed, so only files other than the exercise copy
            ' can block here.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            'restaure les parametres utilisateurs si besoin
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Controle que tous les fichiers du dossier Jalralor et Template sont fermés
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after the parameters are restored, as the last gate before the base
            ' TestComplete.
            If loReadyState.ReadyState <> MplusB.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If
        Catch loEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x4201_TestComplete_Error
            Trace.TraceError("Error : " + loEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step and check returned Ok.
        Return MyBase.TestComplete
    End Function

End Class
