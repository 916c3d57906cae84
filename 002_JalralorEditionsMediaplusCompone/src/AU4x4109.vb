' Sets up, checks and grades an Excel exercise in which the learner must save a prepared workbook.
' The host calls the phases below: PreInit checks that Excel is ready and records the user
' settings, and Init copies the source workbook into the destination folder and opens it.
' InitComplete saves it, makes an edit and records the file's write time in DateTimeDepart.
' PreTest then checks the workbook's state, Test grades whether it was saved again, and
' TestComplete closes the files and restores the settings. The shared fields mean PreInit must run
' before TestComplete, and InitComplete before Test.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports System.IO

Friend Class AU4x4109
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumérations"

    ''' <summary>
    ''' Each phase's catch block puts its own member into ErrorNumber on the
    ''' WindowsApplicationException it builds, so a logged error shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4109_PreInit_Error = 2004857
        AU4x4109_Init_Error = 2004858
        AU4x4109_InitComplete_Error = 2004859
        AU4x4109_PreTest_Error = 2004860
        AU4x4109_Test_Error = 2004861
        AU4x4109_TestComplete_Error = 2004862
        AU4x4109_GetWorkBook109_Error = 2004863
    End Enum

#End Region

#Region "Variables membres"

    ''' <summary>
    ''' Filled by PreInit from the source path and handed back in TestComplete to restore the user's
    ''' settings; it stays Nothing if PreInit returned early or threw.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Write time of the workbook file right after InitComplete saved it; Test awards marks only if
    ''' the file on disk is newer than this.
    ''' </summary>
    Private DateTimeDepart As DateTime
#End Region

