' Runs one Excel checkbox-quiz exercise through the plugin's fixed lifecycle. PreInit checks Excel
' and keeps the user's settings. Init copies the exercise file into the working folder and opens
' it, and InitComplete saves it. PreTest runs a chain of checks, and Test grades the three
' checkboxes on the first worksheet. TestComplete closes the exercise files and restores the
' settings that PreInit kept, so PreInit must run before TestComplete. Each step rethrows
' WindowsApplicationException unchanged, wraps any other exception in one carrying that step's
' error number, and brackets its work with DebutTrace and FinTrace.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Overrides the base manager's lifecycle steps; when a step's own work succeeds it returns the
''' base class result, except Test, which returns its own OK state.
''' </summary>
Friend Class AU4x4821
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Attributes"

    ''' <summary>
    ''' Written only in PreInit by SaveParamUser and read only in TestComplete, where it is passed
    ''' to RestoreParamUser to put back the user's Excel settings.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region


#Region "Enum"
    ''' <summary>
    ''' One consecutive number per lifecycle step, set on the wrapping exception, so a logged number
    ''' points to the phase that failed: 2005764 means Test.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4821_PreInit_Error = 2005760
        AU4x4821_Init_Error = 2005761
        AU4x4821_InitComplete_Error = 2005762
        AU4x4821_PreTest_Error = 2005763
        AU4x4821_Test_Error = 2005764
        AU4x4821_TestComplete_Error = 2005765
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Attribues Guid 
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim pioGuid As System.Guid
            Return pioGuid
        End Get
    End Property

#End Region

#Region "Friend Functions"


#End Region


#Region "Process"


    ''' <summary>
    ''' Shadows hides the base member of the same name instead of overriding it, so code holding a
    ''' base-class reference does not reach this property. Its value is used two ways: through
    ''' SourceFilePath, PersonalFolder and TemplateFolder, and indexed with Me.Resources, which
    ''' gives the working folder that Init, PreTest and TestComplete all share.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "preinit, init, initcomplete"


    ''' <summary>
    ''' Tâches de pré-initialisation utile au programme en cours par la suite
    ''' Fermer protocale, sauvegarder les param utilisateur, vérifier que l'application est OK
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace before leaving: the early return, both catch
        ' branches and the normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim pioReadyState As AssignedUnit.ReadyState

            'Check if the Excel Opening is OK
            pioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-OK state from the application check is returned at once, so CommonTasks and
            ' SaveParamUser never run and pioUserParameters is not written.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                'C'est pas bon, on sort
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            Else
                'Common tasks
                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

                'Save the user parameters
                Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

            End If

        Catch woExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already carries its own error number, so it is rethrown with Throw, which keeps the
            ' stack trace; only other exception types are wrapped below.
            Throw
        Catch oExcept As Exception
            ' The original exception becomes the inner exception, and the PreInit error number is
            ' set and logged before the wrapper is thrown.
            Dim oWindowsFormApplicationException As _
                 New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                     & Me.GetType.ToString, oExcept)
            oWindowsFormApplicationException.ErrorNumber = enuExceptionNumber.AU4x4821_PreInit_Error
            Trace.TraceError("Error : " & oWindowsFormApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsFormApplicationException
        End Try

        ' Reached only when the application check returned OK and both follow-up tasks ran without
        ' throwing.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Return the result of the initialisation
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Initialisation des documents nécessaires au calcul du pourcentage
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim pioFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        ' Starts as Nothing so the Finally block can clear it even when the copy fails before Open
        ' is reached.
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'constitution du training
            'path des fichiers source et destination
            pioFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The destination is the working folder from Paths indexed by Resources, which is the
            ' same folder that PreTest and TestComplete later search for the working copy.
            pioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Création du fileinfo
            pioFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Ajout du FileInfos
            pioFolderInfos.FileInfosList.Add(pioFileInfos)


            'copie des fichiers
            'Copie physique du fichier Stagiaire
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

            ' Opens the copy that FileCopy just placed in the destination folder, not the source.
            ' The path is the destination folder joined with File_DestinationName_1, and
            ' GetFullPath resolves any relative parts: folder D and name N give the full path of
            ' D\N.
            pioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                     System.IO.Path.GetFullPath(System.IO.Path.Combine(pioFolderInfos.DestinationFolder, _
                                                          Me.Resources.GetStringValue("File_DestinationName_1"))))


            'Activation du fichier
            pioWorkBook.Activate()

            'Hide the comment
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Maximize the windows
            If Not pioWorkBook Is Nothing Then
                ' ActiveWindow here is the window of the workbook activated above, so maximizing
                ' it enlarges the exercise file.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Final Tasks
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, _
                                         System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, _
                                                                                           Me.Resources.JalralorExerciseFolder)))


        Catch woExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oExcept As Exception
            Dim oWindowsFormApplicationException As _
                 New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     & Me.GetType.ToString, oExcept)
            oWindowsFormApplicationException.ErrorNumber = enuExceptionNumber.AU4x4821_Init_Error
            Trace.TraceError("Error : " & oWindowsFormApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsFormApplicationException

        Finally
            ' Only the local references to COM objects are dropped, on success and on error alike;
            ' the workbook is not closed and stays open in Excel.
            pioWorkBook = Nothing
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try

        ' Reached only when copying, opening and the final tasks all completed without throwing.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'On retourne la valeur initiale de l'init
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'save workbook
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count guard avoids calling ActiveWorkbook when no workbook is open.
                ' Otherwise the active workbook is saved, which after Init is the working copy it
                ' activated.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch woExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch oExcept As Exception
            Dim oWindowsFormApplicationException As _
                 New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                     & Me.GetType.ToString, oExcept)
            oWindowsFormApplicationException.ErrorNumber = enuExceptionNumber.AU4x4821_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsFormApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsFormApplicationException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function


