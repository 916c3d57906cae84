' Grades one spreadsheet exercise by driving Excel through a staged lifecycle inherited from an
' assigned-unit manager. PreInit validates the application and saves the user's Excel parameters,
' Init copies a template into a work folder and opens it, PreTest checks the workbook's state,
' Test scores cell C1 of the first sheet, and TestComplete closes files and restores the
' parameters. Each stage returns a ReadyState, and a non-Ok state from a shared helper is handed
' straight back to the caller rather than continuing. The saved parameters are the only state
' carried across stages, so TestComplete's restore depends on PreInit having stored them.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports System.IO

Friend Class AU4x4501
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Attributs privés"
    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and passed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early on an invalid application or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Enumérations privés"

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions: one for each lifecycle stage plus one for the
    ''' cell check. Only the first member has an explicit value, so each later member is the
    ''' previous value plus one; Init_Error is 2005361 and oCellC1Correct_Error is 2005366.
    ''' Inserting a member in the middle would shift every code after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4501_PreInit_Error = 2005360
        AU4x4501_Init_Error
        AU4x4501_InitComplete_Error
        AU4x4501_PreTest_Error
        AU4x4501_Test_Error
        AU4x4501_TestComplete_Error
        AU4x4501_oCellC1Correct_Error
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Propriétés méthodes héritées"

    ''' <summary>
    ''' Shadows the base Paths with the Excel component type, backed by pioPaths declared outside
    ''' this class. Because it hides rather than overrides, code reaching Paths through the base
    ''' type does not go through this accessor.
    ''' </summary>
    Protected Shadows Property Paths() As V2007.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As V2007.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property


#End Region

