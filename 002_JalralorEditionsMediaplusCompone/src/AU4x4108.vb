' Runs one Excel exercise through the plugin base's lifecycle. PreInit validates the host
' application and saves the user's parameters, Init copies the exercise workbook into the
' destination folder and opens it, and InitComplete selects A2 on the first sheet, runs a command
' bar control and saves. PreTest runs a chain of readiness checks on that workbook, Test grades
' the first sheet through CheckA2State, and TestComplete closes files and restores the saved
' parameters. pioUserParameters carries state from PreInit to TestComplete, while Paths and
' Resources supply every folder, file name and expected value.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools


Imports System.IO

''' <summary>
''' Each override calls its MyBase counterpart only after its own steps succeed. A non-Ok ReadyState
''' from any check returns early, so the base phase is skipped for that call.
''' </summary>
Friend Class AU4x4108
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration"
#Region "Enumerations"

    ''' <summary>
    ''' Holds one error number per lifecycle phase plus one for CheckA2State, running from 2004850
    ''' to 2004856. A number is written to ErrorNumber only when an exception that is not already a
    ''' WindowsApplicationException gets wrapped.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4108_PreInit_Error = 2004850
        AU4x4108_Init_Error = 2004851
        AU4x4108_InitComplete_Error = 2004852
        AU4x4108_PreTest_Error = 2004853
        AU4x4108_Test_Error = 2004854
        AU4x4108_TestComplete_Error = 2004855
        AU4x4108_CheckA2State_Error = 2004856
    End Enum
