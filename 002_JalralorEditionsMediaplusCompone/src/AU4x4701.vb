#Region " Imports "
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
#End Region

''' <summary>
''' Grading unit for one spreadsheet exercise. Each phase override returns the base class result
''' only after its own steps succeed, and returns a non-Ok ReadyState early otherwise.
''' </summary>
Class AU4x4701
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    'Variables de classe
    Private pioUserParameters As Tools.UserParameters

#Region "Enumérations"

    ''' <summary>
    ''' Each lifecycle phase has its own error number, so a logged failure identifies the phase
    ''' that raised it. The values must stay distinct.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4701_PreInit_Error = 2005527
        AU4x4701_Init_Error = 2005528
        AU4x4701_InitComplete_Error = 2005529
        AU4x4701_PreTest_Error = 2005530
        AU4x4701_Test_Error = 2005531
        AU4x4701_TestComplete_Error = 2005532
    End Enum

#End Region

#Region "Declarations"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Reads the base field pioPaths as this component's Paths type. The setter writes
            ' to that same field, so both views stay in sync.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "PreInit"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Contrôle de la version de l'application interdite.
            Dim nudReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If nudReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return nudReadyState
            End If

            'Les tâches communes sont exécutées.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' On sauvegarde les informations sur Excel
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim neAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            neAppException.ErrorNumber = enuExceptionNumber.AU4x4701_PreInit_Error
            Trace.TraceError("Error : " & neAppException.ToString())
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw neAppException
        End Try

        'Trace fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Only reached when the application check passed and the user settings were saved.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim nopFilesInfosToCopy As FileInfos
        Dim nopFoldersInfos As FolderInfos
        Dim nopWkBook As Workbook = Nothing


        'Trace début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            'Instantiation de la structure de copie de répertoire.
            nopFoldersInfos = New FolderInfos
            nopFoldersInfos.SourceFolder = CType(Paths.SourceFilePath, String)
            nopFoldersInfos.DestinationFolder = CType(Paths(Resources), String)

            nopFilesInfosToCopy = New FileInfos(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            nopFoldersInfos.FileInfosList.Add(nopFilesInfosToCopy)

            ' The copy must happen before Open, because the workbook is opened from the
            ' destination folder under File_DestinationName_1. PreTest looks the workbook up
            ' under that same name.
            Client.Plugin.Base.Component.FileSystem.FileCopy(nopFoldersInfos)

            'Récupération du wkBook
            nopWkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(nopFoldersInfos.DestinationFolder, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' ActiveWindow belongs to the active workbook, so activation must come first for
            ' the maximize below to apply to the exercise file.
            nopWkBook.Activate()
            ' This is an application-wide Excel setting, not a per-workbook one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            If nopWkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Les tâches d'initialisation finales sont exécutées.
            My.Component.Init.FinalTasks(Resources, CType(Paths.SourceFilePath, String), Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim neAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            neAppException.ErrorNumber = enuExceptionNumber.AU4x4701_Init_Error
            Trace.TraceError("Error : " & neAppException.ToString())
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw neAppException
        Finally
            ' Only the local references are dropped. The workbook stays open for the trainee
            ' to work in.
            nopWkBook = Nothing
            nopFilesInfosToCopy = Nothing
            nopFoldersInfos = Nothing
        End Try

        'Trace fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' ActiveWorkbook is Nothing when no workbook is open, so Save is only attempted
            ' when at least one workbook exists.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As WindowsApplicationException
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim neAppException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            neAppException.ErrorNumber = enuExceptionNumber.AU4x4701_InitComplete_Error
            Trace.TraceError("Error : " & neAppException.ToString())
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw neAppException
        End Try

        'Trace fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim nopReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim nopWorkBook As Workbook = Nothing
        Dim nomCellstoCommentToCheck(,) As Object

        'Trace début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            'Les tâches du pré-test communes sont exécutées.
            nopReadyState = My.Component.PreTest.CommonTasks(Resources)
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If


            'Redonne le focus à l'application
            My.Component.ApplicationManager.Activate()

            'Regarde si l'application n'est pas en mode édition de cellule.
            nopReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le classeur de travail est récupéré.
            nopReadyState = My.Component.PreTest.GetWorkBook(Resources, nopWorkBook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le classeur n'est pas caché.
            nopReadyState = My.Component.PreTest.IsWorkBookHide(Resources, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le classeur est actif.
            nopReadyState = My.Component.PreTest.IsWorkBookActive(Resources, nopWorkBook)
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le nombre de feuilles est correct.
            nopReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, nopWorkBook)
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le nom des feuilles est correct.
            nopReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, nopWorkBook, CType(0, Integer))
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'indexWorkSheet du Tuple
            'nomCellule du Tuple
            nomCellstoCommentToCheck = New Object(,) {{2, "A33"}}
            'Les cellules et libellés demandés sont corrects
            nopReadyState = My.Component.PreTest.IsValidCell(Resources, nopWorkBook, nomCellstoCommentToCheck)
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le commentaire des résultats est correct.
            nopReadyState = My.Component.PreTest.IsCommentOK(Resources, nopWorkBook, CType(1, Integer), CType("D8", String))
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le commentaire de la formule de lookup est correct.
            nopReadyState = My.Component.PreTest.IsCommentOK(Resources, nopWorkBook, CType(2, Integer), CType("K84", String))
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If

            'Le commentaire de la première formule est correct.
            nopReadyState = My.Component.PreTest.IsCommentOK(Resources, nopWorkBook, CType(3, Integer), CType("G21", String))
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return nopReadyState
            End If


        Catch ex As WindowsApplicationException
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim neAppException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            neAppException.ErrorNumber = enuExceptionNumber.AU4x4701_PreTest_Error
            Trace.TraceError("Error : " & neAppException.ToString())
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw neAppException
        Finally
            nopWorkBook = Nothing
        End Try

        'Trace fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Grades only sheet 2, cell A33. The cell must hold a formula whose result is a
        ' four-character code with an uppercase start equal to Var_FirstUpLetters and an end
        ' equal to Var_LastLetters.
        Dim nopChoiceOfCustomer As Range = Nothing
        Dim nopWorkBook As Workbook = Nothing
        Dim nopCurrentWks As Worksheet = Nothing

        Dim npCommon As New Tools.Common

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Initialise le classeur de travail
        nopWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook


        'Initialise la feuille de calcul : Sheets(2)
        nopCurrentWks = CType(nopWorkBook.Sheets(2), Worksheet)
        nopCurrentWks.Activate()

        'Trace début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' choix du client
            nopChoiceOfCustomer = nopCurrentWks.Range("A33")

            ' code client non saisi
            If nopChoiceOfCustomer.Formula.ToString = "" Then
                ' A wrong answer is still a completed test: the score is 0 and the ReadyState
                ' stays Ok. Only exceptions signal a failure of the grading itself.
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This must come before any Value.ToString call below, because ToString on Nothing
            ' would throw and be wrapped as AU4x4701_Test_Error instead of being graded.
            If nopChoiceOfCustomer.Value Is Nothing Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If npCommon.isErrorFormula(nopChoiceOfCustomer, Resources) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_F")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le client n'est pas a quatre caractère
            If nopChoiceOfCustomer.Value.ToString.Length <> 4 Or Left(nopChoiceOfCustomer.Formula.ToString, 1) <> "=" Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' les 2 premières lettres du code client ne sont pas en majuscule
            If Left(nopChoiceOfCustomer.Value.ToString, 2).ToUpper <> Left(nopChoiceOfCustomer.Value.ToString, 2) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' le début du client incorrect
            If Left(nopChoiceOfCustomer.Value.ToString, 2) <> CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_FirstUpLetters") Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_D")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' la fin du client incorrecte
            If Right(nopChoiceOfCustomer.Value.ToString, 2) <> CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_LastLetters") Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_E")
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Only reached when every rule above passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim neAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            neAppException.ErrorNumber = enuExceptionNumber.AU4x4701_Test_Error
            Trace.TraceError("Error : " & neAppException.ToString())
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw neAppException
        Finally
            nopWorkBook = Nothing
            nopCurrentWks = Nothing
            nopChoiceOfCustomer = Nothing
            npCommon = Nothing
        End Try

        'Trace fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region


#Region "TestComplete"
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Trace début de la méthode.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Les tâches de la méthode TestComplete communes sont exécutées.
            Dim nopReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)


            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Ferme tous les classeurs ouverts dans les dossiers de travail et de modèles
                If nopReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim nopReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Paths(Resources), String), CType(Paths.TemplateFolder(Resources), String), Resources)
                    If nopReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace fin de la méthode.
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return nopReadyState2
                    End If
                End If

                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return nopReadyState

            End If

            'Vérifie que l'application n'est pas en mode édition (si le classeur est maximisé par exemple)
            nopReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return nopReadyState
            End If


            'Ferme les classeurs sans enregistrement
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les classeurs qui ne sont pas accessible
            nopReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return nopReadyState
            End If


            'Restitue les informations : Excel
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Ferme tous les classeurs ouverts dans les dossiers de travail et de modèles
            nopReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Paths(Resources), String), CType(Paths.TemplateFolder(Resources), String), Resources)


            If nopReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace fin de la méthode.
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return nopReadyState
            End If

        Catch ex As WindowsApplicationException
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim neAppException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            neAppException.ErrorNumber = enuExceptionNumber.AU4x4701_TestComplete_Error
            Trace.TraceError("Error : " & neAppException.ToString())
            'Trace fin de la méthode.
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw neAppException
        End Try

        'Trace fin de la méthode.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
