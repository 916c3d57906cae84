' Runs one Excel exercise through the plugin's lifecycle phases. PreInit checks the host
' application and saves the user's parameters. Init copies the exercise workbook into a working
' folder and opens it, and InitComplete saves it. PreTest runs a chain of readiness checks, Test
' scores the text in cell A13 of the first sheet, and TestComplete closes the exercise files and
' restores the saved parameters. Each phase returns a ReadyState, and a non-Ok state ends the
' phase early; pioUserParameters carries the saved settings from PreInit to TestComplete.
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Textes
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Each lifecycle override returns the base Manager's method of the same name once its own work
''' succeeds, so on success the base class decides the phase result. Existing
''' WindowsApplicationExceptions pass through unchanged, and any other exception is wrapped with
''' this class's error number.
''' </summary>
Friend Class AU4x4106
    Inherits Base.V1.AssignedUnit.Manager

#Region "Declaration des enumerations"

    ''' <summary>
    ''' Error numbers put on the wrapping WindowsApplicationException, one per method, so a logged
    ''' error can be traced to the phase that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4106_PreInit_Error = 2004837
        AU4x4106_Init_Error = 2004838
        AU4x4106_InitComplete_Error = 2004839
        AU4x4106_PreTest_Error = 2004840
        AU4x4106_Test_Error = 2004841
        AU4x4106_TestComplete_Error = 2004842
        AU4x4106_CheckA13Content_Error = 2004843
        AU4x4106_isCellsOK_Error = 2005831
    End Enum

#End Region

#Region "Variables privées"


    '<RND> Décaler ici les déclarations de variables de formation de l'exercice si besoin

    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés privées"

#Region "Propriétés privées en lecture seule"

    '<RND> Modifier ici le nom de la propriété en cas de non-utilisation de pioPaths
    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Reads the inherited pioPaths field as Component.Paths; CType throws
            ' InvalidCastException if that field holds an incompatible type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)

            pioPaths = Value

        End Set
    End Property
#End Region
#End Region

#Region "Fonctions privées"
    '01
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below, including early returns and both catch blocks, calls FinTrace
        ' exactly once, so each DebutTrace has a matching end entry in the trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            '<RND> Adapter ici la vérification à Word / Powerpoint / Access / Outlook / FrontPage
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' On a non-Ok state the method returns before CommonTasks and SaveParamUser run, so
            ' pioUserParameters keeps its previous value and the base PreInit is not called.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Common preparation for the host process named in the resources; it runs only after
            ' the application check has passed.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '<RND> Reprendre ici la sauvegarde + les vérifications des paramètres de l'utilisateur pour Word / Powerpoint / Access / Outlook / FrontPage
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows with the original stack, so an exception that is already
            ' wrapped is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number and written to the trace
            ' as an error before it is thrown to the caller.
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_PreInit_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ErrorManagement
        End Try

        '<RND> Reprendre ici les commandes propres à l'exercice...
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when validation, common tasks and the parameter save
        ' have all succeeded.
        Return MyBase.PreInit()

    End Function

    '02
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '<RND> Adapter ici la copie sur le répertoire de travail des fichiers de formation de l'exercice si besoin 
        Dim xxFilesInfos As Base.Component.FileInfos
        Dim xxFoldersInfos As Base.Component.FolderInfos
        Dim oWorkbook As Workbook = Nothing
        Try

            xxFoldersInfos = New Base.Component.FolderInfos
            xxFoldersInfos.SourceFolder = Paths.SourceFilePath 'répertoire de base
            ' Paths(Resources) gives the working folder. PreTest and TestComplete call it again
            ' with the same Resources, which must give the same folder for the copied workbook to
            ' be found there.
            xxFoldersInfos.DestinationFolder = Paths(Resources) 'dossier de travail cours+date

            ' One source/destination pair taken from resource keys. File_DestinationName_1 is
            ' reused for the open at the next step and in PreTest, so renaming that key affects
            ' every phase.
            xxFilesInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            xxFoldersInfos.FileInfosList.Add(xxFilesInfos)

            ' The copy must finish before the open below, because the workbook is opened from the
            ' destination folder, not the source.
            Base.Component.FileSystem.FileCopy(xxFoldersInfos)


            '<RND> Reprendre ici l'ouverture du fichier en question pour Word / Powerpoint / Access / Outlook / FrontPage
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(xxFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes this the ActiveWorkbook, which InitComplete saves and Test reads,
            ' since neither of them looks the workbook up by path.
            oWorkbook.Activate()
            ' Comment indicators are hidden through the Application object, so the setting applies
            ' to the whole Excel session, not only to this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator
            If Not oWorkbook Is Nothing Then
                ' Maximizes the window of the workbook that was just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Final setup step, given the source path and the exercise folder under the user's
            ' personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
            '<RND> Reprendre ici les commandes propres à l'exercice...

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_Init_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ErrorManagement
        Finally
            ' Clears the local references on every exit path; the workbook itself stays open in
            ' Excel for the user.
            oWorkbook = Nothing
            xxFilesInfos = Nothing
            xxFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    '03
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        '<RND> Reprendre ici la sauvegarde du fichier d'exercice pour Word / Powerpoint / Access / Outlook / FrontPage
        Try
            ' Saves only when at least one workbook is open, to avoid calling Save with no active
            ' workbook; whichever workbook is active at that moment is the one saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                CType(My.Component.ApplicationManager.Application.ActiveWorkbook, _Workbook).Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_InitComplete_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ErrorManagement
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    '04
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '<RND> Reprendre ici les commandes propres à l'exercice...
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing. It is passed to GetWorkBook, and every later check and IsCellsOK
        ' receive it as the exercise workbook.
        Dim oWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oCellsList(,) As Object

            '<RND> Reprendre ici les vérifications de pré-test propres à Word / Powerpoint / Access / Outlook / FrontPage
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings Excel to the foreground before the edit-mode check and the workbook checks
            ' that follow.
            My.Component.ApplicationManager.Activate()

            ' Excel refuses many automation calls while a cell is being edited, so this check
            ' comes before anything that touches the workbook.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Locates the exercise workbook by its full path in the working folder:
            ' Paths(Resources) combined with File_DestinationName_1.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' Requires the exercise workbook to be the active one, which Test relies on when it
            ' reads ActiveWorkbook.
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' VB array bounds are inclusive, so (0, 1) gives one row of two columns: sheet index 1
            ' and the address "A13". To check two cells you would size it (1, 1) and fill row 1
            ' the same way.
            oCellsList = New Object(0, 1) {}
            oCellsList(0, 0) = 1
            oCellsList(0, 1) = "A13"
            oReadyState = My.Component.PreTest.IsValidCell(Resources, oWorkbook, oCellsList)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "D11")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "D11")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            ' The exercise-specific check runs last, after all the generic checks, so it only sees
            ' a workbook that is already known to be valid and active.
            oReadyState = IsCellsOK(Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_PreTest_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ErrorManagement
        Finally
            ' Drops the local reference whether the checks passed, returned early or threw.
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()

    End Function
#Region "Functions"

    ''' <summary>
    ''' Returns True and leaves result untouched when A13 holds the expected text. Otherwise it sets
    ''' Score to 0 and a feedback message in the ByRef result, then returns False. Test gives 100
    ''' only on True.
    ''' </summary>
    Private Function CheckA13Content(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As Worksheet) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckA13Content")
        Dim oRange As Range = Nothing
        Try

            oRange = oSheet.Range("A13")
            ' An empty cell reads as Nothing. It is checked first so that ToString below is never
            ' called on Nothing, and it gets its own Html_Response_A message.
            If oRange.Value() Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA13Content", "Html_Response_A")
                Return False
            End If
            ' The cell text is lowercased, but the resource value is compared as stored, so
            ' Var_ValueA13 must be lower case to ever match. The check allows exactly one trailing
            ' space: with a value "total", the cells "Total" and "TOTAL " pass, but "total"
            ' followed by two spaces, or with a leading space, fails.
            If (Not oRange.Value().ToString().ToLower() = Resources.GetStringValue("Var_ValueA13")) And (Not oRange.Value().ToString().ToLower() = Resources.GetStringValue("Var_ValueA13") + " ") Then
                result.Score = 0
                ' The #1 placeholder in the message shows the user's original cell text, before
                ' lowercasing.
                result.Message = (Resources.GetStringValue("Html_Response_B")).Replace("#1", oRange.Value().ToString())
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckA13Content", "Html_Response_B")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckA13Content")
            Throw
        Catch ex As Exception
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckA13Content du point : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_CheckA13Content_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckA13Content")
            Throw ErrorManagement
        Finally
            ' Releases the range reference on every path.
            oRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CheckA13Content", "True")

        Return True
    End Function
