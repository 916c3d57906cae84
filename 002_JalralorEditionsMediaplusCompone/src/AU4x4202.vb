' Runs one exercise step through the plugin base lifecycle: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the host application and saves the user's settings into a
' field, and TestComplete gives them back later. Init copies an exercise workbook into a working
' folder and opens it in Excel, and InitComplete saves it. PreTest checks the workbook's state and
' Test grades one column width. Each phase stops at the first check whose ReadyState is not Ok and
' returns that state. Any other exception is wrapped with a phase-specific error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Friend Class AU4x4202
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' User settings captured by PreInit and handed back to RestoreParamUser in TestComplete, so
    ''' PreInit must have run first for the restore to get a saved value.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' One number per lifecycle phase, set on a wrapped WindowsApplicationException so the caller
    ''' can tell which phase failed when the inner exception is a plain one.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4202_PreInit_Error = 2004972
        AU4x4202_Init_Error = 2004973
        AU4x4202_InitComplete_Error = 2004974
        AU4x4202_PreTest_Error = 2004975
        AU4x4202_Test_Error = 2004976
        AU4x4202_TestComplete_Error = 2004977
    End Enum
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim _GUID As System.Guid
            Return _GUID
        End Get
    End Property
    ''' <summary>
    ''' Hides the base Paths with a typed view over the same backing field, pioPaths, so code here
    ''' can reach SourceFilePath, PersonalFolder and TemplateFolder. Paths(Resources) is the working
    ''' folder: Init copies the workbook into it and PreTest reopens the copy from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Gates the step on the host application and records user settings before anything is changed;
    ''' the base PreInit result is returned only when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try


            Dim iotReady As Client.Plugin.Base.AssignedUnit.ReadyState

            ' An application that fails validation ends PreInit right away with its non-Ok state,
            ' so common tasks and the settings save are skipped.
            iotReady = My.Component.PreInit.IsValidApplication(Resources)
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iotReady
            End If

            ' The settings saved right after this are kept in pioUserParameters until TestComplete
            ' restores them; if this phase returns early, that field stays unset.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '----------------------------------------------------
            ' Sauvegarde des paramètres utilisateur
            '----------------------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the project type pass through unchanged, so the number and
            ' message set by the code that threw them are kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            ' Any other exception is wrapped with the phase message and the PreInit number, logged
            ' through Trace, and thrown with the original as its inner exception.
            Dim wae As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4202_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The end trace is written before delegating, so the base PreInit result becomes this
        ' method's result.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder, opens the copy in
    ''' the shared Excel application, and then runs the common end-of-init tasks. On success, the
    ''' base Init result is returned.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim iobFiles As Client.Plugin.Base.Component.FileInfos
        Dim iobFolders As Client.Plugin.Base.Component.FolderInfos
        Dim iobWork_Book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try

            '-------------------------------------------------
            ' Listes copies
            '-------------------------------------------------
            iobFolders = New Client.Plugin.Base.Component.FolderInfos()
            ' 1.Dossier Source
            iobFolders.SourceFolder = Paths.SourceFilePath
            ' 2.Dossier Déstination
            iobFolders.DestinationFolder = Paths(Resources)

            '-------------------------------------------------
            ' Listes des fichiers à copier
            '-------------------------------------------------
            iobFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                  Resources.GetStringValue("File_DestinationName_1"))
            ' The list holds exactly one source/destination name pair. The open call below builds
            ' its path from the same destination folder and File_DestinationName_1, so a renamed
            ' resource changes both the copy and the file that gets opened.
            iobFolders.FileInfosList.Add(iobFiles)

            '-------------------------------------------------
            ' Copie le(s) fichiers(s)
            '-------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.FileCopy(iobFolders)

            '-------------------------------------------------
            ' Ouvre les fichiers
            '-------------------------------------------------
            iobWork_Book = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(IO.Path.Combine(iobFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Place le classeur au premier plan
            iobWork_Book.Activate()

            ' Masque ou Affiche les commentaires et les indicateurs sur la valeur de cellule.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            '-------------------------------------------------
            ' Maximise le classeur s'il existe
            '-------------------------------------------------
            If Not iobWork_Book Is Nothing Then
                ' Acts on whichever window is active, which after Activate above is the window of
                ' the workbook just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If



            '-------------------------------------------------
            ' Tâches communes et propre à l'application à la fin de la phase d'initialisation
            '-------------------------------------------------
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath( _
                                         IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim wae As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4202_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally
            ' Libère la mémoire de la variable obWorkBook
            iobWork_Book = Nothing
            ' Only the local references are cleared here; the opened workbook stays open in Excel
            ' for the later phases.
            iobFiles = Nothing
            iobFolders = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whatever workbook is active, so the freshly opened copy is stored before testing
    ''' starts.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


            '--------------------------------------------------
            ' Sauvegarde du classeur actif
            '--------------------------------------------------
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The Count guard avoids calling Save when no workbook is open, where
                ' ActiveWorkbook would give nothing and the call would fail and be wrapped as an
                ' InitComplete error.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim wae As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4202_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()


    End Function

    ''' <summary>
    ''' Checks the Excel state before grading, in a fixed order, and returns the first non-Ok state.
    ''' Only when all checks pass does it return the base PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iotReady As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Stays Nothing unless GetWorkBook sets it through its argument; the active, sheet-count,
        ' sheet-name and comment checks all receive this variable.
        Dim iobWork_Book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' Tâches communes et propre à l'application
            iotReady = My.Component.PreTest.CommonTasks(Resources)
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            '-------------------------------------------------
            ' Place Excel au premier plan
            '-------------------------------------------------
            My.Component.ApplicationManager.Activate()

            ' Runs after Excel is brought to the front; a non-Ok state here ends PreTest before
            ' the workbook is looked up.
            iotReady = My.Component.PreTest.IsInEditMode(Resources)
            If iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If


            '-------------------------------------------------
            ' Récupère le Classeur : Source.xls
            '-------------------------------------------------
            iotReady = My.Component.PreTest.GetWorkBook(Resources, iobWork_Book, System.IO.Path.GetFullPath( _
                                               IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))) _
                                           )
            ' The workbook checks below depend on this lookup, so a failed lookup must stop
            ' PreTest here.
            If iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            '-------------------------------------------------
            ' Vérifie que le classeur "Source.xls" n'est pas masqué
            '-------------------------------------------------
            iotReady = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If


            '-------------------------------------------------
            ' Vérifie que "Source.xls" est bien le classeur actif
            '-------------------------------------------------
            iotReady = My.Component.PreTest.IsWorkBookActive(Resources, iobWork_Book)
            ' Test later reads ActiveWorkbook directly, so this check is what ties grading to the
            ' copied file rather than to some other open workbook.
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            ' Teste le nombre de feuille
            iotReady = My.Component.PreTest.IsSheetNumberOK(Resources, iobWork_Book)
            If iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If
            '----------------------------------------------------
            ' Vérifie le nom des feuilles de "Source.xls"
            '----------------------------------------------------
            iotReady = My.Component.PreTest.IsSheetsNameOK(Resources, iobWork_Book, 0)
            ' The sheet-name check is given 0 while the comment checks below pass sheet numbers 1
            ' to 4; what 0 selects is decided by IsSheetsNameOK.
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            '----------------------------------------------------
            ' Vérifie les commentaires de "Source.xls"
            '----------------------------------------------------
            iotReady = My.Component.PreTest.IsCommentOK(Resources, iobWork_Book, 1, "E13")
            ' Five comment checks follow, one per call: sheet 1 at E13 and L11, then D11 on sheets
            ' 2, 3 and 4. The first one that fails decides the returned state, and the rest are
            ' not run.
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            iotReady = My.Component.PreTest.IsCommentOK(Resources, iobWork_Book, 1, "L11")
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            iotReady = My.Component.PreTest.IsCommentOK(Resources, iobWork_Book, 2, "D11")
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            iotReady = My.Component.PreTest.IsCommentOK(Resources, iobWork_Book, 3, "D11")
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

            iotReady = My.Component.PreTest.IsCommentOK(Resources, iobWork_Book, 4, "D11")
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iotReady
            End If

        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim wae As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4202_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            iobWork_Book = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise into the ByRef result and returns Ok whenever grading finishes, whether
    ''' the answer passed or failed; the verdict is carried only by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iobWork_Book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim iobWork_Sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim iobExcelRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim iobCOM As New Tools.Common
        ' A new Result replaces whatever the caller passed in before any work is done, so even a
        ' failing call leaves the caller with a fresh object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read outside the Try, and it relies on PreTest having confirmed that the copied workbook
        ' is active. If no workbook is active, the Sheets call below fails inside the Try and is
        ' wrapped as a Test error.
        iobWork_Book = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            '-----------------------------------------------------
            ' Positionne le curseur de la feuille 1
            '-----------------------------------------------------
            iobWork_Sheet = iobWork_Book.Sheets(1)
            iobExcelRange = iobWork_Sheet.Range("G9")

            ' test de la largeur de colonne
            If Convert.ToDouble(iobExcelRange.ColumnWidth) < Convert.ToDouble(iobCOM.convertDecimalSeparator(Resources.GetStringValue("Var_ColumnWidth"))) Then
                ' A width that is too small scores 0 with the Html_Response_A message, but the
                ' state stays Ok, so the caller goes on to TestComplete normally.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                    Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
                )
            End If

            ' Reached only when the width check passes: full score and the well-done message from
            ' the resources.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4202_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        Finally
            iobWork_Book = Nothing
            iobWork_Sheet = Nothing
            iobExcelRange = Nothing
            iobCOM = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The same Ok state as the failing branch; the trace detail, "Ok" here versus
        ' "Html_Response_A" there, is what tells the two apart in the log.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
            Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok _
        )
    End Function
    ''' <summary>
    ''' Closes files and restores the user's settings after grading. The order is: common tasks,
    ''' edit-mode check, working file, other files, settings restore, then every file still open in
    ''' the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim iotReady As Client.Plugin.Base.AssignedUnit.ReadyState

            '-------------------------------------------------
            ' Tâches communes et propre à l'application
            '-------------------------------------------------
            iotReady = My.Component.TestComplete.CommonTasks(Resources)
            If iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still closes the files in the working and
                ' template folders before returning. Any other non-Ok state is returned at once,
                ' with no closing and no settings restore.
                If iotReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    '-------------------------------------------------
                    ' Fermeture des fichiers
                    '-------------------------------------------------
                    Dim ior As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (ior.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ior
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iotReady
            End If


            ' Same edit-mode check as in PreTest, run again before any workbook is closed.
            iotReady = My.Component.PreTest.IsInEditMode(Resources)
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iotReady
            End If

            ' Fermeture du classeur actif
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers
            iotReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure closing other files ends the phase before RestoreParamUser, so the
            ' settings saved in PreInit are not put back on that path. The result of
            ' CloseWorkingFile just above is not checked.
            If iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iotReady
            End If

            ' restauration des informations utilisateurs de la VM
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)


            '-------------------------------------------------
            ' Fermeture des fichiers
            '-------------------------------------------------
            iotReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final sweep of the working and template folders comes after the settings
            ' restore; a non-Ok state here is returned in place of the base result.
            If (iotReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iotReady
            End If

        Catch wae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4202_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function


End Class
