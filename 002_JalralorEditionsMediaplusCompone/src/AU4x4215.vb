' Implements one graded Excel exercise as a chain of lifecycle overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the host application and stores the
' user's settings in pioUserParameters, and TestComplete later passes them to RestoreParamUser.
' Init copies the exercise workbook into the working folder and opens it. InitComplete then marks
' the first sheet with a JALRALOR custom property, which sheetsCorrect later looks for. PreTest
' confirms the copied workbook is open, visible and active, and Test then scores it 0 or 100 from
' the sheet count, names and order. Each override wraps its work in DebutTrace/FinTrace, rethrows
' WindowsApplicationException unchanged and wraps any other exception with a number from
' enuExceptionNumber.
Imports System.Diagnostics.Trace
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports XlInterop = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base

Friend Class AU4x4215
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Attributes"

    ''' <summary>
    ''' Holds the settings captured by SaveParamUser in PreInit. TestComplete passes them back to
    ''' RestoreParamUser, so PreInit must have completed for the restore to receive anything but
    ''' Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths to Component.Paths so this class can use SourceFilePath,
    ''' PersonalFolder, TemplateFolder and the Item indexer keyed by Resources. The setter stores
    ''' the value back into the same inherited field.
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

#Region "Constructor and Destructor"


#End Region