#End Region

    '05
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '<RND> Reprendre ici l'intelligence pour les réponses
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Test works on whatever workbook is active, not on a path, and depends on PreTest having
        ' confirmed the exercise workbook is active.
        Dim oOffice As Microsoft.Office.Interop.Excel.Application = My.Component.ApplicationManager.Application

        Dim oWorkbook As Workbook = oOffice.ActiveWorkbook
        Dim oWorksheet As Worksheet = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Sheets is 1-based, so this is the first sheet, the same one IsCellsOK and the A13
            ' check in PreTest use.
            oWorksheet = oWorkbook.Sheets(1)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

            ' A wrong answer still returns an Ok state: the verdict travels in result (score 0
            ' plus message), while the ReadyState only reports that the test itself ran.
            If Not CheckA13Content(result, oWorksheet) Then
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 here, 0 from CheckA13Content.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_Test_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ErrorManagement
        Finally
            oWorkbook = Nothing
            oWorksheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    '06 
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Unlike the other phases, the None state is handled separately here rather than simply
        ' returned.
        Dim oReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '<RND> Reprendre ici les vérifications du test complet propres à Word / Powerpoint / Access / Outlook / FrontPage
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A None state means Excel was closed. The exercise files are no longer in use, so the
            ' Jalralor folders are cleared before returning. If that clearing fails, its own state
            ' is returned instead of None.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'L'application a été fermée, les fichiers propres à l'exercice ne sont donc plus en cours d'utilisation
                    Dim oreadystatePrecommon As AssignedUnit.ReadyState
                    oreadystatePrecommon = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oreadystatePrecommon.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oreadystatePrecommon
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Same edit-mode guard as in PreTest, because the close calls below need Excel out of
            ' cell-edit mode.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Closes working file 1, which is the file Init opened, before other files are closed.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Closes the remaining files; a non-Ok state returns before the user's parameters are
            ' restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restore User Parameters
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Runs after RestoreParamUser has applied the pioUserParameters saved in PreInit. Both
            ' steps are reached only on this Ok path, not on the None branch above.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ErrorManagement As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            ErrorManagement.ErrorNumber = enuExceptionNumber.AU4x4106_TestComplete_Error
            Trace.TraceError("Error : " + ErrorManagement.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ErrorManagement
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#Region "isCellsOK"
    ''' <summary>
    ''' Checks whether A13 on the first sheet shows a formula error. If it does, it returns
    ''' ShowDialogAndStartAgain with a warning message box. Otherwise it returns Ok.
    ''' </summary>
    Private Function IsCellsOK(ByVal oResources As Base.V1.ResourceManager, ByVal oWorkbook As Workbook) As Base.AssignedUnit.ReadyState
        ' Filled in only on the error branch, and sent to the caller inside the returned
        ' ReadyState.
        Dim MessageContent As New Base.V1.Forms.MessageBoxContent
        Dim oSheet As Worksheet = Nothing
        Dim oCell As Range = Nothing 'la cellule que l'on teste
        Dim oTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCellsOK")
        Try
            oSheet = CType(oWorkbook.Sheets(1), Worksheet)

            oCell = oSheet.Range("A13")
            ' The error test is done by Tools.Common.isErrorFormula, which also receives the
            ' resources.
            If oTools.isErrorFormula(oCell, oResources) Then
                With MessageContent
                    ' Text and title come from resource keys General_Message_D and
                    ' MessageBox_Title_Warning, with an OK button and a warning icon.
                    .Message = oResources.GetStringValue("General_Message_D") : .Title = oResources.GetStringValue("MessageBox_Title_Warning") : .Buttons = MessageBoxButtons.OK : .Icon = MessageBoxIcon.Warning '"Un élément devrait s'afficher, vérifiez les données saisies et la syntaxe de la formule. Validez la formule par le bouton 'Entrer' du clavier." 
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "ShowDialogAndStartAgain")
                ' ShowDialogAndStartAgain hands the message content to the caller with the state;
                ' PreTest returns this state unchanged.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageContent)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCellsOK du point : " + Me.GetType.ToString, ex)
            ' CInt converts the enum member explicitly for the integer ErrorNumber property.
            oWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x4106_isCellsOK_Error)
            Trace.TraceError("Error : " + oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK")
            Throw oWindowsApplicationException
        Finally
            oSheet = Nothing
            oCell = Nothing
            ' Clears the sheet, cell and helper references on every exit path.
            oTools = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsCellsOK", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Propriétés publiques en lecture seule"

    '<RND> Vérifier l'Assigned Unit Guid en cochant sur le résultat...
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#End Region

End Class