#End Region

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the base field pioPaths. The getter casts it to the Excel component's
    ''' Paths, so it throws InvalidCastException if pioPaths holds an unrelated type. The setter
    ''' writes the same field, so the base class sees the value too.
    ''' </summary>
    Protected Overloads Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"
#Region "Pre-Initialisation"
    ''' <summary>
    ''' Filled in PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned or threw before the save, and TestComplete then passes
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Pré - Initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        ' Validation runs first. If IsValidApplication is not Ok, its state is returned before
        ' CommonTasks and the parameter save, and MyBase.PreInit is not called.
        Try
            'Test de Réponse
            Dim pioReturn As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If pioReturn.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pioReturn
            End If
            'Traitements communs exécutés au niveau Pre-Initialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            'Test si endossement des paramétres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its number and is
            ' rethrown with Throw, which preserves its stack trace. Only the trace end marker is
            ' added. Every phase below follows this same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' numbered for this phase. It is logged through Trace.TraceError and the trace is
            ' closed before the throw.
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when validation was Ok and both common steps completed, so the phase result
        ' then comes from the base class.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim piofiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pioFolders As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Try
            ' Builds a single copy job. One FileInfos pairs the File_SourceName_1 and
            ' File_DestinationName_1 resources, with the source folder set to Paths.SourceFilePath
            ' and the destination to Paths.Item(Resources). FileCopy must finish before Open,
            ' which reads the copied file from that destination.
            pioFolders = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            pioFolders.SourceFolder = Paths.SourceFilePath
            pioFolders.DestinationFolder = Paths.Item(Resources)
            piofiles = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolders.FileInfosList.Add(piofiles)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolders)

            'Ouverture du fichier de l'exercice
            pioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(pioFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the workbook makes it Excel's ActiveWorkbook. InitComplete and Test rely
            ' on this, because they read ActiveWorkbook instead of keeping a reference from this
            ' method.
            pioWorkBook.Activate()

            'On masque les indicateurs de commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Affichage en mode fenêtre maximisée
            If Not pioWorkBook Is Nothing Then
                ' ActiveWindow is the newly activated workbook's window at this point, so only
                ' that window is maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Traitement commun de fin d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_Init_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw objException
        Finally
            'Libération des ressources 
            pioWorkBook = Nothing
            ' These are only local references. The workbook stays open in Excel after Finally
            ' clears them on every exit path.
            piofiles = Nothing
            pioFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Returned only after the copy, open and FinalTasks steps all succeeded. FinalTasks
        ' receives the source path and the exercise folder under Paths.PersonalFolder.
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Initialisation Du Coaching
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

#Region "Déclaration des variables"
        Dim piobjControl As Microsoft.Office.Core.CommandBarControl
        Dim piobjSheet1 As Microsoft.Office.Interop.Excel.Worksheet
        Dim piobjWorkbook As Microsoft.Office.Interop.Excel.Workbook
#End Region

        ' Depends on Init having left the exercise workbook active, since its first sheet is taken
        ' from ActiveWorkbook.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            'Recherche de la collection 
            piobjWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Instanciation de la feuille n°1 qui doit être active
            piobjSheet1 = CType(piobjWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Sélection de la cellule A2 de la feuille 1
            piobjSheet1.Range("A2").Select()

            ' Récupération du bouton ajout commentaire de cette cellule
            piobjControl = My.Component.ApplicationManager.Application.CommandBars.FindControl(, 1964)

            ' FindControl with ID 1964 returns Nothing when no such control exists. Execute would
            ' then raise a NullReferenceException, which the generic catch wraps with
            ' AU4x4108_InitComplete_Error. The control runs against the current selection, so A2
            ' must be selected before this call.
            piobjControl.Execute()

            'on re-sélectionne la cellule a2
            piobjSheet1.Range("A2").Select()


            'Sauvegarde
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saving writes to disk the state left by the executed control, so the copy on
                ' disk matches what the user starts from. The guard counts every open workbook,
                ' not just this one.
                piobjWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            ' The message text is the same as Init's, so only the error number identifies this
            ' phase.
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw objException
        Finally
            'Libération des ressources 
            piobjControl = Nothing
            piobjSheet1 = Nothing
            piobjWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Pre-Test"
    ''' <summary>
    ''' Pré - Test de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim piobjResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' Checks run in a fixed order and the first non-Ok ReadyState is returned at once. The
        ' order is common tasks, activating Excel, leaving edit mode, locating the workbook, and
        ' then the workbook and sheet checks. The edit-mode check comes before any workbook
        ' access.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'On effectue le traitement générique du Pré-Test
            piobjResponse = My.Component.PreTest.CommonTasks(Resources)
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If
            'Activation de l'application
            My.Component.ApplicationManager.Activate()
            'Vérifie que l'application Excel n'est pas en mode édition
            piobjResponse = My.Component.PreTest.IsInEditMode(Resources)
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If
            'Activation du Classeur
            piobjResponse = My.Component.PreTest.GetWorkBook(Resources, pioWorkBook, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

            ' This check identifies the workbook by its destination file name rather than by the
            ' workbook object.
            piobjResponse = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

            piobjResponse = My.Component.PreTest.IsWorkBookActive(Resources, pioWorkBook)
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

            piobjResponse = My.Component.PreTest.IsSheetNumberOK(Resources, pioWorkBook)
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

            ' The sheet names are checked with an argument of 0.
            piobjResponse = My.Component.PreTest.IsSheetsNameOK(Resources, pioWorkBook, 0)
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

            ' IsCommentOK is called twice, with 1 and then 2, for the same address D11. Both calls
            ' must be Ok before the phase passes.
            piobjResponse = My.Component.PreTest.IsCommentOK(Resources, pioWorkBook, 1, "D11")
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

            piobjResponse = My.Component.PreTest.IsCommentOK(Resources, pioWorkBook, 2, "D11")
            If piobjResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return piobjResponse
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw objException
        Finally
            ' Only the local reference is dropped. Nothing is kept for Test, which reads
            ' ActiveWorkbook again.
            pioWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
        As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Assigned only on the failure branch, where GoTo eval returns it.
        Dim piobjReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioHtmlMessage As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

#Region "Déclarations"
        'Déclaration de la variable contenant la référence à Excel
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioWorkSheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
#End Region

        ' A fresh Result replaces whatever the caller passed before any work starts, so the caller
        ' always receives a new object, even when an exception follows.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'Affectation du fichier ouvert à l'objet Workbook
        pioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            With My.Component.ApplicationManager.Application
                'Récupération de la feuille 1
                'Vérifie le resultat de l'exercice sheet 1'
                pioWorkSheet1 = CType(pioWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

                ' A failed check still yields an Ok ReadyState. CheckA2State has already written
                ' Score 0 and the Html_Response_A message into result, and GoTo eval skips the
                ' lines that award 100. The Finally block still runs as control leaves the Try.
                If Not CheckA2State(result, pioWorkSheet1) Then
                    piobjReadyState = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    GoTo eval
                End If
            End With

            ' Reached only when all five CheckA2State checks passed, since CheckA2State leaves
            ' result untouched on success.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_Test_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objException
        Finally
            'Libération des objets
            pioWorkBook = Nothing
            pioWorkSheet1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

' Target of the failure branch, which returns the Ok state built before the jump rather than the
' success path's own return.
eval:
        Return piobjReadyState

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Test Complete de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim pioResponse As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When CommonTasks is not Ok, only the None state triggers closing every file in the
            ' exercise and template folders. If that close fails, its state is returned instead.
            ' Any other non-Ok state is returned without closing anything.
            pioResponse = My.Component.TestComplete.CommonTasks(Resources)
            If pioResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If pioResponse.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pioResponseCloseFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    pioResponseCloseFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)

                    If pioResponseCloseFiles.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return pioResponseCloseFiles
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioResponse
            End If

            ' Uses the same edit-mode check as PreTest, so files are not closed while Excel is in
            ' edit mode.
            pioResponse = My.Component.PreTest.IsInEditMode(Resources)
            If pioResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioResponse
            End If

            ' The state returned by CloseWorkingFile is not inspected, so execution continues to
            ' CloseOtherFiles whatever it reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autres fichiers EXCEL
            pioResponse = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioResponse
            End If

            ' Restores the parameters saved in PreInit before the final close of the exercise
            ' files.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'On atteint la fin donc on ferme les fichiers EXCEL
            pioResponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A non-Ok close result is returned as is, and MyBase.TestComplete is skipped.
            If pioResponse.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioResponse
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw objException
        Finally
            ' Finally runs on every exit, including the early returns and rethrows. It unindents
            ' the trace and writes a FIN line alongside the TraceHelp end markers.
            System.Diagnostics.Trace.Unindent()
            System.Diagnostics.Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".TestComplete")
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#Region "Test"

    ''' <summary>
    ''' Checks cell A2 in a fixed order: a comment exists, its text equals Var_A2Comment, its style
    ''' name equals Var_A2Style, its displayed text equals Var_A2Value, and its fill color equals
    ''' Var_A2Color. The first mismatch sets Score to 0 and the message to Html_Response_A, then
    ''' returns False. When every check passes it returns True and leaves result unchanged.
    ''' </summary>
    Private Function CheckA2State(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, _
        ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) _
    As Boolean

        Dim pioCell As Microsoft.Office.Interop.Excel.Range = Nothing ' Cellule "A2"
        Dim pioStyle As Microsoft.Office.Interop.Excel.Style = Nothing
        Dim piointerior As Microsoft.Office.Interop.Excel.Interior = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CheckA2State")
        ' Comment is Nothing when the cell has no comment. That test comes first because
        ' Comment.Text would otherwise fail on Nothing, and the failure would be wrapped as
        ' AU4x4108_CheckA2State_Error.
        Try
            'Récupération de la cellule A2 
            pioCell = sheet.Range("A2")

            'Verifie si dans la cellule se trouve un commentaire
            If pioCell.Comment Is Nothing Then
                'S'il n'y a pas de commentaire dans cette cellule,on retourn False
                result.Score = 0
                ' Every failure writes the same message, so the user is not told which property of
                ' A2 was wrong.
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State", "Html_Response_A")
                Return False
            End If
            'Verifie que le Commentaire est Correcte
            If pioCell.Comment.Text() <> Resources.GetStringValue("Var_A2Comment") Then
                'S'il y a un commentaire dans cette cellule et Si ce commentaire 
                'est Incorrecte on retourn False
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State", "Html_Response_A")
                Return False
            End If

            'Vérifie le Style de texte de la cellule A2'
            pioStyle = pioCell.Style
            ' Style.Value is the style's name. Non-breaking spaces (Chr(160)) are turned into
            ' ordinary spaces before comparing. For example, a name written as Heading, Chr(160),
            ' 1 compares equal to a resource holding Heading 1.
            If pioStyle.Value.ToString.Replace(Chr(160), " "c) <> Resources.GetStringValue("Var_A2Style") Then
                'Pas le Bon Style donc on retourne False
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State", "Html_Response_A")
                Return False
            End If

            'Vérifie le texte de la cellule A2'
            If pioCell.Text.ToString <> Resources.GetStringValue("Var_A2Value") Then
                'Pas la bonne Value donc on retourne False
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State", "Html_Response_A")
                Return False
            End If

            'Vérifie la couleur de Fond de la cellule A2'
            piointerior = pioCell.Interior
            ' Interior.Color is compared through its ToString form, so Var_A2Color must hold the
            ' exact text that the color number produces. The displayed-text check just before it
            ' uses Range.Text, which follows the cell's number format rather than the raw value.
            If piointerior.Color.ToString <> Resources.GetStringValue("Var_A2Color") Then
                'Pas la bonne couleur de fond donc on retourne False
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State", "Html_Response_A")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue pendant la vérification de la cellule A2 " & Me.GetType().ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x4108_CheckA2State_Error
            Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State")
            Throw objException
        Finally
            ' Releases the local references to A2, its style and its interior on every exit path.
            pioCell = Nothing
            pioStyle = Nothing
            piointerior = Nothing
        End Try
        ' Reached only after all five checks passed, which leads Test to set the score to 100.
        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2State", "True")
        Return True
    End Function
#End Region
#End Region
        
End Class
