'Imports programme
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports mpcopr = Microsoft.Office.Interop.Excel
Imports System.IO

''' <summary>
''' Classe métier pour l'unité attribuée (4.4)
''' </summary>
'''  <remarks ></remarks>
Friend Class AU4x4409
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' Liste des codes d'erreur de l'unité attribuée.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase and helper has its own number, which is set on the wrapped exception so a
        ''' trace identifies where it failed. The numbers must stay distinct.
        ''' </summary>
        AU4x4409_PreInit_Error = 2005262

        AU4x4409_Init_Error = 2005263

        AU4x4409_InitComplete_Error = 2005264

        AU4x4409_PreTest_Error = 2005265

        AU4x4409_Test_Error = 2005266

        AU4x4409_TestComplete_Error = 2005267

        AU4x4409_CellsSerie5OK_Error = 2005268

        AU4x4409_LabelSerie5OK_Error = 2005269
    End Enum
#End Region


#Region " Declaration des variables :"
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Chemins d'accès de l'unité attribuée.
    ''' </summary>
    Protected Property Paths() As Excel.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds another paths type;
            ' Nothing passes through unchanged.
            Return DirectCast(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

#Region "Fonctions de la COMPOSITION AU4XXXXX"

#Region "Fonctions de la phase PreInit"

    ''' <summary>
    ''' Verification du fichier ressources, des chemins d'accés, de l'application excel 
    ''' </summary>
    ''' <returns>
    ''' ReadyState valide ou non
    ''' </returns>
    ''' 
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        'Trace
        Dim localReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            'Vérifie que l'application excel est prete et sauvegarder les parametres utilisateurs
            localReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If localReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Every exit path calls FinTrace exactly once to close the DebutTrace above. A
                ' non-Ok state is returned without calling the base PreInit.
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return localReadyState
            End If

            'appel de la fonction qui effectue regroupe les taches communes entre les fct d'init , pre-init ,preTest et TestComplete
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Vérifie que l'application excel est prete et sauvegarder les parametres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch Exp As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged,
            ' keeping their stack and error number. Anything else is wrapped with this phase's
            ' number, so each failure is wrapped once.
            Throw

        Catch Exp As Exception
            'Trace
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_PreInit_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw LocaleException
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit runs only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Fonctions de la phase Init"
    ''' <summary>
    ''' Copie du fichier source et ouverture du classeur dans Excel
    ''' </summary>
    ''' <returns>
    ''' ReadyState valide ou non
    ''' </returns>
    ''' 
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim theFileInfos As FileInfos
        Dim theFolderInfos As FolderInfos
        Dim theWorkBook As mpcopr.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            'Instanciation de la classe FolderInfos 
            theFolderInfos = New FolderInfos
            theFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Init, PreTest and TestComplete all derive the working folder from
            ' Paths.Item(Resources), so the copied file is looked for where it was written.
            theFolderInfos.DestinationFolder = Me.Paths.Item(Resources)

            'Instanciation de la classe FileInfos avec les deux paramétres (nom du fichier source et sa dest)
            theFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Ajout de FileInfos dans la collection de classe
            theFolderInfos.FileInfosList.Add(theFileInfos)

            'On lance la méthode FileCopy pour copier le fichier source dans le dossier de destination
            FileSystem.FileCopy(theFolderInfos)

            'ouvrir excel
            theWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(theFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            theWorkBook.Activate()

            ' This setting applies to the whole application, not only to the copied workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = mpcopr.XlCommentDisplayMode.xlNoIndicator

            If Not theWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = mpcopr.XlWindowState.xlMaximized
            End If

            'appel de la fonction qui effectue regroupe les taches communes entre les fct d'init , pre-init ,preTest et TestComplete
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Me.Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch Exp As Exception
            'Trace
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_Init_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw LocaleException
        Finally
            ' Runs on every exit, including the rethrows, and only drops the local references
            ' to the Excel objects.
            theWorkBook = Nothing
            theFileInfos = Nothing
            theFolderInfos = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "Fonctions de la phase InitComplete"
    ''' <summary>
    '''  Sauvegarde de l'état du fichier pour éviter le message de dialogue si l'enregistrement est nécessaire.
    ''' </summary>
    ''' <returns>
    '''  ReadyState de type ok ou pas
    ''' </returns>
    ''' 
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' With no workbook open, ActiveWorkbook would be Nothing. Saving here leaves the
            ' copied file unmodified from Excel's point of view.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' After Init this is the copied workbook, because Init activated it.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch Ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch Ex As Exception
            ' Trace
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, Ex)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_InitComplete_Error

            Trace.TraceError("Error : " & LocaleException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw LocaleException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Fonctions de la phase PreTest"

    ''' <summary>
    ''' Valider les informations utilisateur saisies
    ''' </summary>
    ''' <returns>
    '''  ReadyState de type ok ou pas
    ''' </returns>
    ''' 
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        Dim theReadyState As ReadyState
        Dim theWorkBook As mpcopr.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            'appel de la fonction qui effectue regroupe les taches communes entre les fct d'init , pre-init ,preTest et TestComplete
            theReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'Acceder a l'application excel active
            My.Component.ApplicationManager.Activate()

            'Validation que le classeur Excel est en mode Edition
            theReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'validation de l'existance du workbook dans le dossier de destination
            theReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, theWorkBook, Path.GetFullPath(Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'Test si le workbook actif est masqué 
            theReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'Valide si le workbook est le classeur active ou pas 
            theReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, theWorkBook)
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'Valide si le nombre des feuilles calcul et le nombre de sheets qui sont déja saisies par l'utilisateur
            theReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, theWorkBook)
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'Valide le nom des Sheets et la correspondance source/dest
            theReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, theWorkBook, 0)
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'valide la présence d'un commentaire sur la cellule "I9" dans la feuille1
            theReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, theWorkBook, 1, "I9")
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

            'validation de l'insertion des vignettes dans la feuille1
            theReadyState = My.Component.PreTest.IsChartOK(Me.Resources, theWorkBook, 1)
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return theReadyState
            End If

        Catch Ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch exp As Exception
            'Creation du message et declenchement de l'exception
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_PreTest_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw LocaleException

        Finally
            theWorkBook = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' Reached only when every PreTest check returned Ok.
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Fonctions de la phase Test"
    ''' <summary>
    ''' vérifie si la série 5 contient des formules
    ''' </summary>
    ''' <returns>
    '''  ReadyState de type ok ou pas
    ''' </returns>
    ''' 
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim theWorkbook As mpcopr.Workbook
        Dim theWorkSheet As mpcopr.Worksheet = Nothing
        Dim theChartObject As mpcopr.ChartObjects = Nothing
        Dim theChart As mpcopr.Chart = Nothing
        Dim theSerie As mpcopr.Series = Nothing

        result = New AssignedUnit.Result()

        theWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            'affectation
            theWorkSheet = DirectCast(theWorkbook.Sheets(1), mpcopr.Worksheet)

            'selection de l'objet Chartobject
            theChartObject = DirectCast(theWorkSheet.ChartObjects(), mpcopr.ChartObjects)

            'selection de l'object Chart
            theChart = DirectCast(theChartObject.Item(1), mpcopr.ChartObject).Chart

            ' The count must be exactly five, so a sixth series also fails. This check must
            ' stay before SeriesCollection(5), which would otherwise index a missing series.
            If (DirectCast(theChart.SeriesCollection(), mpcopr.SeriesCollection).Count <> 5) Then
                ' A wrong answer is reported through the score and message while the phase
                ' still returns Ok. Only exceptions signal a failure of the check itself.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'affectation
            theSerie = DirectCast(theChart.SeriesCollection(5), mpcopr.Series)

            'validation de la serie 5 contient des formules
            If CellsSerie5OK(theSerie) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'validation du label de la serie 5
            If LabelSerie5OK(theSerie) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Toutes les opérations se sont déroulées correctement
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch Ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch exp As Exception
            'Creation du message et declenchement de l'exception
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_Test_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw LocaleException
        Finally
            ' Clears the Excel object references on every path, including the early Return
            ' statements inside the Try.
            theWorkbook = Nothing
            theWorkSheet = Nothing
            theChartObject = Nothing
            theChart = Nothing
            theSerie = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Fonctions de la phase TestComplete"
    ''' <summary>
    ''' Vérifier si le fichier est déja fermé ou non traiter par l'utilisateur
    ''' </summary>
    ''' <returns>
    '''  ReadyState de type ok ou pas
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        Dim theReadyState As ReadyState
        Dim theCloseReadyState As ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            'appel de la fonction qui effectue regroupe les taches communes entre les fct d'init , pre-init ,preTest et TestComplete
            theReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' In the Budgetted state the working files are still closed, but the original
                ' state is what gets returned, unless the close itself fails.
                If theReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'fermer tous les fichiers Excel ouverts dans les dossiers de travail
                    theCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If theCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return theCloseReadyState
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return theReadyState
            End If

            'Validation que le classeur Excel est en mode Edition
            theReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return theReadyState
            End If

            'Fermeture du fichier excel en cours :
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture des autres fichiers excel :
            theReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return theReadyState
            End If

            'appel de la fonction qui restaure les informations utilisateur
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, (pioUserParameters))

            'fermer tous les fichiers Excel ouverts dans les dossiers de travail
            theReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If theReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return theReadyState
            End If

        Catch Ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch exp As Exception
            'Creation du message et declenchement de l'exception
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_TestComplete_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw LocaleException
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every close and restore step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region "Fonctions Privee a l'unite attribuee"

#Region "Fonctions Privee a l'methode TEST"

    ''' <summary>
    ''' validation de la serie 5 contient des formules
    ''' </summary>
    ''' <returns>
    '''   True or False
    ''' </returns>
    ''' <remarks></remarks>
    Private Function CellsSerie5OK(ByVal oSerie As mpcopr.Series) As Boolean

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "CellsSerie5OK")

        Try

            ' CInt throws on a non-numeric resource value; that is wrapped as
            ' CellsSerie5OK_Error. Var_Len1 also sets the offsets in LabelSerie5OK, so
            ' changing it moves both checks.
            Dim varLen1 As Integer = CInt(Me.Resources.GetStringValue("Var_Len1"))

            'validation des Formules de la serie5 
            If (Left(oSerie.Formula, varLen1) <> Me.Resources.GetStringValue("Var_LeftFormula1")) And (Left(oSerie.Formula, varLen1) <> Me.Resources.GetStringValue("Var_LeftFormula2")) Or (Right(oSerie.Formula, varLen1) <> Me.Resources.GetStringValue("Var_RightFormula1")) And (Right(oSerie.Formula, varLen1) <> Me.Resources.GetStringValue("Var_RightFormula2")) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK", "False")
                Return False
            End If

        Catch Ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK")
            Throw

        Catch exp As Exception
            'Creation du message et declenchement de l'exception
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CellsSerie5OK du point : " + Me.GetType.ToString, exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_CellsSerie5OK_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK")
            Throw LocaleException
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK", "True")
        Return True
    End Function

    ''' <summary>
    '''  validation du label de la serie 5
    ''' </summary>
    ''' <returns>
    '''   True or False
    ''' </returns>
    ''' <remarks></remarks>
    Private Function LabelSerie5OK(ByVal oSerie As mpcopr.Series) As Boolean

        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "LabelSerie5OK")

        Try
            Dim varLen1 As Integer = CInt(Me.Resources.GetStringValue("Var_Len1"))
            Dim varLen2 As Integer = CInt(Me.Resources.GetStringValue("Var_Len2"))

            '  validation du label d'une des cellules de la source de la serie
            If (oSerie.Formula.Substring(varLen1 + 1, varLen2) <> Me.Resources.GetStringValue("Var_MidFormula1")) And (oSerie.Formula.Substring(varLen1 + 1, varLen2) <> Me.Resources.GetStringValue("Var_MidFormula2")) Or (oSerie.Formula.Substring(varLen1, 2) <> Me.Resources.GetStringValue("Var_Mid1")) And (oSerie.Formula.Substring(varLen1, 2) <> Me.Resources.GetStringValue("Var_Mid2")) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "LabelSerie5OK", "False")
                Return False
            End If

        Catch Ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "LabelSerie5OK")
            Throw

        Catch exp As Exception
            'Creation du message et declenchement de l'exception
            Dim LocaleException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction LabelSerie5OK du point : " + Me.GetType.ToString, exp)
            LocaleException.ErrorNumber = enuExceptionNumber.AU4x4409_LabelSerie5OK_Error

            Trace.TraceError("Error : " & LocaleException.ToString())

            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "LabelSerie5OK")
            Throw LocaleException

        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "LabelSerie5OK", "True")
        Return True
    End Function
#End Region
#End Region
#End Region
End Class
