Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
'------------------------------------------------------------------------------------------------------------------------------------------------
' Classe AU4x4822 hérite de Manager
'------------------------------------------------------------------------------------------------------------------------------------------------
''' <summary>
''' Assigned unit for one spreadsheet exercise. Its phases share state only through
''' pioUserParameters and the files placed under Paths.
''' </summary>
Friend Class AU4x4822
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    '------------------------------------------------------------------------------------------------------------------
    'Déclarations
    '------------------------------------------------------------------------------------------------------------------
    Private pioUserParameters As Tools.UserParameters

    Friend Enum enuExceptionNumber As Integer
        ' Les codes d'erreur sont définis pour chaque méthode de la IApplication
        AU4x4822_PreInit_Error = 2005766
        AU4x4822_Init_Error = 2005767
        AU4x4822_InitComplete_Error = 2005768
        AU4x4822_PreTest_Error = 2005769
        AU4x4822_Test_Error = 2005770
        AU4x4822_TestComplete_Error = 2005771
    End Enum


    '------------------------------------------------------------------------------------------------------------------
    'Propriétés
    '------------------------------------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Overloads Property Paths() As Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    '------------------------------------------------------------------------------------------------------------------
    'Méthodes
    '------------------------------------------------------------------------------------------------------------------
    '''___________________________________________________________________________________________________________________
    ''' <summary>
    ''' Cette opération est appelée avant l'ouverture de l'application et lors du
    ''' démarrage de la formation. Elle fermera toutes les applications ouvertes
    ''' et initialisera l'environnement Office.
    ''' </summary>
    ''' <returns><placeholder>
    ''' Retourne un état de préparation de l'application
    ''' </placeholder></returns>
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">
    ''' InnerException : <br/>
    ''' - <see cref="Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager.HtmlCorruptedApp"/><br/>
    ''' Erreur Inconnue : <see cref="enuExceptionNumber.AU4x4822_PreInit_Error"/><br/>
    ''' </exception>
    ''' <remarks>
    ''' La phase PreInit ne nécessit pas de fichiers spécifiques.
    ''' </remarks>
    '''___________________________________________________________________________________________________________________
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Tester que l'application (umlHtmlCorruptedApp) est valide.
            Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            Result = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ready state from IsValidApplication is returned as is, so CommonTasks and
            ' SaveParamUser are both skipped.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Result
            End If

            ' Actions Communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Sauvegarder les UserParameters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' WindowsApplicationException is rethrown unchanged so the error number set deeper
            ' is kept. Only other exceptions are wrapped below, and the same pattern repeats
            ' in every phase.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim Nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Nex.ErrorNumber = enuExceptionNumber.AU4x4822_PreInit_Error
            'Trace the Exception
            Trace.TraceError("Error : " & Nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Nex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'NB : valeur de retour de la ligne suivante définie par le concepteur
        Return MyBase.PreInit()
    End Function


    '''___________________________________________________________________________________________________________________
    ''' <summary>
    ''' Cette opération est appelée lors du démarrage de la formation.
    ''' </summary>
    ''' <returns>
    ''' Retourne un état de préparation de la classe
    ''' </returns>
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">
    ''' InnerException : <br/>
    ''' - <see cref="My.Component.FullPathToFileNotFound"/><br/>
    ''' - <see cref="ExceptionNumber.Params_File_Not_Found_Error"/><br/>
    ''' Erreur Inconnue : <see cref="enuExceptionNumber.AU4x4822_Init_Error"/><br/>
    ''' </exception>
    ''' <remarks>
    ''' Cette opération est appelée lors du démarrage de la formation :<br/>
    ''' - Copier le document lié à la formation de .../Rich Media/Media Plus!/Jalralor/Exercices/ dans Documents/Media Plus!.JALRALOR/Exercices.Media<br/>
    ''' - Ouvrir une instance Office<br/>
    ''' </remarks>
    '''___________________________________________________________________________________________________________________
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FicInfos As FileInfos
        Dim FoldInfos As FolderInfos
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Si on est ici c'est que la validité des variables est assurée durant la phase de PreInit()

            'Création d'un objet FolderInfos
            FoldInfos = New FolderInfos
            'Ajout dans currentFolderInfos du dossier source et du dossier destination
            FoldInfos.SourceFolder = Paths.SourceFilePath
            ' Me.Paths(Resources) calls the default member of Paths. PreTest rebuilds the same
            ' path with Paths.Item(Resources) and File_DestinationName_1. Both must keep
            ' resolving to the folder and name used here, or PreTest will not find the
            ' workbook Init opened.
            FoldInfos.DestinationFolder = Me.Paths(Resources)

            'Création d'un objet filesInfos puis l'ajout à la collection FilesInfosList
            FicInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldInfos.FileInfosList.Add(FicInfos)

            ' Copie du fichier Exercices dans le dossier de destination
            FileSystem.FileCopy(FoldInfos)

            ' Ouverture du Excel
            objWorkBook = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(FoldInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkBook.Activate()

            ' DisplayCommentIndicator is an application-wide setting, not a workbook one, so
            ' it affects every workbook open in this Excel instance.
            ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not objWorkBook Is Nothing Then
                ' ActiveWindow is the window of the workbook activated above, so maximizing
                ' must come after Activate.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tâches communes de fin d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Nex.ErrorNumber = enuExceptionNumber.AU4x4822_Init_Error
            'Trace the Exception
            Trace.TraceError("Error : " & Nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Nex
        Finally
            'Libération de la zone mémoire occupée par les objets
            'La clause finally est toujours exécutée
            objWorkBook = Nothing
            FicInfos = Nothing
            FoldInfos = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'NB : valeur de retour de la ligne reprend l'état de la ligne suivante.
        Return MyBase.Init()
    End Function

    '''___________________________________________________________________________________________________________________
    ''' <summary>
    ''' Création de la liaison à partir de cette phase
    ''' </summary>
    ''' <returns>Retourne un état de préparation sur l'application</returns>
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">
    ''' InnerException : <br/> 
    ''' Erreur Inconnue : <see cref="enuExceptionNumber.AU4x4822_InitComplete_Error"/><br/>
    ''' </exception>
    ''' <remarks>
    ''' Enregistrer le classeur actif s'il existe des classeurs ouverts<br/>
    ''' </remarks>  
    '''___________________________________________________________________________________________________________________
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' enregistre le classeur actif
            With ApplicationManager.Application
                ' The Count guard keeps ActiveWorkbook from being read when no workbook is
                ' open. Save writes whichever workbook is active, and nothing here checks that
                ' it is the exercise file.
                If .Workbooks.Count > 0 Then
                    .ActiveWorkbook.Save()
                End If
            End With

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Nex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Nex.ErrorNumber = enuExceptionNumber.AU4x4822_InitComplete_Error
            'Trace the Exception
            Trace.TraceError("Error : " & Nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Nex
        Finally
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'NB : valeur de retour reprend l'état retourné par la ligne suivante.
        Return MyBase.InitComplete

    End Function 'InitComplete

    '''___________________________________________________________________________________________________________________
    ''' <summary>
    ''' Cette opération est exécutée à chaque changement de page Internet server (page 1, 2, etc.).<br/>
    ''' </summary>
    ''' <returns>Retourne un état de préparation sur l'application</returns>
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">
    ''' InnerException : <br/>
    ''' - <see cref="My.Component.FullPathToFileNotFound"/><br/>
    ''' - <see cref="ExceptionNumber.Params_File_Not_Found_Error"/><br/>
    ''' Erreur Inconnue : <see cref="enuExceptionNumber.AU4x4822_PreTest_Error"/><br/>
    ''' </exception>
    ''' <remarks>
    ''' Vérifier que le fichier lié au test est bien ouvert<br/>
    ''' </remarks>  
    '''___________________________________________________________________________________________________________________
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Actions Communes
            Result = My.Component.PreTest.CommonTasks(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Excel is activated before IsInEditMode and the workbook checks run.
            ApplicationManager.Activate()

            ' Tâches communes à effectuer juste avant d'effectuer le test
            Result = My.Component.PreTest.IsInEditMode(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Prétraitement pour le testcomplete : récuperer le work book
            Result = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Path.GetFullPath(Path.Combine(Me.Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' Prétraitement pour le testcomplete : vérifier si le workbook de params de la formation  est masqué
            Result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            'vérifier que le workbook actif est bien le fichier de la formation
            Result = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' vérifie que le bon nombre de feuilles est présent dans le workbook
            Result = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' vérifie que le nom des feuilles est conforme
            Result = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, 0)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If

            ' vérifie que la checkbox existe avec le bon nom et appartient à la bonne feuille 
            Result = My.Component.PreTest.IsCheckBoxOK(Resources, objWorkbook, 1, 2)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Result
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Nex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Nex.ErrorNumber = enuExceptionNumber.AU4x4822_PreTest_Error
            'Trace the Exception
            Trace.TraceError("Error : " & Nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Nex
        Finally
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'NB : valeur de retour reprend l'état retourné par la ligne suivante.
        Return MyBase.PreTest
    End Function 'PreTest

    '''___________________________________________________________________________________________________________________
    ''' <summary>
    ''' Cette opération est l'opération principale de la classe. Elle test le travail de l'apprenant.
    ''' </summary>
    ''' <returns>
    ''' Retourne un état de préparation sur l'application
    ''' </returns>
    ''' <exception cref="Jalralor.Editions.Common.Exceptions.WindowsApplicationException">
    ''' InnerException : <br/>
    ''' - <see cref="My.Component.FullPathToFileNotFound"/><br/>
    ''' - <see cref="ExceptionNumber.Params_File_Not_Found_Error"/><br/>
    ''' Erreur Inconnue : <see cref="enuExceptionNumber.AU4x4822_Test_Error"/><br/>
    ''' </exception>
    ''' <remarks>
    ''' Tester que l'état des CheckBox correspond à la bonne réponse<br/>
    ''' </remarks>  
    '''___________________________________________________________________________________________________________________
    Public Overrides Function Test(ByRef Result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim checkboxControlFormat1 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim checkboxControlFormat2 As Microsoft.Office.Interop.Excel.ControlFormat = Nothing
        Dim i, j As Integer

        ' créer un nouvel objet résult
        Result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' récupérer le workbook de la formation
        objWorkbook = ApplicationManager.Application.ActiveWorkbook


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' récupérer la feuille 1
            objWorksheet = objWorkbook.Worksheets.Item(1)

            ' récupérer l'état de la checkbox 1
            checkboxControlFormat1 = objWorksheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") + "1").ControlFormat
            ' Each box's value is compared only against xlOff and xlOn below. Any other value
            ' falls into the Html_Response_B branch.
            i = checkboxControlFormat1.Value

            ' récupérer l'état de la checkbox 2
            checkboxControlFormat2 = objWorksheet.Shapes.Item(Resources.GetStringValue("QCMCheckBox") + "2").ControlFormat
            j = checkboxControlFormat2.Value

            ' vérifier selon la bonne réponse
            If i = Microsoft.Office.Interop.Excel.XlCheckBoxState.xlOff And j = Microsoft.Office.Interop.Excel.XlCheckBoxState.xlOff Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the boxes are not both off. Examples: 1 on and 2 off gives B,
            ' 1 on and 2 on gives B, 1 off and 2 mixed gives B. Only 1 off and 2 on falls
            ' through to the full score.
            If Not (i = Microsoft.Office.Interop.Excel.XlCheckBoxState.xlOff And j = Microsoft.Office.Interop.Excel.XlCheckBoxState.xlOn) Then
                Result.Score = 0
                Result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Result.Score = 100
            Result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim Nex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Nex.ErrorNumber = enuExceptionNumber.AU4x4822_Test_Error
            'Trace the Exception
            Trace.TraceError("Error : " & Nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Nex
        Finally
            objWorkbook = Nothing
            objWorksheet = Nothing
            checkboxControlFormat1 = Nothing
            checkboxControlFormat2 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on the full-score path. Score and message were already set above, and
        ' both wrong-answer branches return earlier.
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim Result As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches de fin communes à exécuter à la fin de la phase du test
            Result = My.Component.TestComplete.CommonTasks(Resources)
            ' Failure_Final is the only non-Ready state that also calls
            ' CloseAllFilesInJalralorFolders on Paths.Item(Resources) and
            ' Paths.TemplateFolder(Resources) before returning. If that call is not Ready, its
            ' state is returned in place of Failure_Final. Any other non-Ready state returns
            ' without that call.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If Result.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ResultCloseAllFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    ResultCloseAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If ResultCloseAllFiles.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ResultCloseAllFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If


            ' tâches de fin communes à exécuter seulement si l'éditeur est bien actif
            Result = My.Component.PreTest.IsInEditMode(Resources)
            ' Closing and restoring below run only while IsInEditMode reports Ready. Otherwise
            ' the phase returns with the workbook still open and the settings not restored.
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            ' fermer le workbook
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' fermer les autres classeur
            Result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

            ' restaurer les user params 
            My.Component.TestComplete.RestoreParamUser(Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' vérifier qu'il n'y a plus de workbooks
            Result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If Result.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Nex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Nex.ErrorNumber = enuExceptionNumber.AU4x4822_TestComplete_Error
            'Trace the Exception
            Trace.TraceError("Error : " & Nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Nex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'NB : valeur de retour reprend l'état retourné par la ligne suivante.
        Return MyBase.TestComplete()
    End Function 'TestComplete


End Class