#Region "Méthodes héritées"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace before leaving, so each DebutTrace is paired with
        ' exactly one FinTrace whether the method returns early, completes or throws.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' The application check runs first and a non-Ok state is returned unchanged, so
            ' CommonTasks and the parameter save only run against a usable application.
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            V2007.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName)

            ' The snapshot is taken here, before Init opens or changes anything, because
            ' TestComplete restores from this same object.
            pioUserParameters = V2007.Excel.AssignedUnits.My.Component.PreInit.SaveParamUser(MyBase.Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' Exceptions already of the application's own type are rethrown unchanged, keeping the
            ' error number set where they were raised; only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and logged before rethrowing,
            ' so callers only ever receive WindowsApplicationException from this stage.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx
        End Try

        ' Reached only when the Try block completes without an early return.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        'Appel de la méthode de base pour compatibilité avec d'autres version de maquette V1 et supérieur
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The three locals are declared outside Try so the Finally block can clear them on every
        ' exit path.
        Dim oWkbk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim osfi As Client.Plugin.Base.Component.FileInfos
        Dim osfis As Client.Plugin.Base.Component.FolderInfos

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' ############################
            ' Recherche du fichier template et sauvegarde du fichier dans le dossier 
            ' ############################

            ' Récupération du dossier source et destination pour un ensemble de fichiers à copier
            osfis = New Client.Plugin.Base.Component.FolderInfos()
            ' The source folder comes from SourceFilePath and the destination from Paths indexed
            ' by the resources; PreTest and TestComplete rebuild the same destination folder the
            ' same way, so these must stay in agreement.
            osfis.SourceFolder = Paths.SourceFilePath
            osfis.DestinationFolder = Paths(MyBase.Resources)

            ' Source and destination file names are both read from resources; the destination name
            ' is reused below to open the copy and again in PreTest to find the open workbook and
            ' to check that it is not hidden.
            osfi = New Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            osfis.FileInfosList.Add(osfi)

            'Copie de tout les fichiers de la collection de fichier s'il existe
            Client.Plugin.Base.Component.FileSystem.FileCopy(osfis)

            ' ############################
            ' Fin de la recherche du fichier template et sauvegarde du fichier dans le dossier 
            ' ############################

            ' ############################
            ' Ouverture du fichier template obligatoire pour cette méthode
            ' ############################
            oWkbk = V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks().Open(Path.GetFullPath(Path.Combine(osfis.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            ' ############################
            ' Fin de l'ouverture du fichier template obligatoire pour cette méthode
            ' ############################

            DirectCast(oWkbk, Microsoft.Office.Interop.Excel._Workbook).Activate()
            'Masque les commentaires 
            V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            ' ############################
            ' Redimentionne la fenetre
            ' ############################
            If Not oWkbk Is Nothing Then
                ' The window maximized is whichever Excel window is active, which the Activate
                ' call above makes the newly opened workbook's window.
                V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' ############################
            ' Fin du redimentionnement
            ' ############################

            '######################################################
            'Lancement des tâches finales partagés du composant
            '######################################################
            V2007.Excel.AssignedUnits.My.Component.Init.FinalTasks(MyBase.Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, MyBase.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Unexpected errors during copy, open or FinalTasks are reported under the Init
            ' number; an error already raised as WindowsApplicationException keeps its own.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_Init_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx
        Finally
            ' Clears the local references to the workbook and file descriptors on every exit,
            ' including the rethrow paths.
            oWkbk = Nothing
            osfi = Nothing
            osfis = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        'Appel de la méthode de base pour compatibilité avec d'autres version de maquette V1 et supérieur
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The count guard prevents reading ActiveWorkbook when no workbook is open, in which
            ' case nothing is saved and the stage still succeeds.
            If (V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Count > 0) Then
                V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as Init's; the InitComplete error number is what
            ' identifies the stage.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        'Appel de la méthode de base pour compatibilité avec d'autres version de maquette V1 et supérieur
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' PreTest runs its checks in a fixed order and returns the first non-Ok state, so later
        ' checks may assume earlier ones passed, for example that the workbook is found before its
        ' sheets are inspected.
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWkbk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            '######################################################
            'Lancement des tâches communes du composant
            '######################################################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(MyBase.Resources)
            ' Shared component checks come first; if they fail, the application is not activated
            ' and none of the workbook checks run.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' ############################
            ' On rend visible la fenetre active 
            ' ############################
            V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()
            ' ############################
            ' Fin de l'activation de la fenetre
            ' ############################

            ' ############################
            ' on vérifie que l'on à pas de case active (ex : le curseur est resté dans une cellule
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(MyBase.Resources)
            ' Edit mode is checked after activation and before any workbook is read, since the
            ' later checks inspect sheets, cells and comments.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test 
            ' ############################

            ' ############################
            ' Test que le document Work 1 est bien ouvert
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(MyBase.Resources, oWkbk, Path.GetFullPath(Path.Combine(Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built exactly as in Init, destination folder plus
            ' File_DestinationName_1, so the lookup targets the copy Init opened; the workbook
            ' variable passed here is the one the following checks receive.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test
            ' ############################

            ' ############################
            ' on vérifie que le document Work 1 n'est pas masqué
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' This check is given only the file name, not the workbook object obtained above.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test 
            ' ############################

            ' ############################
            ' on vérifie que le Workbook est bien activé 
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(MyBase.Resources, oWkbk)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test
            ' ############################

            ' ############################
            ' Test si le fichier Work 1 contient bien une feuille de calcul 
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, oWkbk)
            ' The sheet count is checked before sheet names, cell contents and comments, all of
            ' which read the workbook's sheets.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test
            ' ############################

            ' ############################
            ' Test que les noms des feuilles du fichier Work 1 sont bien valide 
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(MyBase.Resources, oWkbk, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test
            ' ############################

            ' ############################
            ' Verification du contenu des cellules du document
            ' ############################
            Dim arrCellules(,) As Object = {{1, "C1"}}
            ' The array has one row pairing 1 with "C1", the sheet index and address that Test
            ' later reads on the first worksheet.
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsValidCell(MyBase.Resources, oWkbk, arrCellules)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' ############################
            ' Fin de la verification du contenu des cellules 
            ' ############################

            '######################################################
            'Vérification que le commentaire de la cellule H24 est correct
            '######################################################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(MyBase.Resources, oWkbk, 1, "H24")
            ' Same early-return pattern as every check above; only when all pass does control
            ' reach the base PreTest.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEx
        Finally
            ' Clears the workbook reference whether the checks passed, returned early or threw.
            oWkbk = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        'Appel de la méthode de base pour compatibilité avec d'autres version de maquette V1 et supérieur
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scoring outcomes are reported only through result; every path that completes without an
    ''' exception returns an Ok ReadyState, including a score of 0. The checks run in order and the
    ''' first failing one sets the message and returns.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wkbWork1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksSheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rngPlage As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim strSp As String = ""

        ' A new Result always replaces whatever the caller passed in, so no earlier score or
        ' message survives.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read before the Try block, so an exception here is not wrapped with the Test error
        ' number and happens before DebutTrace is written.
        wkbWork1 = V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Sheets is 1-based in the Excel object model, so this is the first sheet; if that
            ' sheet is not a worksheet the DirectCast throws and the error is wrapped under the
            ' Test number.
            wksSheet1 = DirectCast(wkbWork1.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            rngPlage = wksSheet1.Range("C1")

            ' ############################
            ' On vérifie que la cellule C1 n'est pas vide 
            ' ############################
            If Not oCellC1Correct(rngPlage) Then
                ' The emptiness check must come first, because every later check calls
                ' Value.ToString, which would throw on an empty cell.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' ############################
            ' Fin de la vérification
            ' ############################

            ' ############################
            ' on vérifie que la cellule C1 ne commence pas par un O
            ' ############################
            If (Left(rngPlage.Value.ToString, 1) = "O") Then
                ' Only the first character of the cell's text is compared; for example a value of
                ' "Oui" scores 0 with Html_Response_B, while "oui" goes on to the next checks.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' ############################
            ' Fin de la vérification
            ' ############################


            strSp = MyBase.Resources.GetStringValue("Cell_C1Value")

            ' ############################
            ' on vérifie que la cellule C1 ne contient pas la formule 
            ' ############################
            If (Right(strSp, strSp.Length - 1) = rngPlage.Value.ToString) Then
                ' Right with Length - 1 drops the first character of the expected text. With an
                ' expected value of "=B2*2", a cell whose text is "B2*2" matches here and gets
                ' Html_Response_C instead of the generic mismatch below.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' ############################
            ' Fin de la vérification
            ' ############################

            ' ############################
            ' on vérifie que la cellule C1 contient bien la fomule 
            ' ############################
            If (rngPlage.Value.ToString <> strSp) Then
                ' Any other text that differs from the full expected string gets Html_Response_D,
                ' so only an exact match goes on to the full score.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' ############################
            ' Fin de la vérification
            ' ############################

            result.Score = 100
            ' The full score is set here and control then passes through Finally to the Ok return
            ' at the end of the method.
            result.Message = MyBase.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' An exception from any cell read above, such as a value whose conversion fails, is
            ' reported under the Test number and no score is returned.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_Test_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oEx
        Finally
            ' Releases the workbook, sheet and range references on every exit, including the early
            ' returns after a score of 0.
            wkbWork1 = Nothing
            wksSheet1 = Nothing
            rngPlage = Nothing
        End Try

        ' The "Ok" trace label is written only on the full-score path; the failing paths log their
        ' response key instead.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The cleanup steps run in order: shared tasks, edit-mode check, closing the working file,
        ' closing other files, restoring the saved parameters and a final close of files in the
        ' work folders.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            '######################################################
            'Lancement des tâches communes du composant
            '######################################################
            Dim oReadyState As AssignedUnit.ReadyState = V2007.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still triggers a close of files in the work
                ' and template folders before returning; if that close fails, its state is
                ' returned in place of None. Other non-Ok states return at once with no cleanup.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateT As AssignedUnit.ReadyState
                    oReadyStateT = V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If oReadyStateT.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyStateT
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' ############################
            ' on vérifie que l'on à pas de case active (ex : le curseur est resté dans une cellule
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(MyBase.Resources)
            ' The edit-mode check is repeated here before any file is closed.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' ############################
            ' Fin du test 
            ' ############################

            ' ############################
            'Fermeture du fichier WORK 1 ouvert au départ
            ' ############################
            V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ' ############################
            ' Fermeture de tous les autres fichiers du classeur s'il en existait
            ' ############################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' The working file is closed before the other files and before the user parameters are
            ' restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            '######################################################
            ' Restauration du fichier d'option de l'utilisateur
            '######################################################
            V2007.Excel.AssignedUnits.My.Component.TestComplete.RestoreParamUser(MyBase.Resources, Paths.SourceFilePath, pioUserParameters)

            '##################################################################################
            'fermeture des documents sauvegardé par le candidat et s'il y a lieu celui cliqué
            '##################################################################################
            oReadyState = V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            ' The parameters restored just above are the object PreInit stored; this final close
            ' covers files in the work and template folders, such as documents the candidate saved
            ' there.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ' Unexpected errors from any cleanup step are reported under the TestComplete number;
            ' steps after the failing one do not run.
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEx
        End Try

        ' Reached only when every cleanup step succeeded; the base TestComplete then runs.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        'Appel de la méthode de base pour compatibilité avec d'autres version de maquette V1 et supérieur
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Méthodes privés"

    ' ############################
    ' Fonction de vérification des données d'une cellule du document 
    ' ############################
    Private Function oCellC1Correct(ByVal ocell As Microsoft.Office.Interop.Excel.Range) As Boolean
        ' Returns False when the cell has no value or its text is empty, and True otherwise; for
        ' example a numeric 0 gives the text "0" and counts as filled.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "oCellC1Correct")
        Try
            ' The Nothing test must come before the ToString call below, which would throw on an
            ' empty cell.
            If ocell.Value Is Nothing Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "oCellC1Correct", "False")
                Return False
            End If

            If (ocell.Value.ToString = "") Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "oCellC1Correct", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "oCellC1Correct")
            Throw
        Catch ex As Exception
            ' Any failure while reading the cell is wrapped with the oCellC1Correct number, and
            ' Test's handler passes it on unchanged because it is already a
            ' WindowsApplicationException.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction oCellC1Correct du point : " & Me.GetType().ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4501_oCellC1Correct_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "oCellC1Correct")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "oCellC1Correct", "True")
        Return True
    End Function
#End Region

End Class