#Region "Constructeurs"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As System.Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' Casts the base class's pioPaths to the Excel component's Paths type; the setter stores any
    ''' value given to it without a check.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Returns the validation state as it is, without calling the base PreInit, when the target
    ''' application is not usable; otherwise it runs the common tasks, saves the user parameters and
    ''' then defers to the base class.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        'Mise en place de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            'Vérification si l'application concernée par l'AU est démarrée
            Dim InitReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            InitReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (InitReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return InitReadyState
            End If
            ' On effectue quelques taches communes avant l'intialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Must follow the application check, because TestComplete later hands this same object
            ' to RestoreParamUser.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Exceptions already of the component's type pass up unchanged, so an inner failure
            ' keeps its own ErrorNumber; any other exception is wrapped below with this phase's
            ' number.
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_PreInit_Error
            Trace.TraceError("Error : " + err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit result is returned only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Dim oFilesInfos As FileInfos
        Dim oFoldersInfos As FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            ' One folder pair is built with a single file mapping, so FileCopy places exactly one
            ' workbook, under its destination name, into the folder given by Paths(Resources).
            oFoldersInfos = New FolderInfos()
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)
            oFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)
            ' copie les fichiers necessaires à l'AU en cours 
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)
            ' Opens the copy in the destination folder, not the source file, so the learner's
            ' edits never touch the original; Test later checks this same full path.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine( _
                           oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()
            ' Masque les indicateurs de commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            'maximisation de la fenetre
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' Receives the source path and the exercise folder under the personal folder, combined
            ' here into a full path.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_Init_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw err
        Finally
            ' Only the local references are dropped; the workbook stays open in Excel for the
            ' following phases.
            oWorkBook = Nothing
            oFilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim objSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' With no workbook open every step is skipped, and DateTimeDepart keeps the default
            ' DateTime value, so the timestamp check in Test cannot reject a saved file.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saving first gives the file a fresh write time; after that, writing a space into
                ' A3 changes the workbook in memory, so it counts as unsaved until the learner
                ' saves it.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
                ' Worksheets.Item is 1-based, so this is the first sheet of the active workbook.
                objSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
                objSheet.Range("A3").Select()
                My.Component.ApplicationManager.Application.ActiveCell.FormulaR1C1 = " "
                objSheet.Range("A2").Select()
                ' FileDateTime reads the file's last-write time from disk; the in-memory change
                ' above does not affect it, so this value is the time of the Save made just
                ' before.
                DateTimeDepart = FileDateTime(My.Component.ApplicationManager.Application.ActiveWorkbook.FullName)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw err
        Finally
            objSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim PreTestReadyState As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' On effectue quelques taches communes avant l'intialisation
            PreTestReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            'Activation de l'application
            My.Component.ApplicationManager.Activate()
            'verification du mode edition
            PreTestReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            ' On verifie si l'objet Workbook de l'AU en cours est existant
            PreTestReadyState = GetWorkBook109(Resources, oWorkBook, Resources.GetStringValue("File_DestinationName_1"))
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            'Vérifie si le classeur connexe est caché
            PreTestReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            'Vérifie si le classeur connexe est actif
            PreTestReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            ' Vérifie si le nombre de feuilles par rapport au nombre
            ' de feuilles dans le fichier de configuration
            PreTestReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            ' Vérifie si le nom de la feuille a été changé
            PreTestReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            PreTestReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D11")
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
            PreTestReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")
            If Not (PreTestReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return PreTestReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_PreTest_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw err
        Finally
            ' Only the local reference is cleared; the workbook itself stays open.
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim DerniereSauve As Date
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' A new Result is assigned before anything else, so the caller gets an object even when an
        ' exception is thrown below.
        result = New Result()
        ' This is read outside the Try: with no active workbook the reference is Nothing, and the
        ' first property access below throws and is wrapped with the Test error number.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' A workbook with unsaved changes, such as the A3 edit made in InitComplete if not
            ' saved since, scores 0.
            If oWorkBook.Saved = False Then
                'Message du fichier Html à afficher
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The active workbook must be the copy in the destination folder; the paths are
            ' compared in lower case, so a difference in letter case alone does not fail the
            ' check.
            If oWorkBook.FullName.ToLower() <> Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))).ToLower() Then
                'Message du fichier Html à afficher
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Example: if InitComplete recorded time T and the file still has write time T, the
            ' test below is true and the score is 0; a save one second later makes it greater than
            ' T and the code goes on to score 100.
            DerniereSauve = FileDateTime(oWorkBook.FullName)
            If (DerniereSauve <= DateTimeDepart) Then
                'Message du fichier Html à afficher
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' All three failing checks give the same Html_Response_A message, so the learner is
            ' not told which condition failed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_Test_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw err
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' On effectue quelques taches communes avant le testcomplete
            Dim TestCompleteReadyState As ReadyState
            ' A non-Ok state here ends the phase early, and the cleanup below it is skipped.
            TestCompleteReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (TestCompleteReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only a Failed state closes the files in the Jalralor folders before returning.
                ' Any other non-Ok state returns with the files left open.
                If TestCompleteReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeAllFilesInJalralorFoldersReadyState As ReadyState
                    closeAllFilesInJalralorFoldersReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not (closeAllFilesInJalralorFoldersReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeAllFilesInJalralorFoldersReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return TestCompleteReadyState
            End If
            ' The edit-mode check from PreTest runs again here, since closing workbooks while
            ' Excel is in edit mode would fail.
            TestCompleteReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not (TestCompleteReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return TestCompleteReadyState
            End If
            'ferme le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'ferme les autres classeurs
            TestCompleteReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not (TestCompleteReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return TestCompleteReadyState
            End If
            'Restauration des param utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ' ferme tous les fichiers ouverts dans les répertoires Jalralor
            TestCompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not (TestCompleteReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return TestCompleteReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Searches the open workbooks for one whose Name is exactly sWorkBookName and returns it
    ''' through the ByRef oWorkBook. If none is found, it returns ShowDialogAndStartAgain with a
    ''' warning message box, so the host shows the dialog and starts the phase again.
    ''' </summary>
    Public Function GetWorkBook109(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByRef oWorkBook As Microsoft.Office.Interop.Excel.Workbook, ByVal sWorkBookName As String) As ReadyState
        Dim oCurrentMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetWorkBook109")
        Try
            ' On verifie si l'objet Workbook de l'AU en cours est existant
            With My.Component.ApplicationManager.Application
                ' The ByRef parameter itself is the loop variable, so on a match the caller
                ' receives the matching workbook directly.
                For Each oWorkBook In .Workbooks
                    If oWorkBook.Name = sWorkBookName Then
                        ' Leaving the loop by GoTo keeps oWorkBook on the match; if the loop ran
                        ' to the end, the line below would have reset it.
                        GoTo Lwbcv
                    End If
                    ' Each non-matching workbook is cleared, so after a full pass with no match
                    ' oWorkBook is Nothing; with no workbooks open at all, it keeps the value
                    ' passed in, which is Nothing from PreTest.
                    oWorkBook = Nothing
                Next
Lwbcv:
                If oWorkBook Is Nothing Then
                    With oCurrentMessageBoxContent
                        .Message = resources.GetStringValue("General_Message_C")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = Windows.Forms.MessageBoxButtons.OK
                        .Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook109", "ShowDialogAndStartAgain")
                    ' The message box content travels inside the ReadyState, and the host shows
                    ' it; this method displays nothing itself.
                    Return New ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oCurrentMessageBoxContent)
                End If
            End With
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook109")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au classeur de travail de l'AU en cours" & Me.GetType().ToString(), ex)
            err.ErrorNumber = enuExceptionNumber.AU4x4109_GetWorkBook109_Error
            Trace.TraceError("Error : " & err.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook109")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "GetWorkBook109", "Ok")
        Return New ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


#End Region

End Class
