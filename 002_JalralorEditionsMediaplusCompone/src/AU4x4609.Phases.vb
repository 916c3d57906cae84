' Runs the phases of one Excel exercise, from preparing the workbook to grading the formula the
' learner typed and then cleaning up. PreInit checks the application and saves the user parameters
' into pioUserParameters, and TestComplete later hands that value back to RestoreParamUser. Init
' copies the exercise file into the working folder and opens it as the active workbook.
' InitComplete saves that workbook, PreTest checks that it is still open, active and well formed,
' and Test then reads cell I13 of its first sheet. Each phase pairs DebutTrace with a FinTrace on
' every exit, and turns unexpected exceptions into a WindowsApplicationException carrying that
' phase's error number.
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Common
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Partial Friend Class AU4x4609
    ''' <summary>
    ''' Effectue la pre-initialisation de la classe
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The Catch blocks below set the error pattern used by every phase: a
        ' WindowsApplicationException is rethrown unchanged, and any other exception is wrapped
        ' with a phase-specific ErrorNumber and logged.
        Try
            'PreInit de base
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok ends the phase before the common tasks and the parameter
            ' save, so pioUserParameters stays unassigned on this path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramètres modifiés dans les fichiers "User" de l'application 
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch excpWin As Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'On renvoit l'exception telle quelle
            Throw
        Catch ex As Exception
            'Creation de l'exception personnalisee
            Dim excpWin As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The PreInit number (2005480 + 2) lets a caller tell which phase failed without
            ' parsing the French message.
            excpWin.ErrorNumber = enuExceptionNumber.AU4x4609_PreInit_Error
            ' The full wrapped exception, including the inner one, is written to the trace
            ' listeners before the end trace and the throw.
            Trace.TraceError("Error : " & excpWin.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (excpWin)
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is reached only when validation, common tasks and the parameter
        ' save have all finished without an exception.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialise l'assignedUnit
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        ' These are declared outside the Try so that the Finally block can clear them on every
        ' exit path.
        Dim oFolderInfosCopy As Plugin.Base.Component.FolderInfos
        Dim oFilesInfosCopy As Plugin.Base.Component.FileInfos
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'START Creation du dossier jalralor eniexercise 
            '------------------------------------------
            'Gestion du dossier Source pour le Travail jalralorExercise
            oFolderInfosCopy = New Plugin.Base.Component.FolderInfos()
            ' The copy goes from the component's source folder to the working folder that Paths
            ' returns for these resources.
            oFolderInfosCopy.SourceFolder = Paths.SourceFilePath
            oFolderInfosCopy.DestinationFolder = Paths(Resources)
            '' Création de l'objet qui permet de dire que l'on doit copier des fichiers de son contenu
            oFilesInfosCopy = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination file pair is registered, named by the File_SourceName_1
            ' and File_DestinationName_1 resources.
            oFolderInfosCopy.FileInfosList.Add(oFilesInfosCopy)

            ' The workbook opened below is the destination copy, so a failure here stops Init
            ' before Excel is touched.
            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfosCopy)
            'END Creation du dossier jalralor eniexercise 
            '------------------------------------------

            'Ouverture d'un workbook
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfosCopy.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the workbook makes it Excel's ActiveWorkbook, which InitComplete saves
            ' and Test reads.
            oWorkbook.Activate()
            ' Comment indicators are hidden application-wide, not only for this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            'Parametrage de la taille de la fenetre Excel par défaut
            If Not oWorkbook Is Nothing Then
                ' oWorkbook has already been used by Activate on the line above, so in practice
                ' this check only guards the window resize.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            
            
            ' The last argument is the exercise folder inside the user's personal folder, built
            ' the same way as a full path.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch excpWin As Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On renvoit l'exception telle quelle
            Throw
        Catch ex As Exception
            'Creation de l'exception personnalisee
            Dim excpWin As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            excpWin.ErrorNumber = enuExceptionNumber.AU4x4609_Init_Error
            Trace.TraceError("Error : " & excpWin.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (excpWin)
        Finally
            ' Only the local references are dropped; the workbook itself stays open in Excel for
            ' the later phases.
            oWorkbook = Nothing
            oFilesInfosCopy = Nothing
            oFolderInfosCopy = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Saves whatever workbook is active, so the copy opened by Init is written to disk before
    ''' testing begins.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Sauvegarde classe, pour forcer la derniere sauvegarde
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count guard matters because ActiveWorkbook has nothing to save when Excel
                ' has no workbook open.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch excpWin As Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On renvoit l'exception telle quelle
            Throw
        Catch ex As Exception
            'Creation de l'exception personnalisee
            Dim excpWin As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The message text matches Init's, so the error number is the only thing that
            ' identifies this phase.
            excpWin.ErrorNumber = enuExceptionNumber.AU4x4609_InitComplete_Error
            Trace.TraceError("Error : " & excpWin.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (excpWin)
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs readiness checks in a fixed order and returns the first state that is not Ok, so the
    ''' later checks depend on the earlier ones passing.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState
        ' Stays Nothing until GetWorkBook runs, and every check after that receives whatever it
        ' left here.
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Controles ni noms des feuille
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check below repeats the same FinTrace-then-return pattern, so the begin and end
            ' traces stay paired.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Garantir que Microsoft Excel soit bien actif pour tester la presence de userform 
            My.Component.ApplicationManager.Activate()
            'Determiner le mode Creation/Modification dans Excel
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Excel is activated on the line above first, so this edit-mode check and the later
            ' window checks run against the application in the foreground.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'Apercu si le fichier this est present dans le dossier choisit
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is the same working-folder file that Init copied and opened.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'Verifier Activation de la Fenetre
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' This check takes the file name rather than oWorkbook, so it looks the window up by
            ' name.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le workbook en parametre a le focus
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
            ' Focus is checked only after the hidden-window check has passed.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Verifier le nombre de feuilles dans le workbook en paramètre 
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si les noms des feuilles contenu dans les resources sont present dans le workbook  en paramètre 
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook, 0)
            ' The third argument, 0, is passed to IsSheetsNameOK unchanged.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier l'existence d'un commentaire données
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, 1, "K79")
            ' The comment is looked for on sheet 1 at K79, the same first sheet that Test grades.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch excpWin As Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On renvoit l'exception telle quelle
            Throw
        Catch ex As Exception
            'Creation de l'exception personnalisee
            Dim excpWin As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            excpWin.ErrorNumber = enuExceptionNumber.AU4x4609_PreTest_Error
            Trace.TraceError("Error : " & excpWin.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (excpWin)
        Finally
            ' Only the local reference is released; the workbook is not closed here.
            oWorkbook = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Vérifie la formule saisie dans la cellule I13 de la première feuille
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        ' Grades the formula in I13 of the first sheet by comparing fixed character slices of its
        ' cleaned text, and returns the first failing response message with a score of 0.
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook
        oWorkbook = Nothing

        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
        oSheet = Nothing

        Dim OResultTemp As Microsoft.Office.Interop.Excel.Range
        OResultTemp = Nothing

        Dim sActualFormula As String = ""
        Dim iFunctionStartPosition As Integer = 0
        Dim iTotalLength As Integer = 0

        ' result is replaced before any Excel access, so the caller never receives the object it
        ' passed in, even when an exception is thrown.
        result = New Interfaces.AssignedUnit.Result

        ' These two lines run before the Try and before DebutTrace, so an exception here leaves
        ' the method without being wrapped or traced.
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        oSheet = oWorkbook.Sheets(1)

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' For a cell holding a constant, Formula returns the constant's text, and for an empty
            ' cell it returns an empty string, which is what drives response A below.
            OResultTemp = oSheet.Range("I13")

            ' Récupérer la formule
            sActualFormula = CStr(OResultTemp.Formula).ToString

            ' Nettoyer
            sActualFormula = sActualFormula.Replace("+", "").Replace("$", "").Replace(";", ",")


            ' The cleanup on the line above removes "+" and "$" and turns ";" into ",", so
            ' "$A$4:$F$20" is compared as "A4:F20".
            If sActualFormula = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The length of Var_Function is the offset at which everything after the function name
            ' is read.
            iFunctionStartPosition = Resources.GetStringValue("Var_Function").Length

            ' The function-name comparison is case-sensitive, unlike the comparison with Var_Total
            ' further down.
            If Left(sActualFormula, iFunctionStartPosition) <> Resources.GetStringValue("Var_Function") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' One character after the name is skipped, for the opening parenthesis. If
            ' Var_Function is 5 long, indices 6 to 11 must read "A4:F20". A formula shorter than
            ' 12 characters makes Substring throw, and that exception ends up wrapped as
            ' Test_Error.
            If sActualFormula.Substring(iFunctionStartPosition + 1, 6) <> "A4:F20" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This fails only when the formula ends with neither "Criteria)" nor "H1:I3)", so
            ' either ending is accepted.
            If Right(sActualFormula, 9) <> "Criteria)" And Right(sActualFormula, 6) <> "H1:I3)" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The length of the Var_Total slice is clamped on the next line so that it does not
            ' run past the end. With a name length of 5, a formula of length 20 and Var_Total of
            ' length 10: 5+9+10=24 > 20, so the slice length becomes 20-14=6.
            iTotalLength = Resources.GetStringValue("Var_Total").Length

            ' Total2 = 7 c'est pour réduire le risque d'erreur, mais il faudrait une gestion plus fine.
            If iFunctionStartPosition + 9 + iTotalLength > sActualFormula.Length Then iTotalLength = sActualFormula.Length - (iFunctionStartPosition + 9)

            ' Controler que le total est aux bonnes coordonnées

            If sActualFormula.Substring(iFunctionStartPosition + 7, 2) <> ",," And _
                sActualFormula.Substring(iFunctionStartPosition + 7, 4) <> ",F4," And _
                sActualFormula.Substring(iFunctionStartPosition + 7, 4) <> ",I1," And _
                sActualFormula.Substring(iFunctionStartPosition + 9, iTotalLength).ToLower() <> Resources.GetStringValue("Var_Total").ToLower() Then

                ' This is reached only when the text at the name length + 7 is none of ",,",
                ' ",F4," or ",I1,", and the slice from the name length + 9 also differs from
                ' Var_Total ignoring case. VB's And evaluates every Substring, so any of them
                ' running past the end throws instead. The wording is response D, the same as for
                ' a wrong ending.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when the formula passes every slice check above.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch excpWin As Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'On renvoit l'exception telle quelle
            Throw
        Catch ex As Exception
            'Creation de l'exception personnalisee
            Dim excpWin As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            excpWin.ErrorNumber = enuExceptionNumber.AU4x4609_Test_Error
            Trace.TraceError("Error : " & excpWin.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (excpWin)
        Finally
            oWorkbook = Nothing
            oSheet = Nothing
            OResultTemp = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every graded outcome, whether pass or fail, returns Ok, and the grade travels in result,
        ' so a state other than Ok here comes only from an exception.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes and restores the environment after testing, and returns the first state other than Ok
    ''' that any step reports.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState

            '''Fin : Taches communes
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A state other than Ok from the common tasks stops the normal cleanup.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state still closes the files in the working and template folders,
                ' and if that close fails, its own state is returned instead.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateClose As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If oReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateClose
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            '''Debut :Gestion de la sauvegarde du document
            'Determiner le mode Creation/Modification dans Excel
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Files are closed only when this edit-mode check returns Ok.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The returned state, if any, is not checked, so the phase goes on to close the other
            ' files whatever this call reports.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' After this step the saved user parameters are restored with the value PreInit stored
            ' in pioUserParameters.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres modifiés dans les fichiers "User" de l'application 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' The working and template folders are closed last, after the parameters have been
            ' restored.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch excpWin As Common.Exceptions.WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On renvoit l'exception telle quelle
            Throw
        Catch ex As Exception
            'Creation de l'exception personnalisee
            Dim excpWin As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            excpWin.ErrorNumber = enuExceptionNumber.AU4x4609_TestComplete_Error
            Trace.TraceError("Error : " & excpWin.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (excpWin)
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        Return MyBase.TestComplete


    End Function

End Class
