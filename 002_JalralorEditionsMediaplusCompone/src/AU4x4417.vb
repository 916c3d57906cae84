' Runs one Excel exercise through the host's lifecycle phases, each overriding the base manager
' and returning a ReadyState. PreInit checks the application and saves the user's parameters into
' pioUserParameters, and TestComplete restores them from that field near the end of the run, so
' that field links the first and last phases. Init copies the source workbook into the working
' folder, opens the copy and prepares the window, and InitComplete saves it. PreTest runs a fixed
' chain of checks that stops at the first non-Ok state, and Test scores the first sheet's named
' text box as 0 or 100. In every phase, exceptions other than WindowsApplicationException are
' wrapped with that phase's error number, and the base method is called only when the phase ends
' normally.
Imports System.IO

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x4417
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


#Region " Types "
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per lifecycle phase, so the phase that failed
    ''' can be told from the number alone.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4417_PreInit_Error = 2005317
        AU4x4417_Init_Error = 2005318
        AU4x4417_InitComplete_Error = 2005319
        AU4x4417_PreTest_Error = 2005320
        AU4x4417_Test_Error = 2005321
        AU4x4417_TestComplete_Error = 2005322
    End Enum
#End Region

#Region " Interfaces des propriétés "
    '********************************
    '** INTERFACES DES PROPRIETES ***
    '********************************
    'Renvoi le Guid de la classe
    Public Overrides ReadOnly Property Guid() As System.Guid

    'Renvoi les chemins du composant
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' The base field pioPaths is cast to the Excel component Paths type on each read, so
            ' an object of an incompatible type stored there makes this getter throw
            ' InvalidCastException.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Déclaration des objets privés "
    '**********************************
    '** DECLARATION DES OBJETS PRIVES *
    '**********************************
    Private pioUserParameters As Tools.UserParameters
#End Region


#Region " Methodes surchargées de la classe de base "

#Region " PreInit "
    ''' <summary>
    ''' Returns early with the application check's own state, or else saves the user parameters and
    ''' defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Vérifie que l'application est prête
            Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state is handed back unchanged, so the base PreInit is skipped and
            ' pioUserParameters is not assigned in this run.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If

            'Sauvegarde les paramètres utilisateur
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' This is the value TestComplete passes to RestoreParamUser, and both calls receive
            ' the same SourceFilePath.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrowing a WindowsApplicationException as is keeps the error number set where it
            ' was raised, instead of replacing it with the PreInit number.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so callers only have to catch that one type.
            Dim MediaplusException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            MediaplusException.ErrorNumber = enuExceptionNumber.AU4x4417_PreInit_Error
            Trace.TraceError("Error : " & MediaplusException.ToString)
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw MediaplusException
        Finally

        End Try
        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'On attend l'initialisation complète
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim classicWorkBook As ExcelInterop.Workbook = Nothing
        Dim sourceFolderInfos As FolderInfos
        Dim sourceFileInfos As FileInfos
        Try
            ' The copy is described as one folder pair: the source is SourceFilePath and the
            ' destination is Paths.Item(Resources).
            sourceFolderInfos = New FolderInfos
            'Copie les fichiers sources dans l'environnement de travail de l'éditions.
            sourceFolderInfos.SourceFolder = Paths.SourceFilePath
            sourceFolderInfos.DestinationFolder = Paths.Item(Me.Resources)

            ' A single file is copied, renamed from the File_SourceName_1 resource to
            ' File_DestinationName_1, so every later phase looks for the destination name.
            sourceFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            sourceFolderInfos.FileInfosList.Add(sourceFileInfos)

            'Copie des fichiers dans l'environnement de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFolderInfos)

            ' The copy in the working folder is opened, not the source file. PreTest rebuilds this
            ' same path from Paths(Resources) and File_DestinationName_1 to find it again.
            classicWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(sourceFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the workbook makes ActiveWindow on the maximize step refer to it, and
            ' lets Test reach it through ActiveWorkbook.
            classicWorkBook.Activate()

            'Force la visibilité des commentaires à aucun
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            'Agrandit la fenêtre
            If Not classicWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Effectue les tâches communes en fin d'init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim MediaplusException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MediaplusException.ErrorNumber = enuExceptionNumber.AU4x4417_Init_Error
            Trace.TraceError("Error : " & MediaplusException.ToString)
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw MediaplusException
        Finally
            ' Only the local references are cleared here. The workbook itself stays open in Excel
            ' for the later phases.
            classicWorkBook = Nothing
            sourceFileInfos = Nothing
            sourceFolderInfos = Nothing
        End Try
        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when every step above finished without an exception.
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Saves the active workbook when at least one workbook is open. When none is open it does
    ''' nothing and still returns the base state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'sauvegarde
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim MediaplusException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MediaplusException.ErrorNumber = enuExceptionNumber.AU4x4417_InitComplete_Error
            Trace.TraceError("Error : " & MediaplusException.ToString)
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw MediaplusException
        End Try
        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' The checks run in a fixed order, and each one only runs after every earlier one has returned
    ''' Ok.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing and is passed to GetWorkBook before any check that reads it.
        Dim excelWorkBook As ExcelInterop.Workbook = Nothing

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Valide l'environnement de travail
            retour = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The first non-Ok state is returned as it is. The remaining checks do not run and the
            ' base PreTest is skipped.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Affichage du moniteur
            My.Component.ApplicationManager.Activate()

            'On test s'il n'y a pas une édition en cours
            retour = My.Component.PreTest.IsInEditMode(Me.Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Récupère le document Excel. s'il n'est pas chargé, il est ouvert et  chargé.
            retour = My.Component.PreTest.GetWorkBook(Me.Resources, excelWorkBook, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'On vérifie s'il y a aucune fenêtre masquée
            retour = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'S'il n'y a pas de fichier actif, on sort
            retour = My.Component.PreTest.IsWorkBookActive(Me.Resources, excelWorkBook)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Vérifie le nombre de feuilles
            retour = My.Component.PreTest.IsSheetNumberOK(Me.Resources, excelWorkBook)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Vérifie les noms
            retour = My.Component.PreTest.IsSheetsNameOK(Me.Resources, excelWorkBook, 0)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Vérifie le commentaire 
            retour = My.Component.PreTest.IsCommentOK(Me.Resources, excelWorkBook, 1, "I9")
            ' Sheet index 1 and the cell address "I9" are passed to IsCommentOK, so the comment is
            ' checked at that one cell on that sheet.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            'Vérifie la zone de texte
            retour = My.Component.PreTest.IsTextBoxOK(Me.Resources, excelWorkBook, 1)
            ' The text box check also targets sheet index 1, the sheet that Test reads the shape
            ' from.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MediaplusException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            MediaplusException.ErrorNumber = enuExceptionNumber.AU4x4417_PreTest_Error
            Trace.TraceError("Error : " & MediaplusException.ToString)
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw MediaplusException
        Finally
            ' Clears only the local reference. The workbook stays open for Test.
            excelWorkBook = Nothing
        End Try

        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all eight checks returned Ok.
        Return MyBase.PreTest
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' The score, not the ReadyState, carries the outcome: every scored path returns Ok, and only
    ''' unexpected errors throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Result is replaced before the Try, so the caller holds a new empty Result even when a
        ' later step throws. ActiveWorkbook is also read before the Try, so an exception from that
        ' read is not given the Test error number.
        Dim excelWorkBook As ExcelInterop.Workbook = Nothing
        Dim excelWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim excelShape As ExcelInterop.Shape = Nothing
        Dim effectType As Integer
        'Initalise le résultat à vide
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        'Récupère le classeur actif
        excelWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Sheets(1) is the first sheet, as Excel collections start at 1. The shape is looked
            ' up by the name held in the Var_NameTextBox resource.
            excelWorkSheet = excelWorkBook.Sheets(1)
            ' When no shape has that name, Shapes.Item throws and the outer handler wraps the
            ' error as a Test error, so no score is given.
            excelShape = excelWorkSheet.Shapes.Item(Me.Resources.GetStringValue("Var_NameTextBox"))

            ' Any exception while reading PresetShape is treated as a wrong answer: score 0 with
            ' Html_Response_A, returned as Ok instead of being thrown.
            Try
                effectType = excelShape.TextEffect.PresetShape
            Catch ex As Exception
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' Only the exact value 40 passes. For example, 40 gives a score of 100 with
            ' HtmlWellDone, while any other value gives 0 with Html_Response_B.
            If effectType <> 40 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim MediaplusException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            MediaplusException.ErrorNumber = enuExceptionNumber.AU4x4417_Test_Error
            Trace.TraceError("Error : " & MediaplusException.ToString)
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw MediaplusException
        Finally
            ' Clears only the local COM references. Nothing is closed here.
            excelWorkBook = Nothing
            excelWorkSheet = Nothing
            excelShape = Nothing
        End Try
        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test does not call a base Test, and returns Ok after a passing score.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Closes the exercise files, restores the saved user parameters and cleans the working
    ''' folders, stopping at the first step that does not return Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim retour As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Valide l'environnement de travail
            retour = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not Ok, its state is returned. A None state first triggers
            ' folder cleanup, and if that cleanup fails its state is returned instead. Other
            ' non-Ok states skip the cleanup.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If retour.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim returnTemp As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If returnTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnTemp
                    End If
                End If
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            'On test s'il n'y a pas une édition en cours
            retour = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Uses the same edit-mode check as PreTest, so nothing is closed while Excel is still
            ' editing.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            ' Ferme les fichiers
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' CloseWorkingFile has just been called with index 1 and its result is not checked.
            ' Only CloseOtherFiles can stop the phase at this point.
            retour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            ' Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'Supprime les fichiers du dossier à la fin de l'exercice
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' User parameters are restored from the value saved in PreInit before the working and
            ' template folders are cleaned, and only a failed cleanup returns early.
            If retour.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim MediaplusException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            MediaplusException.ErrorNumber = enuExceptionNumber.AU4x4417_TestComplete_Error
            Trace.TraceError("Error : " & MediaplusException.ToString)
            'Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw MediaplusException
        End Try
        'Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        ' The base TestComplete runs only after every close, restore and cleanup step returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

End Class
