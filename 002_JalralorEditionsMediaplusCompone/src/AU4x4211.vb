' Grades a spreadsheet exercise across a fixed lifecycle: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the application and saves the user's settings into
' pioUserParameters, and TestComplete later restores them, so PreInit must run first for that
' restore to have data. Init copies the exercise workbook into the working folder and opens it in
' Excel. PreTest runs a chain of readiness checks on that copy. Test scores the formula in K5 of
' the first sheet as 0 or 100. Every phase rethrows a WindowsApplicationException unchanged, wraps
' any other exception with that phase's error number, and calls FinTrace before each return or
' throw inside its try block.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions

''' <summary>Class de management spécifique</summary>
Friend Class AU4x4211
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration"

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early on a failed application check or threw before
    ''' reaching the save.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region "Properties"

    ''' <summary>Identifiant de l'assigned unit</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Recupère la valeur de l'objet paths de la class component paths
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            ' Because this property uses Shadows, code typed as this class gets the richer
            ' Component.Paths members (SourceFilePath, PersonalFolder, TemplateFolder). Base-class
            ' code still sees its own Paths member. CType throws InvalidCastException if pioPaths
            ' holds an object that is not a Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes the same pioPaths storage the getter casts from, so a value set here is what
            ' every later phase reads.
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Known errors"

    ''' <summary>
    ''' Each phase has one consecutive number, from 2005049 for PreInit to 2005054 for TestComplete.
    ''' The number is set on the wrapping exception, so a logged error identifies the failing phase
    ''' even though InitComplete reuses the initialization message.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4211_PreInit_Error = 2005049
        AU4x4211_Init_Error = 2005050
        AU4x4211_InitComplete_Error = 2005051
        AU4x4211_PreTest_Error = 2005052
        AU4x4211_Test_Error = 2005053
        AU4x4211_TestComplete_Error = 2005054
    End Enum

#End Region

#Region "PreInit"

    ''' <summary>Tâche de pré-initialisation pour cet AU.</summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim osMethodName As String = "PreInit"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, osMethodName)

        Dim err As Base.AssignedUnit.ReadyState

        Try
            ' If the application check fails, its state goes straight back to the caller. The
            ' common tasks, the settings save and the base PreInit are then skipped.
            err = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (err.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)
                Return err
            End If

            ' On effectue les tâches de pré-initialisation
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegarde les informations utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch pioExc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)
            ' A bare Throw keeps the original stack and error number, so an exception already
            ' raised by a helper is not wrapped a second time.
            Throw

        Catch pioEx As Exception
            ' Any other failure is wrapped with the class name and the original as inner
            ' exception, traced as an error, and thrown.
            Dim pioWindowsApplicationExc As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsApplicationExc.ErrorNumber = enuExceptionNumber.AU4x4211_PreInit_Error
            Trace.TraceError("Error : " & pioWindowsApplicationExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)
            Throw pioWindowsApplicationExc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)

        ' Reached only when the application check passed and no exception occurred. The base class
        ' result becomes this phase's result.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>Tâche d'initialisation pour cet AU.</summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim osMethodName As String = "Init"
        Dim oItemToCopy As Base.Component.FileInfos
        Dim oFoldersInfos As Base.Component.FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, osMethodName)

        Try

            'comment: Instanciation objects
            oFoldersInfos = New Base.Component.FolderInfos
            ' The copy goes from Paths.SourceFilePath into the folder given by the default indexed
            ' Paths(Resources), the same expression PreTest and TestComplete use to find the
            ' working copy.
            oFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' One source/destination pair, both names read from resources, is queued and copied by
            ' FileCopy. The destination name is reused below, so the file opened is the fresh
            ' copy, not the source.
            oItemToCopy = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oItemToCopy)
            Base.Component.FileSystem.FileCopy(oFoldersInfos)

            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                                            Path.GetFullPath(Path.Combine(oFoldersInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes this workbook the one that ActiveWindow refers to just below, and
            ' the one InitComplete saves through ActiveWorkbook.
            oWorkBook.Activate()

            'comment: masque les commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkBook Is Nothing Then
                'comment: maximise la fenetre du work book
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Finishes setup with the source path and the exercise folder combined under the
            ' user's personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch pioExc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)
            Throw

        Catch pioEx As Exception
            Dim pioWindowsApplicationExc As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsApplicationExc.ErrorNumber = enuExceptionNumber.AU4x4211_Init_Error
            Trace.TraceError("Error : " & pioWindowsApplicationExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)
            Throw pioWindowsApplicationExc
        Finally
            'comment: libération des objects
            oWorkBook = Nothing
            ' Clearing the locals only drops this method's references; the workbook stays open in
            ' Excel for the learner to work in.
            oItemToCopy = Nothing
            oFoldersInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodName)
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>Tâche d'initialisation complete pour cet AU. Ajouter ici les traitements post-initialisation</summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim osMethodeName As String = "InitComplete"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, osMethodeName)

        Try
            ' With no workbook open, ActiveWorkbook could not be saved, so the save is skipped.
            ' Otherwise the active workbook, normally the copy activated in Init, is saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch pioExc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw

        Catch pioEx As Exception
            Dim pioWindowsApplicationExc As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsApplicationExc.ErrorNumber = enuExceptionNumber.AU4x4211_InitComplete_Error
            Trace.TraceError("Error : " & pioWindowsApplicationExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw pioWindowsApplicationExc
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"
    ''' <summary> Tache de pre Test </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim osMethodeName As String = "PreTest"
        Dim oRetourData As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, osMethodeName)

        Try
            ' Each check below returns its first non-Ok state at once, so later checks and the
            ' base PreTest run only when every earlier check returned Ok.
            oRetourData = My.Component.PreTest.CommonTasks(Me.Resources)
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            ' Excel is brought forward before the edit-mode check, so that check runs against the
            ' application the learner is using.
            My.Component.ApplicationManager.Activate()

            ' Vérifie si Excel est en mode Modification
            oRetourData = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            ' Vérifie si le document cible a le focus
            oRetourData = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, _
                                                        Path.GetFullPath(Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The lookup uses the same destination folder and file name as Init. Later checks
            ' receive oWorkBook, so they inspect whatever this lookup left there.
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: le fichier ne doit pas etre hide 
            oRetourData = My.Component.PreTest.IsWorkBookHide(Me.resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            ' The workbook must be the active one, because Test reads ActiveWorkbook rather than a
            ' workbook found by path.
            oRetourData = My.Component.PreTest.IsWorkBookActive(Me.resources, oWorkBook)
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier le nombre de worksheet du work book
            oRetourData = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier le nom du premier onglet
            oRetourData = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            ' The sheet-name check is given 0 while the comment checks below use 1 to 4; each
            ' index follows its own helper's convention and must not be aligned to the other.
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier qu'un commentaire est bien présent en cellule E12 de l'onglet 1
            oRetourData = My.Component.PreTest.IsCommentOK(Me.resources, oWorkBook, 1, "E12")
            ' Comments are required at E12 and L11 on sheet 1 and at D11 on sheets 2, 3 and 4; the
            ' first missing one stops PreTest with that state.
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier qu'un commentaire est bien présent en cellule L11 de l'onglet 1
            oRetourData = My.Component.PreTest.IsCommentOK(Me.resources, oWorkBook, 1, "L11")
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier qu'un commentaire est bien présent en cellule D11 de l'onglet 2
            oRetourData = My.Component.PreTest.IsCommentOK(Me.resources, oWorkBook, 2, "D11")
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier qu'un commentaire est bien présent en cellule D11 de l'onglet 3
            oRetourData = My.Component.PreTest.IsCommentOK(Me.resources, oWorkBook, 3, "D11")
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

            'comment: Vérifier qu'un commentaire est bien présent en cellule D11 de l'onglet 4
            oRetourData = My.Component.PreTest.IsCommentOK(Me.resources, oWorkBook, 4, "D11")
            If oRetourData.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return oRetourData
            End If

        Catch pioExc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw

        Catch pioEx As Exception
            Dim pioWindowsApplicationExc As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsApplicationExc.ErrorNumber = enuExceptionNumber.AU4x4211_PreTest_Error
            Trace.TraceError("Error : " & pioWindowsApplicationExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw pioWindowsApplicationExc

        Finally
            'commentaire: Destruction des objets
            oWorkBook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"
    ''' <param name="result">Objet qui sera envoyé vers le LMS par liaison plugin.</param>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
                                As Base.AssignedUnit.ReadyState
        Dim osMethodeName As String = "Test"
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim osFormule As String = ""


        ' A new Result is assigned to the ByRef argument before any other step, so the caller
        ' never sees a score from an earlier run.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Relies on PreTest having confirmed the exercise workbook is active; the graded workbook
        ' is whatever Excel reports as active at this moment.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, osMethodeName)

        Try

            ' Sheets(1) is the first sheet, since Excel collections start at 1.
            oWorksheet = oWorkBook.Sheets(1)
            oRange = oWorksheet.Range("K5")

            ' A constant or empty K5 scores 0 with the D message before its text is read.
            If oRange.HasFormula.Equals(False) Then
                'comment: pas de formule --> 0%
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName, "Html_Response_D")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The checks below compare the A1-style formula text, so they depend on exact
            ' spelling, including dollar signs.
            osFormule = oRange.Formula.ToString

            ' Order matters. "=J5*I12" matches here and gets A. "=J5*$I12" does not, because a
            ' dollar sign follows the asterisk, so it falls to the next test. The correct
            ' "=J5*$I$12" matches none of the three substring tests.
            If osFormule.IndexOf("*I12") > -1 Then
                'comment: "=J5*I12" --> 0%
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName, "Html_Response_A")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' "=J5*$I12" has the row left relative and gets the C message.
            If osFormule.IndexOf("*$I12") > -1 Then
                'comment: "=J5*$I12" --> 0%
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName, "Html_Response_C")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' "=J5*I$12" has the column left relative and gets the E message.
            If osFormule.IndexOf("*I$12") > -1 Then
                'comment: "=J5*I$12" --> 0%
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName, "Html_Response_E")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Case-sensitive exact match: anything else that passed the tests above, such as
            ' "=$J$5*$I$12" or a formula with spaces, gets the B message and 0.
            If Not osFormule = "=J5*$I$12" Then
                'comment: "=J5*$12", "=J5*12" --> 0%
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName, "Html_Response_B")

                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only the exact text "=J5*$I$12" in K5 reaches this full score.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch pioExc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw

        Catch pioEx As Exception
            Dim pioWindowsApplicationExc As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsApplicationExc.ErrorNumber = enuExceptionNumber.AU4x4211_Test_Error
            Trace.TraceError("Error : " & pioWindowsApplicationExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)

            Throw pioWindowsApplicationExc

        Finally
            'comment: libération des objects
            oWorkBook = Nothing
            oWorksheet = Nothing
            oRange = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName, "Ok")

        ' Every graded outcome, whether scored 0 or 100, returns Ok; the verdict is carried only
        ' by result.Score and result.Message.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>Tâches de terminaison pour cet assigned unit</summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim osMethodeName As String = "TestComplete"

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, osMethodeName)

        Try
            Dim err As Base.AssignedUnit.ReadyState

            ' When the common tasks are not Ok, their state is returned. A None state first
            ' triggers cleanup of the working and template folders, and a failure there is
            ' returned instead.
            err = My.Component.TestComplete.CommonTasks(Me.Resources)
            If err.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If err.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim err_Ancestor As Base.AssignedUnit.ReadyState

                    err_Ancestor = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.paths(Me.Resources), Me.paths.TemplateFolder(Me.resources), Me.Resources)
                    If err_Ancestor.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                        Return err_Ancestor
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return err
            End If

            ' Closing files is refused while Excel is in edit mode; the closing steps below run
            ' only once this check returns Ok.
            err = My.Component.PreTest.IsInEditMode(Me.Resources)
            If err.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return err
            End If

            ' Ferme le document Open
            My.Component.TestComplete.CloseWorkingFile(Me.resources, 1)

            ' commentaire: Ferme les autres documents ouverts
            err = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If err.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return err
            End If

            ' Restaure les informations utilisateur le cas échant
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            ' Nettoyage du repertoire TemplateFolder
            err = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.paths(Me.Resources), Me.paths.TemplateFolder(Me.resources), Me.Resources)
            ' Restoring user settings comes before this final folder cleanup; a cleanup failure
            ' returns its state instead of the base TestComplete result.
            If err.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
                Return err
            End If

        Catch pioExc As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw

        Catch pioEx As Exception
            Dim pioWindowsApplicationExc As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, pioEx)
            pioWindowsApplicationExc.ErrorNumber = enuExceptionNumber.AU4x4211_TestComplete_Error
            Trace.TraceError("Error : " & pioWindowsApplicationExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)
            Throw pioWindowsApplicationExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, osMethodeName)

        ' Reached only after every closing and cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