#End Region

#Region "Test Suite"

    ''' <summary>
    ''' PreTests spécifiques à l'unité d'affectation
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim pioReadyState As AssignedUnit.ReadyState
        Dim pioWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order, and the first non-OK state is returned unchanged with
        ' the rest skipped. pioWorkbook is handed to GetWorkBook and then used by the later
        ' workbook checks, so GetWorkBook must keep its place ahead of them.
        Try

            'Common task
            pioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Fails before Excel is activated, so the remaining checks and the activation are
            ' skipped.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Activate Excel Windows
            My.Component.ApplicationManager.Activate()

            'Is in Edit Mode
            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Runs after Activate, so the edit-mode check sees the Excel window that was just
            ' brought forward.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Does the workbook exist ?
            pioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, pioWorkbook, _
                                                             System.IO.Path.GetFullPath( _
                                                                System.IO.Path.Combine( _
                                                                    Me.Paths(Me.Resources), _
                                                                        Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' The path checked is built the same way as in Init's Open call, so it names the
            ' working copy in the working folder.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Are the working files hide ?                
            pioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Is the workbook active ?
            pioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, pioWorkbook)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Is sheet number in the file OK ?
            pioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, pioWorkbook)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Is sheet name OK ?
            ' 0 = index de la première feuille Excel
            pioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, pioWorkbook, 0)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            'Test if the 3 CheckBox exist on the WorkBook
            pioReadyState = My.Component.PreTest.IsCheckBoxOK(Me.Resources, pioWorkbook, 1, 3)
            ' Last check in the chain; when it passes, control falls through to the base PreTest
            ' result.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch woExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oExcept As Exception
            Dim oWindowsFormApplicationException As _
                 New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                     & Me.GetType.ToString, oExcept)
            oWindowsFormApplicationException.ErrorNumber = enuExceptionNumber.AU4x4821_PreTest_Error
            Trace.TraceError("Error : " & oWindowsFormApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsFormApplicationException

        Finally
            ' Clears only the local reference; the workbook found by GetWorkBook stays open for
            ' Test.
            pioWorkbook = Nothing
        End Try

        ' Reached only when every check in the chain returned OK.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'On retourne la valeur initiale de l'init
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Validation des réponses (cases à cocher)
    ''' Rappel l'attitude à avoir pour que le test soit considéré 
    ''' comme valider.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The COM object locals start as Nothing so Finally can clear them on any exit, including
        ' a failure partway through.
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioSheetExcel1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim pioFormatControlExcel1 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim pioFormatControlExcel2 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim pioFormatControlExcel3 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing

        ' Each receives a checkbox's ControlFormat.Value and is compared with XlOnOff.xlOn and
        ' xlOff. A value that is neither can never match the one winning pattern, so it is graded
        ' as response B.
        Dim piCheckBox1 As Integer
        Dim piCheckbox2 As Integer
        Dim piCheckbox3 As Integer

        'Prépare la valeur de retour
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'Récupere le classeur 
        pioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' The result object and the active workbook are taken before tracing starts and outside
        ' the Try.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'get the first worksheet : questionnaire 1
            pioSheetExcel1 = pioWorkBook.Worksheets(1)

            'Récupère la case à cocher Réponse Haut
            pioFormatControlExcel1 = pioSheetExcel1.Shapes.Item(Me.Resources.GetStringValue("QCMCheckBox") & "1").ControlFormat
            ' Shapes are looked up by the QCMCheckBox resource prefix followed by 1, 2 or 3; an
            ' unknown name throws inside the Try and is wrapped with the Test error number.
            piCheckBox1 = pioFormatControlExcel1.Value

            'Récupère la case à cocher Réponse Bas
            pioFormatControlExcel2 = pioSheetExcel1.Shapes.Item(Me.Resources.GetStringValue("QCMCheckBox") & "2").ControlFormat
            piCheckbox2 = pioFormatControlExcel2.Value

            'Récupère la case à cocher Réponse Milieu
            pioFormatControlExcel3 = pioSheetExcel1.Shapes.Item(Me.Resources.GetStringValue("QCMCheckBox") & "3").ControlFormat
            piCheckbox3 = pioFormatControlExcel3.Value

            'If no checkbox is checked then...
            If piCheckBox1 = Microsoft.Office.Interop.Excel.XlOnOff.xlOff And
               piCheckbox2 = Microsoft.Office.Interop.Excel.XlOnOff.xlOff And
               piCheckbox3 = Microsoft.Office.Interop.Excel.XlOnOff.xlOff Then

                'the answer is an A : wrong
                result.Score = 0
                ' All three boxes off gives response A with score 0.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                ' Early returns pass the response key as a third trace argument, and the Finally
                ' block still runs before the method leaves.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            ElseIf Not (piCheckBox1 = Microsoft.Office.Interop.Excel.XlOnOff.xlOn And _
                    piCheckbox2 = Microsoft.Office.Interop.Excel.XlOnOff.xlOn And _
                    piCheckbox3 = Microsoft.Office.Interop.Excel.XlOnOff.xlOff) Then
                'the answer is an B : wrong
                result.Score = 0
                ' Every pattern other than all-off and the winning one lands here. For example,
                ' box 1 on with 2 and 3 off is not all-off, so it skips A, and it fails the
                ' on/on/off test, so it gives B; all three on also gives B.
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
            Else
                ' Only box 1 on, box 2 on and box 3 off reaches this branch, which falls through
                ' past Finally to the closing trace.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch woExcept As WindowsApplicationException

            ' The wrapped exception is rethrown as is; result has already been replaced with a
            ' fresh Result but holds no score.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch oExcept As Exception
            Dim oWindowsFormApplicationException As _
                 New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                     & Me.GetType.ToString, oExcept)
            oWindowsFormApplicationException.ErrorNumber = enuExceptionNumber.AU4x4821_Test_Error
            Trace.TraceError("Error : " & oWindowsFormApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsFormApplicationException

        Finally
            ' Runs on every exit, including the early returns in the A and B branches.
            pioWorkBook = Nothing
            pioSheetExcel1 = Nothing
            pioFormatControlExcel1 = Nothing
            pioFormatControlExcel2 = Nothing
            pioFormatControlExcel3 = Nothing
        End Try

        ' Only the correct answer reaches this point, so the trace records Ok; the method returns
        ' its own OK state, not the base Test result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function


    ''' <summary>
    ''' Tâches à faire pour fermer proprement l'unité d'affectation
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim pioReadyState As AssignedUnit.ReadyState

            ' The common tasks decide whether the exercise can be closed at all.
            pioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then

                ' A None state still closes every file in the exercise folders before returning.
                ' If that closing fails, its state is returned instead of None, and any other
                ' non-OK state returns without closing anything.
                If pioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim pioCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If pioCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'Is in Edit Mode
            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Files are closed only when Excel is not in edit mode, the same check PreTest makes.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'Close working file 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'close other files
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreParamUser, so the user's settings are not
            ' restored on this path.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'restore the user parameters
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'close all files created with the exercise                        
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Runs after the settings are restored, with the same arguments as the close in the
            ' None branch above.
            If pioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If


        Catch woExcept As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oExcept As Exception
            Dim oWindowsFormApplicationException As _
                 New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                     & Me.GetType.ToString, oExcept)
            oWindowsFormApplicationException.ErrorNumber = enuExceptionNumber.AU4x4821_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsFormApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsFormApplicationException
        End Try

        ' Reached only when every close step and the settings restore completed with OK states and
        ' no exception.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Rappel la méthode parent
        Return MyBase.TestComplete
    End Function

#End Region


End Class
