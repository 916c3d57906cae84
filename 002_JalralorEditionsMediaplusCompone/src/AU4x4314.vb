' Runs one graded spreadsheet exercise through the phases of its base Manager: PreInit checks the
' application and saves the user's settings, Init copies the exercise workbook into the work
' folder and opens it in Excel, and InitComplete saves it. PreTest then checks the workbook's
' state, Test grades the header and footer of the first sheet, and TestComplete closes the files
' and restores the saved settings. The settings saved in PreInit are kept in pioUserParameters and
' read back in TestComplete, so PreInit must run first. The same work folder and destination file
' name link Init, PreTest and TestComplete. Phases trace their start and end, rethrow
' WindowsApplicationException as is, and wrap other errors with a number for that phase.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports System.IO

''' <summary>
''' Each phase override does its own work first and then, where it does not return early, hands over
''' to the base implementation; Test is the exception and builds its own Ok state.
''' </summary>
Friend Class AU4x4314

    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enum"
    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per phase, in phase order, so a logged error
    ''' shows which phase failed even when two phases share the same message text.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4314_PreInit_Error = 2005199
        AU4x4314_Init_Error = 2005200
        AU4x4314_InitComplete_Error = 2005201
        AU4x4314_PreTest_Error = 2005202
        AU4x4314_Test_Error = 2005203
        AU4x4314_TestComplete_Error = 2005204
    End Enum
#End Region


#Region "Private Fields"
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed to RestoreParamUser in TestComplete; it stays
    ''' Nothing if PreInit returned early because the application check was not Ok.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Constructors"

#End Region

