Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin

Friend Class AU4x4213

    Inherits Base.V1.AssignedUnit.Manager

#Region "Declarations des constantes et variables"

    ''' <summary>
    ''' One number per phase, 2005064 to 2005069. It is set only on exceptions wrapped in this
    ''' class; a WindowsApplicationException raised deeper keeps its own number because it is
    ''' rethrown unchanged.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4213_PreInit_Error = 2005064
        AU4x4213_Init_Error = 2005065
        AU4x4213_InitComplete_Error = 2005066
        AU4x4213_PreTest_Error = 2005067
        AU4x4213_Test_Error = 2005068
        AU4x4213_TestComplete_Error = 2005069
    End Enum

    ''' <summary>
    ''' Filled in PreInit and consumed by RestoreParamUser in TestComplete. It stays Nothing
    ''' when PreInit returned early because the running application was not the expected one.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Shadows Property Paths() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Global.Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Fonctions"

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim prsResult As Base.AssignedUnit.ReadyState
            'Test si l'application en cours d'exécution correspond avec celle attendue pour l'UP

            prsResult = My.Component.PreInit.IsValidApplication(Resources)
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                ' Returning here skips the cleanup and the saving of user parameters, so
                ' pioUserParameters is not set.
                Return prsResult
            End If

            'Préparation du test pour nettoyer les applications et les fichiers
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde les premières unités de clic des outils pour les restorer dans TestComplete
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch errApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrown as is so the inner error number and message are kept; only other
            ' exceptions are wrapped below.
            Throw
        Catch ex As Exception
            Dim errApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            errApp.ErrorNumber = enuExceptionNumber.AU4x4213_PreInit_Error
            Trace.TraceError("Error : " + errApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw errApp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' This is reached only when the application check passed and the user parameters were
        ' saved; the final state comes from the base class.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim fisFileCopy As Base.Component.FileInfos
        Dim fosFolderCopy As Base.Component.FolderInfos
        ' The workbook stays open in Excel after Init returns. Clearing this variable in
        ' Finally only drops the reference held here.
        Dim wkbDocument As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            'Copie les fichiers sources vers le dossier de travail 
            fosFolderCopy = New Base.Component.FolderInfos()
            fosFolderCopy.SourceFolder = Paths.SourceFilePath
            ' PreTest later looks for the file under Paths(Resources) with
            ' File_DestinationName_1, so the copy target, the opened path and the checked path
            ' must stay the same.
            fosFolderCopy.DestinationFolder = Paths(Resources)

            fisFileCopy = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            fosFolderCopy.FileInfosList.Add(fisFileCopy)

            ' The file must be copied before Workbooks.Open below, which opens the copy in the
            ' working folder and never the source file.
            Base.Component.FileSystem.FileCopy(fosFolderCopy)

            'Ouvrir le fichier à l'aide du Workbook dans le dossier de travail
            wkbDocument = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(fosFolderCopy.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            'Mise au premier plan de Excel
            wkbDocument.Activate()

            'masquer les indicateurs de commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'agrandir la fenetre
            If (wkbDocument IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'tache de fin d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch errApp As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            'Si une erreur système est interceptée, créer une erreur applicative
            Dim errApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            errApp.ErrorNumber = enuExceptionNumber.AU4x4213_Init_Error

            'Création dans le journal de trace
            Trace.TraceError("Error : " & errApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw errApp

        Finally

            'Destruction des objets instanciés
            wkbDocument = Nothing

            'Destruction des objets instanciés
            fisFileCopy = Nothing
            fosFolderCopy = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' This is reached only when the copy, the open and FinalTasks all completed without an
        ' exception.
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            'enregistrer les documents qui sont ouverts
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The count check skips the save when no workbook is open. It saves whichever
                ' workbook is active, which after Init is the exercise copy opened and
                ' activated there.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch errApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Si une erreur système est interceptée, créer une erreur applicative
            Dim errApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            errApp.ErrorNumber = enuExceptionNumber.AU4x4213_InitComplete_Error
            'Création dans le journal de trace
            Trace.TraceError("Error : " & errApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw errApp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim prsResult As Base.AssignedUnit.ReadyState
        Dim wkbDocument As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'Verification de la ligne de commandes (/test)
            prsResult = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in order and stop at the first non-Ok state, so the
            ' workbook-based checks below run only after the command line, edit mode and file
            ' checks passed.
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'Vérifie si l'application est active et si oui la met au premier plan
            My.Component.ApplicationManager.Activate()

            'TEST 1 : Verification si l'application n'est pas en cours d'édition
            prsResult = My.Component.PreTest.IsInEditMode(Resources)
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 2 : Est-ce que le fichier existe ?
            prsResult = My.Component.PreTest.GetWorkBook(Resources, wkbDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 3 : Nom du fichier doit être NON masqué
            prsResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 4 : Est-ce que le fichier est le document actif ?
            prsResult = My.Component.PreTest.IsWorkBookActive(Resources, wkbDocument)
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 5 : Vérification du nombre de feuilles
            prsResult = My.Component.PreTest.IsSheetNumberOK(Resources, wkbDocument)
            ' This runs before the per-sheet checks, which address sheets 1 to 4 by 1-based
            ' position together with a cell address.
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 4 : Vérification du nom de la première feuille
            prsResult = My.Component.PreTest.IsSheetsNameOK(Resources, wkbDocument, 1)
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If


            'TEST 5 : cellule E12 contient le texte : Mes reproches par rapport à la campagne de sensibilisation sont les suivants.
            prsResult = My.Component.PreTest.IsCommentOK(Resources, wkbDocument, 1, "E12")
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 6 : cellule L11 contient le texte : Mes préconisations concernent la création d'une nouvelle campagne qui sera axées sur l'ergonomie et l’interaction humain-machine au sein de l'entreprise.
            prsResult = My.Component.PreTest.IsCommentOK(Resources, wkbDocument, 1, "L11")
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 7 : cellule D11 contient le texte : Il est nécessaire absolument de faire de l'ergonomie pour travailler correctement au sein de la formation militaire.
            prsResult = My.Component.PreTest.IsCommentOK(Resources, wkbDocument, 2, "D11")
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 8 : cellule D11 contient le texte : Pourquoi volé le matériel d’entraînement déjà à disposition dans le bureau ordinaire?
            prsResult = My.Component.PreTest.IsCommentOK(Resources, wkbDocument, 3, "D11")
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

            'TEST 9 : cellule D11 contient le texte : Le projet est estimé très complexe à réaliser. 
            prsResult = My.Component.PreTest.IsCommentOK(Resources, wkbDocument, 4, "D11")
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return prsResult
            End If

        Catch errApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim errApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            errApp.ErrorNumber = enuExceptionNumber.AU4x4213_PreTest_Error
            Trace.TraceError("Error : " & errApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw errApp

        Finally
            'Destruction des objets
            wkbDocument = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' This is reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim wksSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim wkbDocument As Microsoft.Office.Interop.Excel.Workbook = Nothing

        result = New Interfaces.AssignedUnit.Result()
        ' This is taken outside the Try and relies on the exercise copy being the active
        ' workbook, which PreTest checks before Test runs. If no workbook is active, the
        ' failure shows at the sheet access inside the Try and is wrapped as a Test error.
        wkbDocument = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The first sheet is fetched by 1-based position. A chart sheet in that slot fails the
        ' Worksheet cast and surfaces as AU4x4213_Test_Error.
        Try

            'Récupération de la première feuille
            wksSheet = CType(wkbDocument.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Vérifier le nom de la première feuille puis la couleur de son onglet
            If wksSheet.Name.ToLower <> Resources.GetStringValue("Var_SheetName1") Then
                ' Only the sheet name is lowercased before comparing, not the Var_SheetName1
                ' value, so that value must be stored in lowercase or no sheet can ever match.
                ' A mismatch scores 0 with response A, and the tab colour is then not checked.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' Ok here means the test ran, not that the user passed. The grade travels in
                ' result, and the Finally block still clears the references.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' Only xlColorIndexNone counts as an uncoloured tab. Any other index passes,
                ' so any colour the user picks scores. This check runs only after the sheet
                ' name matched.
                If wksSheet.Tab.ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                    'aucune couleur
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'Format Ok
            result.Score = 100
            ' Score 100 is reached only when both the name check and the tab colour check
            ' passed.
            result.Message = Resources.HtmlWellDone

        Catch errApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim errApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            errApp.ErrorNumber = enuExceptionNumber.AU4x4213_Test_Error
            Trace.TraceError("Error : " & errApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw errApp
        Finally

            wkbDocument = Nothing
            wksSheet = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim prsResult As Base.AssignedUnit.ReadyState

            'Verification de la ligne de commandes (/testcomplete)
            prsResult = My.Component.TestComplete.CommonTasks(Resources)
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the No state triggers removal of the files in the working folders
                ' before returning. Any other non-Ok state returns without cleanup.
                If prsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Sort en erreur si on n'a pas récupérer les bons paramètres
                    Dim prsResultError As Base.AssignedUnit.ReadyState

                    ' If this cleanup fails, its own state is returned instead of the No state
                    ' from CommonTasks.
                    prsResultError = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If prsResultError.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return prsResultError
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return prsResult
            End If

            'Verification si l'application n'est pas en cours d'édition
            prsResult = My.Component.PreTest.IsInEditMode(Resources)
            ' This stops before anything is closed while a cell is still being edited, so the
            ' working file is left untouched.
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return prsResult
            End If

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autres fichiers ouverts
            prsResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' At this point the working file is already closed, so a failure here leaves it
            ' closed but the user parameters not yet restored.
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return prsResult
            End If

            'Restore la configuration de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Supprimer tous les fichiers créés dans le dossier personnel
            prsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This runs after RestoreParamUser, so the settings are already back when file
            ' deletion fails and its state is returned.
            If prsResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return prsResult
            End If

        Catch errApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim errApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            errApp.ErrorNumber = enuExceptionNumber.AU4x4213_TestComplete_Error
            Trace.TraceError("Error : " & errApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw errApp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' This is reached only when every closing and cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