#Region "Initialize Process"

    ''' <summary>
    ''' Définition des objets et informations de l'appel
    ''' </summary>
    ''' <returns>Etat de préparation du pré-test</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The Try covers the application check, the common tasks and the capture of user settings
        ' into pioUserParameters, in that order. A failure at any step leaves MyBase.PreInit
        ' uncalled.
        Try
            ' Vérifications basiques
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from IsValidApplication ends PreInit at once. The common tasks and
            ' the parameter capture are skipped, and the base PreInit is not called.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return oReadyState
            End If

            ' Tache commune
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde des paramètres
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException raised lower down is rethrown as is, so its own
            ' ErrorNumber reaches the caller unchanged.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped so the caller always receives a
            ' WindowsApplicationException, tagged with this method's enum number and traced before
            ' it is thrown.
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_PreInit_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw oExcept
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check passed. The base class then gives the final ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Préparation du document
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' These locals are cleared in Finally whether Init succeeds or throws.
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oWorkBook As XlInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The single FileInfos entry maps the resource name File_SourceName_1 in the source
            ' folder to File_DestinationName_1 in the destination folder, and FileCopy works from
            ' that list.
            oFolderInfos = New FolderInfos    'Définition du dossier de travail
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination is Paths indexed by Resources, the same expression PreTest uses to
            ' build the workbook path. This lets GetWorkBook find the file that Init opened.
            oFolderInfos.DestinationFolder = Paths(Me.Resources)
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            'Copie du fichier de l'installation dans le dossier de travail 
            FileSystem.FileCopy(oFolderInfos)
            ' Opens the copy in the working folder, not the installed source, so the learner edits
            ' and saves only the copy. GetFullPath turns the combined folder and name into an
            ' absolute path.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))), , , , , , , , , , , , , , )
            oWorkBook.Activate()
            ' Shows both comment text and indicators in the Excel session for this exercise.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlInterop.XlCommentDisplayMode.xlCommentAndIndicator
            If Not oWorkBook Is Nothing Then
                ' Maximizes the active window, which after Activate is the window of the workbook
                ' just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlInterop.XlWindowState.xlMaximized
            End If

            ' The working folder handed to FinalTasks is PersonalFolder combined with the exercise
            ' folder name from Resources.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))



        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_Init_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oExcept
        Finally
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only if the copy, the open and the final tasks all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Finalisation de la phase d'initialisation de l'item
    ''' </summary>
    ''' <returns>Readysate</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Released in Finally once the marker has been written.
        Dim oSheet As XlInterop.Worksheet = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Ajout d'une propriété personnalisée sur la première feuille
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Only the first sheet of the active workbook gets the marker. Because a custom
                ' property stays with its worksheet when the sheet is renamed or moved,
                ' sheetsCorrect can later tell which sheet this was.
                oSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
                ' The property name JALRALOR is the exact string that sheetsCorrect compares
                ' against, so both places must change together.
                oSheet.CustomProperties.Add("JALRALOR", "")
                ' Saving stores the marker in the working copy, so a reopened file still carries
                ' it at test time.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_InitComplete_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oExcept
        Finally
            oSheet = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Test process"
    ''' <summary>
    ''' Préparation du pré-test
    ''' </summary>
    ''' <returns>Readystate</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each check below returns its ready state as soon as it is not Ok, so later checks run
        ' only when earlier ones passed.
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As XlInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Vérifications basiques
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Stops before activating the application when the common checks fail.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            ' Activates the Excel application before the edit-mode and workbook checks run.
            My.Component.ApplicationManager.Activate()

            ' Vérification : Mode "Normal" de visualisation d'excel
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' IsInEditMode must report Ok before the workbook is looked up. The comment above it
            ' describes this as Excel's Normal viewing mode.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            ' Récupération du classeur de travail
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The lookup path is built from Paths.Item(Resources) and File_DestinationName_1, the
            ' same folder and name Init used when opening the copy.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            ' Vérification : Le classeur ne doit pas être masqué
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' This visibility check is made by file name only, not through oWorkBook.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If

            ' Vérification : Le classeur sur lequel on effectue la vérification doit être actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            ' The active-workbook check is what lets Test use Application.ActiveWorkbook as the
            ' workbook to grade.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return oReadyState
            End If
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_PreTest_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw oExcept
        Finally
            ' Only the local reference is dropped here. The workbook stays open for Test.
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all five checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Fonction de test de l'application: Contrôle du résultat
    ''' </summary>
    ''' <returns>Readystate</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The workbook is read before the Try. If that read fails, the exception is not wrapped
        ' with the Test error number.
        Dim oWorkbook As XlInterop.Workbook
        ' The result is created first so that every return path below has set it.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Checks run from cheapest to most specific: count, then names and the marker, then order.
        ' The first failure sets score 0 and its message, then returns.
        Try
            'S'il n'y a pas 3 feuilles
            If oWorkbook.Sheets.Count <> 3 Then
                ' A learner's wrong answer still returns an Ok ready state. Only Score and Message
                ' carry the verdict.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si les noms des feuilles ne sont pas corrects
            If Not sheetsCorrect(oWorkbook) Then
                ' A wrong name and a missing JALRALOR marker on the first-named sheet both give
                ' the same response A as a wrong count.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si l'ordre des feuilles n'est pas correct
            If Not sheetsIndexCorrect(oWorkbook) Then
                ' Response B is kept for a workbook whose three sheets are right but in the wrong
                ' order.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the count, names, marker and order checks all passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_Test_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw oExcept
        Finally
            oWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test returns Ok directly and does not call a base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Finalisation de la phase de test de l'item
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Closes the exercise down and restores the user's settings. Each step must report Ok for
        ' the next one to run.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérifications basiques
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When the common checks fail, the files in both exercise folders are closed only if
            ' the state is None. Any other non-Ok state returns with the files left open, as the
            ' French comment explains.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' En cas d'erreur on quitte sans fermé le classeur (le template
                ' étant fortmater on peut invalider une unité simplement en l'enregistrant)
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On ferme tout les classeurs dans le dossier de personalfolder et templatefolder
                    ' ATTENTION A NE PAS FERMER LE DOSSIER CONTENANT LE FICHIER EN LECTURE SEULE qui est fermé par le template
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' A failed close takes priority: its state is returned in place of the one
                    ' from CommonTasks.
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return oCloseReadyState
                    End If
                End If
                ' Returns the CommonTasks state even after a successful close, so the caller still
                ' sees why TestComplete stopped.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If

            ' Vérification : Mode "Normal" de visualisation d'excel
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Repeats the PreTest edit-mode check, because closing workbooks is not attempted
            ' while IsInEditMode reports a non-Ok state.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If

            ' Le classeur sur lequel on effectuait le test ne doit plus exister	
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Ferme tout sauf la fenétre de scénario et template
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' User settings are restored only after the working file and other files are closed.
            ' If CloseOtherFiles fails, RestoreParamUser is skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If

            ' Restauration de la configuration PC
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Ferme tout les classeur du dossier d'exercices
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' This final close runs after the restore. A failure here still leaves the settings
            ' restored.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return oReadyState
            End If
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_TestComplete_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and the restore went through.
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Returns True only when every sheet's name, compared case-insensitively, is one of
    ''' Var_SheetName1..3, and the sheet named Var_SheetName1 carries the JALRALOR marker. Together
    ''' with the count of 3 checked in Test, and Excel's rule that sheet names are unique, the three
    ''' sheets are exactly the three expected names.
    ''' </summary>
    Private Function sheetsCorrect(ByVal oWorkbook As XlInterop.Workbook) As Boolean
        Dim oWorkSheet As XlInterop.Worksheet = Nothing
        Dim oCustomProperty As XlInterop.CustomProperty = Nothing
        Dim bCustomPropertyExist As Boolean = False
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "sheetsCorrect")
        Try
            ' The loop returns False on the first sheet whose name matches none of the three
            ' names. Example: sheets named Name1, Name2, Other fail on Other.
            For Each oWorkSheet In oWorkbook.Sheets

                ' Each side is lowered, so renaming a sheet with different letter case still
                ' passes this check.
                If oWorkSheet.Name.ToLower <> Me.Resources.GetStringValue("Var_SheetName1").ToLower And _
                   oWorkSheet.Name.ToLower <> Me.Resources.GetStringValue("Var_SheetName2").ToLower And _
                   oWorkSheet.Name.ToLower <> Me.Resources.GetStringValue("Var_SheetName3").ToLower Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "False")

                    Return False
                End If
            Next
            ' The sheet is looked up by its expected name. The marker check then shows that this
            ' is the same sheet that was first when InitComplete ran.
            oWorkSheet = oWorkbook.Sheets(Me.Resources.GetStringValue("Var_SheetName1"))
            For Each oCustomProperty In oWorkSheet.CustomProperties
                ' The property name comparison uses the default case-sensitive string equality.
                If oCustomProperty.Name = "JALRALOR" Then
                    bCustomPropertyExist = True
                    Exit For
                End If
            Next
            ' If no property on that sheet is named JALRALOR, the names are still judged wrong.
            If Not bCustomPropertyExist Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "False")

                Return False
            End If
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction sheetsCorrect de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_sheetsCorrect_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect")

            Throw oExcept
        Finally
            oWorkSheet = Nothing
            oCustomProperty = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsCorrect", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the Var_SheetName1 sheet lies strictly between the other two by
    ''' Index, in either direction. With three sheets this means it must be second.
    ''' </summary>
    Private Function sheetsIndexCorrect(ByVal oworkbook As XlInterop.Workbook) As Boolean
        Dim oWorkSheet1 As XlInterop.Worksheet = Nothing
        Dim oWorkSheet2 As XlInterop.Worksheet = Nothing
        Dim oWorkSheet3 As XlInterop.Worksheet = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "sheetsIndexCorrect")
        Try
            ' All three lookups assume sheetsCorrect already passed, which Test makes sure of
            ' before calling this.
            oWorkSheet1 = oworkbook.Sheets(Me.Resources.GetStringValue("Var_SheetName1"))
            oWorkSheet2 = oworkbook.Sheets(Me.Resources.GetStringValue("Var_SheetName2"))
            oWorkSheet3 = oworkbook.Sheets(Me.Resources.GetStringValue("Var_SheetName3"))

            ' In VB, And binds tighter than Or, so the test reads (2 < 1 < 3) Or (3 < 1 < 2) on
            ' the sheet indices. Example: indices Name2 = 1, Name1 = 2, Name3 = 3 pass. Name1 = 1,
            ' Name2 = 2, Name3 = 3 fail, giving response B.
            If Not (oWorkSheet1.Index > oWorkSheet2.Index And oWorkSheet1.Index < oWorkSheet3.Index _
            Or oWorkSheet1.Index > oWorkSheet3.Index And oWorkSheet1.Index < oWorkSheet2.Index) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect", "False")

                Return False
            End If
        Catch oEx As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect")

            Throw
        Catch oEx As Exception
            Dim oExcept As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction sheetsIndexCorrect de la classe : " & Me.GetType.ToString, oEx)
            oExcept.ErrorNumber = AU4x4215.enuExceptionNumber.AU4x4215_sheetsIndexCorrect_Error
            TraceError("Error : " & oExcept.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect")

            Throw oExcept
        Finally
            oWorkSheet1 = Nothing
            oWorkSheet2 = Nothing
            oWorkSheet3 = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "sheetsIndexCorrect", "True")

        Return True
    End Function

    ''' <summary>
    ''' Liste des exceptions gérées
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        ''' <summary>
        ''' One consecutive number per method, set as ErrorNumber on the wrapping exception. This
        ''' lets a logged error be traced back to the method that raised it.
        ''' </summary>
        AU4x4215_PreInit_Error = 2005078
        AU4x4215_Init_Error = 2005079
        AU4x4215_InitComplete_Error = 2005080
        AU4x4215_PreTest_Error = 2005081
        AU4x4215_Test_Error = 2005082
        AU4x4215_TestComplete_Error = 2005083
        AU4x4215_sheetsCorrect_Error = 2005084
        AU4x4215_sheetsIndexCorrect_Error = 2005085
    End Enum

End Class
