Option Explicit On
Option Infer Off

Imports System
Imports System.IO
Imports System.Diagnostics
Imports xl = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports com = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports uutools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Friend Class AU4x4112
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


#Region "Déclaration des variables privées"
    ''' <summary>
    ''' This is filled by PreInit and read back by TestComplete, so both phases must run on the
    ''' same instance.
    ''' </summary>
    Private pioUserParameters As uutools.UserParameters
    ''' <summary>
    ''' isErrorFormula is used to detect whether E5 evaluates to an Excel error.
    ''' </summary>
    Private pioCommon As New uutools.Common
#End Region
    Public Sub New()

    End Sub

#Region " IAssignedUnit Implementation "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

    ''' <summary>
    ''' This shadows the base property and casts the shared pioPaths to com.Paths. The cast
    ''' throws if the base holds a Paths of another type.
    ''' </summary>
    Protected Shadows Property Paths() As com.Paths
        Get
            Return CType(pioPaths, com.Paths)
        End Get
        Set(ByVal value As com.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Pré-Initialisation du contexte de l'unité assignée. L'idée à ce niveau est de vérifier que l'unité assignée est exécutable.
    ''' </summary>
    ''' <returns>Un ReadyState indiquant si l'exécution de l'unité assignée peut démarrer ou non</returns>
    ''' <remarks>.</remarks>
    Public Overrides Function PreInit() As ReadyState

        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Verif que l'application OFFICE cible est compatible avec le système
            Dim oReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Only Ok lets a phase continue. Any other state goes back unchanged to
            ' the caller, and the trace is closed first on every exit path.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            'Fermeture de processus et vérif si la version OS est supportée
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            'Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the error number for this phase and logged
            ' before it is thrown.
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_PreInit_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsAppEx
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Initialisation du contexte de l'unité assignée. C'est ici que nous allons initialiser nos variables privées et les propriétés de notre classe.
    ''' </summary>
    ''' <returns>Retourne un ReadyState indiquant si l'exécution de l'unité assignée peut continuer ou non.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim oDestination As FolderInfos = Nothing
        Dim ofile As FileInfos = Nothing
        Dim oWorkBook As xl.Workbook = Nothing

        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'On copie le fichier source dans le dossier personnel
            oDestination = New FolderInfos
            oDestination.SourceFolder = Paths.SourceFilePath
            oDestination.DestinationFolder = Paths(Resources)
            ofile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oDestination.FileInfosList.Add(ofile)
            FileSystem.FileCopy(oDestination)

            ' The opened path must be built from the same folder and File_DestinationName_1
            ' used for the copy. PreTest looks the workbook up by that same combined path.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oDestination.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            oWorkBook.Activate()
            ' DisplayCommentIndicator is an Excel application setting, not a workbook setting,
            ' so it affects every open workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = xl.XlCommentDisplayMode.xlNoIndicator
            If oWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = xl.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_Init_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsAppEx
        Finally
            oWorkBook = Nothing
            ofile = Nothing
            oDestination = Nothing
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Finalisation du contexte d'exécution de l'unité assignée
    ''' </summary>
    ''' <returns>Retourne un ReadyState indiquant si l'exécution de l'unité assignée doit être interrompue ou non</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Sauvegarde du classeur
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsAppEx
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré-Test du contexte d'exécution de l'unité assignée
    ''' </summary>
    ''' <returns>Retourne un ReadyState indiquant si l'exécution de l'unité assignée peut continuer ou non.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oReadyState As ReadyState
        Dim oWorkBook As xl.Workbook = Nothing

        Try
            'Cette étape permet de charger les informations liées au bilan CDT en cours et de vérifier si certains
            'éléments sont toujours valides : processus installé ouvert, tests unitaires, activités
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            My.Component.ApplicationManager.Activate()
            'Vérification si le document est ouvert
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le fichier cible est ouvert
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le fichier n'est pas caché
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le fichier est actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le nombre de feuille du fichier est le même que celui du corrigé
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le nom des feuilles est le même que celui du corrigé
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le commentaire en D11 de la feuille 1 est le même que celui du corrigé
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérification si le commentaire en D11 de la feuille 2 est le même que celui du corrigé
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_PreTest_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsAppEx
        Finally
            oWorkBook = Nothing
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Test du contexte d'exécution de l'unité assignée
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>Retourne un ReadyState indiquant si l'exécution de l'unité assignée peut continuer ou non.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim oWorkBook As xl.Workbook = Nothing
        Dim oSheet As xl.Worksheet = Nothing
        ' The caller always receives a fresh Result, even when an exception is thrown later.
        result = New Result

        ' This reads whatever workbook is active rather than the path. It relies on PreTest
        ' having confirmed that the copied file is open, visible and active.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            Dim oApp As xl.Application = My.Component.ApplicationManager.Application
            ' Sheets is 1-based. If the first sheet is a chart, CType throws, and the error is
            ' reported as AU4x4112_Test_Error.
            oSheet = CType(oWorkBook.Sheets(1), xl.Worksheet)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "")
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
            'Début des vérification du contenu de E5
            If Not CheckE5Content(result, oSheet) Then Return New ReadyState(ReadyState.EnuReadyState.Ok)
            oApp = Nothing
            ' The score of 100 is reached only when every check in CheckE5Content has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_Test_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsAppEx
        Finally
            oWorkBook = Nothing
            oSheet = Nothing
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Teste complete du contexte d'exécution de l'unité assignée
    ''' </summary>
    ''' <returns>Retourne un ReadyState indiquant si l'exécution de l'unité assignée peut continuer ou non.</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Cette étape reporte le test de résultat dans le bilan et ferme les documents liés si c'est nécessaire
            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, the exercise files are closed before returning.
                ' If that close fails, its state is returned instead of the CommonTasks state.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oClose
                    End If
                End If
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            'Vérification si le document est ouvert
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Le test terminé on peut fermer les fichiers de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Vérification des autres fichiers ouvert
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsAppEx
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Vérification du contenu de la cellule E5
    ''' </summary>
    ''' <param name="result"></param>
    ''' <param name="sheet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckE5Content(ByRef result As Result, ByVal sheet As xl.Worksheet) As Boolean
        uutools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckE5Content")
        ' Despite the A5 name, this range is always E5.
        Dim oA5Range As xl.Range = Nothing
        Dim oStyle As xl.Style = Nothing

        Try
            oA5Range = sheet.Range("E5")
            'Vérification si la cellule E5 est vide alors erreur
            If oA5Range.Text.ToString = "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "Html_Response_A")
                Return False
            ElseIf Not CBool(oA5Range.HasFormula) Then
                'Vérification que la cellule E5 ne contient pas une constante
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "Html_Response_B")
                Return False
            ElseIf pioCommon.isErrorFormula(oA5Range, Resources) Then
                'Vérification si la cellule E5 contient une formule renvoyant une erreur
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "Html_Response_C")
                Return False
            End If
            Dim sFormula As String = oA5Range.Formula.ToString
            ' Using And rather than AndAlso evaluates both sides, which is harmless here. The
            ' cell is accepted if its formula equals either Var_A5Formula or
            ' Var_A5FormulaReverse. Range.Formula gives the A1-style, non-localised text, so
            ' both resources must be written in that form.
            If Not (sFormula = Resources.GetStringValue("Var_A5Formula")) _
                        And Not (sFormula = Resources.GetStringValue("Var_A5FormulaReverse")) Then
                'Vérification si la cellule E5 ne contient pas la bonne formule
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "Html_Response_D")
                Return False
            End If
            oStyle = CType(oA5Range.Style, xl.Style)
            ' This fails only when both tests miss, so a cell passes if either its named style
            ' equals Var_A5Style or its number format contains Var_A5Format anywhere. InStr is
            ' 1-based and returns 0 when the text is not found.
            If Not (oStyle.Value.ToString = Resources.GetStringValue("Var_A5Style")) _
                        And InStr(1, oA5Range.NumberFormat.ToString, Resources.GetStringValue("Var_A5Format")) = 0 Then
                'Vérification si la cellule E5 a le bon style
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "Html_Response_E")
                Return False
            End If
        Catch oWindowsAppEx As Common.Exceptions.WindowsApplicationException
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la cellule A5 de la classe : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4112_CheckA5Content_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content")
            Throw oWindowsAppEx
        Finally
            oA5Range = Nothing
            oStyle = Nothing
        End Try
        uutools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckE5Content", "True")
        Return True
    End Function

    ''' <summary>
    ''' Each phase has its own code, and the codes run from 2004880 to 2004886.
    ''' AU4x4112_CheckA5Content_Error tags failures in CheckE5Content.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4112_PreInit_Error = 2004880
        AU4x4112_Init_Error = 2004881
        AU4x4112_InitComplete_Error = 2004882
        AU4x4112_PreTest_Error = 2004883
        AU4x4112_Test_Error = 2004884
        AU4x4112_TestComplete_Error = 2004885
        AU4x4112_CheckA5Content_Error = 2004886
    End Enum

End Class