#Region "Public Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Reads and writes the base-class field pioPaths, typed as this component's Paths; DirectCast
    ''' throws InvalidCastException if the field holds an object of another type, which the phase
    ''' handlers then wrap.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return DirectCast(CObj(Me.pioPaths), Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Stops at the application check if it is not Ok; otherwise runs the common tasks for the
    ''' application process and saves the user parameters before deferring to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim retour As AssignedUnit.ReadyState
            retour = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here skips CommonTasks and SaveParamUser, so nothing is saved for
            ' TestComplete to restore.
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)


            ' Saved before the exercise changes anything, so TestComplete can put the user's own
            ' settings back afterwards.
            pioUserParameters = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch exc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' The trace is closed before rethrowing; a bare Throw keeps the original exception and
            ' its stack unchanged.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other error is wrapped with the phase message and kept as the inner exception,
            ' then numbered so callers see a single exception type.
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4314_PreInit_Error
            Trace.TraceError("Error : " & CType(wae, BaseException).ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base result becomes the phase result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the work folder, opens the copy in Excel, makes it the active
    ''' and maximised window with comment indicators hidden, then runs the final init tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim classNewWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim exerciseFile As Client.Plugin.Base.Component.FileInfos
        Dim workFolder As Client.Plugin.Base.Component.FolderInfos


        Try

            ' One FolderInfos holds a single source/destination name pair, so FileCopy copies just
            ' the exercise workbook from SourceFilePath to the folder given by Paths.Item.
            workFolder = New Client.Plugin.Base.Component.FolderInfos
            workFolder.SourceFolder = Paths.SourceFilePath
            ' PreTest and TestComplete also use Paths.Item(Resources), so the learner's copy is
            ' opened, checked and closed in the same folder.
            workFolder.DestinationFolder = Paths.Item(Resources)
            ' File_DestinationName_1 is reused to open the copy here and to find it again in
            ' PreTest, so the destination name must stay the same across phases.
            exerciseFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            workFolder.FileInfosList.Add(exerciseFile)
            ' copie le fichier exercice dans la destination de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(workFolder)

            ' récupere la reference du classeur  .
            classNewWorkBook = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(workFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            ' si le classeur existe : on le rend actif
            classNewWorkBook.Activate()
            ' on masque les balises de texte
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' on maximise la fenetre pour faciliter la saisie 
            If Not classNewWorkBook Is Nothing Then
                ' Acts on ActiveWindow, which is the window of the workbook just activated above.
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Receives the learner's personal exercise folder, built from PersonalFolder and
            ' JalralorExerciseFolder.
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch exc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4314_Init_Error
            Trace.TraceError("Error : " & CType(wae, BaseException).ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Only the .NET references are cleared; the workbook stays open in Excel for the
            ' learner to edit.
            classNewWorkBook = Nothing
            exerciseFile = Nothing
            workFolder = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when the copy, open and final tasks all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whatever workbook is active so a file exists on disk to grade; with no workbook open
    ''' nothing is saved and the phase still succeeds.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' On sauvegarde pour être sur que la personne a un fichier à évaluer
            If Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saves the active workbook, which after Init is the learner's copy unless another
                ' workbook has been activated since.
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch exc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Same message text as Init; only the error number tells the two phases apart.
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4314_InitComplete_Error
            Trace.TraceError("Error : " & CType(wae, BaseException).ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first state that is not Ok, so later checks assume
    ''' the earlier ones passed; the order matters because the sheet and comment checks use the
    ''' workbook reference passed to GetWorkBook.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            Dim result As AssignedUnit.ReadyState
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Excel is activated after the common tasks and before the edit-mode check, so the
            ' remaining checks run against the active application.
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

            ' on regarde le mode
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' verifie que le classeur de travail existe bien
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(Resources, objWorkBook, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' A missing working copy in the Paths.Item folder stops the chain here, before any
            ' check that uses objWorkBook.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' verfie que le classeur de travail n'est pas masqué
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' verifie que le classeur de travail est actif
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(Resources, objWorkBook)
            ' Confirms the learner's workbook, not some other open one, is active; Test later
            ' grades ActiveWorkbook and relies on this.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' vérifie  le nombre de feuille de cacul
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(Resources, objWorkBook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' verifie le nom des  feuilles de calcul
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(Resources, objWorkBook, 0)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifie la présence du commentaire texte { Les propriétés de ce document doivent comporter les balises *PRENOM* *NOM* *CLASSE*.}
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Resources, objWorkBook, 1, "N22")
            ' Checks for the comment in cell N22 of sheet 1.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If


        Catch exc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4314_PreTest_Error
            Trace.TraceError("Error : " & CType(wae, BaseException).ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            ' Clears the local reference in all cases, including the early returns inside the Try.
            objWorkBook = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the first sheet's header and footer; each failed rule sets Score 0 with its own
    ''' message and still returns an Ok state, because a wrong answer is a grading result, not a
    ''' phase failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The workbook graded is the active one, which PreTest has already confirmed is the
        ' learner's copy.
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim classSheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing


        ' A new Result replaces whatever the caller passed in, so nothing from an earlier attempt
        ' is carried over.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Contient la référence du workbook
        objWorkBook = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook


        ' The active workbook is read above, before this trace starts and outside the Try, so an
        ' error there is not wrapped with the Test error number.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Récupération des différentes références de Feuilles de cacul
            classSheet1 = CType(objWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)


            ' vérification que la balise Gauche en entete de la Feuille  n'existe pas
            If classSheet1.PageSetup.LeftHeader <> "" Then
                ' Le champ de gauche ne doit rien contenir  puisqu'il ne s'agit que du test (3 points). Code à utiliser: &[Dossier] (ici Dossier désigne le nom du dossier de travail de la feuille de cacul).
                result.Score = 0
                ' Left header must be empty; any text, even a space, fails with response A.
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' vérification que la balise Droite en entete de la Feuille  n'existe pas
            If classSheet1.PageSetup.RightHeader <> "" Then
                ' Le champ de droite ne doit rien contenir puisqu'il ne s'agit que du test (1 point).
                result.Score = 0
                ' Right header must be empty; checked only after the left header passed.
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' vérification que la balise Centre en entete de la Feuille  n'existe pas

            If classSheet1.PageSetup.CenterHeader = "" Then
                ' Le champ du centre ne doit pas être vide puisqu'il s'agit d'une épreuve (2 points).
                result.Score = 0
                ' An empty centre header is caught here with response B, before the exact match
                ' below, so the learner gets a distinct message for a missing header.
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Case-sensitive exact match with Var_CodeHeader; any difference, including extra text
            ' around the code, fails.
            If classSheet1.PageSetup.CenterHeader <> Resources.GetStringValue("Var_CodeHeader") Then
                ' Singles out the case where the learner typed the sheet name itself instead of
                ' the code: a header equal to Name_Sheet_1 ignoring case gets response K, any
                ' other wrong header gets response C.
                If classSheet1.PageSetup.CenterHeader.ToLower = Resources.GetStringValue("Name_Sheet_1").ToLower Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_K")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_K")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Reached only when the header is wrong and is not the sheet name.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' vérification que la balise Gauche en pied de page de la Feuille  n'existe pas
            If classSheet1.PageSetup.LeftFooter <> "" Then
                ' Le champ de gauche ne doit rien contenir  puisqu'il ne s'agit que du test (3 points). Code à utiliser: &[Dossier] (ici Dossier désigne le nom du dossier de travail de la feuille de cacul).
                result.Score = 0
                ' Footer rules follow only once the header fully passed; left footer must be empty
                ' (response E).
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' vérification que la balise Droite en pied de page de la Feuille  n'existe pas
            If classSheet1.PageSetup.RightFooter <> "" Then
                ' Le champ de droite ne doit rien contenir puisqu'il ne s'agit que du test (1 point).
                result.Score = 0
                ' Right footer must be empty (response G).
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' vérification que la balise centre en pied de page de la Feuille  n'existe pas

            If classSheet1.PageSetup.CenterFooter = "" Then
                ' Le champ du centre ne doit pas être vide pusiqu'il s'agit d'une épreuve (2 points).
                result.Score = 0
                ' Empty centre footer fails with response F; this check also keeps the IndexOf
                ' test below from running on empty text.
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' on vérifie que la balise numpage en pied de cet feuille est presente  
            If classSheet1.PageSetup.CenterFooter.IndexOf(Resources.GetStringValue("Var_CodeFooter")) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie que la balise numpage en pied de fichier est seule
            If classSheet1.PageSetup.CenterFooter.ToString <> Resources.GetStringValue("Var_CodeFooter") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_J")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' pas d'erreur : l'exercice est réussi
            result.Score = 100
            ' All rules passed, so the full score of 100 is given with the well-done message.
            result.Message = Resources.HtmlWellDone

        Catch exc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4314_Test_Error
            Trace.TraceError("Error : " & CType(wae, BaseException).ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Runs on early returns too, so the references are cleared whichever rule ended the
            ' grading.
            objWorkBook = Nothing
            classSheet1 = Nothing

        End Try

        ' pas d'erreur : l'exercice est réussi
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on full success, since each failed rule has already returned its own Ok
        ' state from inside the Try.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: after the common tasks and an edit-mode check, it closes the
    ''' working file and other files, restores the saved user parameters and closes everything in
    ''' the exercise folders, stopping at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim result As AssignedUnit.ReadyState

            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state triggers closing the files in the exercise and template
                ' folders before returning; other states that are not Ok return at once with
                ' nothing closed.
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState
                    closeState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' A failed close takes priority, so its state is returned instead of the
                        ' None from CommonTasks.
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' In the None case the user parameters are not restored, since that return comes
                ' before RestoreParamUser.
                Return result
            End If

            '-----------------------------------------------------------------------------------
            ' empecher le user de sauvegarder une fois que le classement  est vérouillé
            ' Le formatage est réservé au classement employé dans l'entreprise pour l'archivage
            '-----------------------------------------------------------------------------------
            ' verifie le mode
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode check as PreTest; returning here leaves all files open and the
            ' settings not yet restored.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If


            ' Closes working file 1 before the other files; no state from this call is checked.
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' on ferme tous les workbooks et tous les modeles
            ' on ferme tous les workbooks et tous les modeles
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamUser, so the user's saved settings stay
            ' unrestored.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' on restaure les paramètres utilisateurs  
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' on ferme tous les workbooks et tous les modeles
            result = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after RestoreParamUser has applied the settings saved in PreInit, and closes
            ' whatever remains open in the work folder and the template folder.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch exc As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4314_TestComplete_Error
            Trace.TraceError("Error : " & CType(wae, BaseException).ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and the restore succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Private Methods"

#End Region


End Class
