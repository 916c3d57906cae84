Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.ResourcesHelper


''' <summary>
''' AU4x4414 : Modifier l'espacement
''' </summary>
Friend Class AU4x4414
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager


    ' --------------------------------------------------
    ' Déclaration des variables
    ' --------------------------------------------------
    Private pioUserParameters As Tools.UserParameters


    ' --------------------------------------------------
    ' Constructeur
    ' --------------------------------------------------

#Region "Constructeur"

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

#End Region


    ' --------------------------------------------------
    ' Propriétés
    ' --------------------------------------------------

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws an InvalidCastException if the base field pioPaths holds something
            ' other than a Component.Paths. The setter writes to that same base field.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' There is one code per method, so a logged ErrorNumber tells which method wrapped the
    ''' exception. These values must stay distinct from each other.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4414_PreInit_Error = 2005772
        AU4x4414_Init_Error = 2005773
        AU4x4414_InitComplete_Error = 2005774
        AU4x4414_PreTest_Error = 2005775
        AU4x4414_Test_Error = 2005776
        AU4x4414_TestComplete_Error = 2005777
        AU4x4414_oTextBox_Error = 2005778
    End Enum

#End Region


    ' --------------------------------------------------
    ' Méthodes
    ' --------------------------------------------------

#Region "PreInit"

    ''' <summary>
    ''' Si l'application exécutée est "Microsoft Excel 2007", on effectue les tâches 
    ''' communes puis on sauvegarde les paramètres de l'utilisateur. Si une des 
    ''' conditions n'est pas remplie, on renvoie l'état correspondant.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim oiReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

                ' An early return skips CommonTasks, SaveParamUser and MyBase.PreInit.
                Return oiReadyState

            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The parameters saved here are what RestoreParamUser gets in TestComplete. If
            ' PreInit returns early at IsValidApplication, this field stays Nothing.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            ' An exception already of this type is passed on unchanged and keeps the
            ' ErrorNumber set where it was raised. Only other exceptions are wrapped below
            ' with this class's code. Every method here follows the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de p" & _
            "ré - initialisation de la classe : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_PreInit_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw oWinExcept

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' MyBase.PreInit is reached only when every step above succeeded without an exception.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' On copie les fichiers nécessaires à la bonne exécution des opérations dans 
    ''' le répertoire de travail. On ouvre le classeur, on le rend actif et on masque 
    ''' les indicateurs de commentaires. Si le classeur est ouvert, on agrandit sa 
    ''' fenêtre. On effectue enfin les tâches finales.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Dim ofi As FileInfos
        Dim ofis As FolderInfos
        Dim xlXlsWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ofis = New FolderInfos
            ofis.SourceFolder = Paths.SourceFilePath
            ' This destination folder and the name File_DestinationName_1 are rebuilt in
            ' PreTest to find the workbook. If they differ there, GetWorkBook looks for a file
            ' that was never copied.
            ofis.DestinationFolder = Paths(Resources)
            ofi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ofis.FileInfosList.Add(ofi)
            ' The copy must finish before Open below, which opens the copied file and not the
            ' source.
            FileSystem.FileCopy(ofis)

            ' GetFullPath is applied here and in PreTest, so both sides build the path the
            ' same way.
            xlXlsWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ofis.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            xlXlsWorkBook.Activate()

            ' DisplayCommentIndicator is an Application property, so it affects every open
            ' workbook, not only this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'La feuille est affichée
            If xlXlsWorkBook IsNot Nothing Then

                ' ActiveWindow refers to the workbook activated above, so Activate has to come
                ' before the window is maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            End If

            ' FinalTasks gets the source path and the exercise folder built under the user's
            ' personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe" & _
            " : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_Init_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw oWinExcept

        Finally

            ' Setting these to Nothing only drops the local references; the workbook stays
            ' open in Excel.
            xlXlsWorkBook = Nothing
            ofi = Nothing
            ofis = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' MyBase.Init is reached only after the copy, the open and FinalTasks all ran without
        ' an exception.
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Si au moins un classeur est ouvert, on sauvegarde le classeur actif.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' ActiveWorkbook is Nothing when no workbook is open, hence the Count guard
                ' before Save. After Init, the active workbook is the exercise workbook opened
                ' there.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'" & _
            "initialisation de la classe : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_InitComplete_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw oWinExcept

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' On fait les tâches communes de l'UA. On vérifie si l'application Office2007 n'est 
    ''' pas en mode édition. On récupère le classeur, on vérifie qu'il n'est pas masqué 
    ''' et qu'il est actif. On vérifie le nombre et le nom des feuilles, la présence du 
    ''' commentaire, du graphique et les paramètres de la série 5. Si une des conditions 
    ''' n'est pas remplie, on renvoie l'état correspondant.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim oiReadyState As ReadyState
Dim xlXlsWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            oiReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            My.Component.ApplicationManager.Activate()

            oiReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            ' GetWorkBook fills xlXlsWorkBook by reference. Every check below uses it, so this
            ' call must run first.
            oiReadyState = My.Component.PreTest.GetWorkBook(Resources, xlXlsWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            ' This check takes the file name rather than the workbook object.
            oiReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            oiReadyState = My.Component.PreTest.IsWorkBookActive(Resources, xlXlsWorkBook)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            ' The checks run in a fixed order and the first one that fails decides the
            ' returned state. Reordering them changes which problem the learner is told about.
            oiReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, xlXlsWorkBook)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            oiReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, xlXlsWorkBook, 0)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            oiReadyState = My.Component.PreTest.IsCommentOK(Resources, xlXlsWorkBook, 1, "I9")
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            oiReadyState = My.Component.PreTest.IsChartOK(Resources, xlXlsWorkBook, 1)

            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

            oiReadyState = My.Component.PreTest.SeriesNb5OK(Resources, xlXlsWorkBook, 1)

            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return oiReadyState

            End If

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d" & _
            "e pré-test de la classe : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_PreTest_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw oWinExcept

        Finally

            xlXlsWorkBook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' On récupère l'objet sélectionné. Si c'est un ensemble d'objets de dessin, si ce 
    ''' n'est pas une zone de texte ou si son nom ne correspond pas à celui défini dans 
    ''' le fichier ressource, le test échoue. On vérifie ensuite si le bouton 
    ''' d'augmentation du retrait est actif ; si c'est le cas, le test échoue. Sinon, 
    ''' l'exercice est réussi.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        Dim oSelection As Object = Nothing
        Dim oDrawingsObjects As Object = Nothing
        Dim oShape As Object = Nothing
        Dim xlXlsWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oTextBox As Microsoft.Office.Interop.Excel.TextBox = Nothing
        Dim xlXlsWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        'Préparation du résultat qui sera renvoyé à la fin de la fonction.
        'Le résultat correspond à un objet qui contient les informations suivantes :
        '   Score %      : Résultat du test (0 ou 100 ou un entier entre 0 et 100)
        '   Message HTML : Commentaire associé à l'objet
        '   Divers : (voir la classe Result)
        result = New Interfaces.AssignedUnit.Result

        ' The active workbook is read before the Try block and before DebutTrace.
        xlXlsWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            'On récupére l'objet en cours
            oSelection = My.Component.ApplicationManager.Application.Selection

            'Si plusieurs objets de dessin sont sélectionnés, on retourne le score 0
            If TypeOf oSelection Is Microsoft.Office.Interop.Excel.DrawingObjects Then

                ' This check must stay before the TextBox test below. A selection of several
                ' drawing objects is not a TextBox either, so if the order were swapped it
                ' would get message A instead of message B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                ' A wrong answer is a graded result, not a failure of the step. That is why
                ' every score-0 path still returns an Ok ReadyState, and only exceptions leave
                ' Test with an error.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Si l'objet n'est pas une zone de texte, on retourne le score 0
            If Not TypeOf oSelection Is Microsoft.Office.Interop.Excel.TextBox Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'On récupère la zone de texte sélectionnée
            oTextBox = CType(oSelection, Microsoft.Office.Interop.Excel.TextBox)

            'On regarde si son nom correspond au nom défini dans le fichier resource
            If Not oTextBox.Name = Resources.GetStringValue("Var_NameTextBox") Then

                ' A wrong object type and a wrong name both give message A, so the learner is
                ' not told which of the two failed.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'On regarde si le bouton d'augmentation du retrait d'Excel est actif
            If My.Component.ApplicationManager.Application.CommandBars.GetEnabledMso("IndentIncreaseExcel") Then

                'On a pas modifier l'espacement par le bouton
                result.Score = 0
                ' Only a disabled IndentIncreaseExcel control leads to a pass. When the
                ' control is enabled, the learner gets score 0 with message C.
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Score 100 is reached only after all three checks have passed. Every earlier exit
            ' sets score 0 and its own message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d" & _
            "u test de la classe : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_Test_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw oWinExcept

        Finally

            xlXlsWorkBook = Nothing
            xlXlsWorksheet = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Si la tâche commune ne renvoit pas un code d'erreur, on teste si elle renvoit 
    ''' une erreur, si elle renvoit une erreur on ferme les fichiers des dossiers de 
    ''' travail. On vérifie que l'application Office2007 n'est pas encore en mode 
    ''' édition. On ferme le fichier de travail et les autres fichiers, on restaure les 
    ''' paramètres de l'utilisateur et on ferme les fichiers des dossiers de travail.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
dim oiReadyState as ReadyState

        Try

            oiReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                If oiReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    ' Only an Error state from CommonTasks closes the files in the working and
                    ' template folders. Any other non-Ok state is returned without closing
                    ' anything. If the close itself fails, its state is returned instead of
                    ' the Error.
                    Dim oiCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If Not oiCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                        Return oiCloseReadyState

                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return oiReadyState

            End If

            ' This returns before any file is closed or any setting is restored.
            oiReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return oiReadyState

            End If

            ' The result of CloseWorkingFile is not checked, so the steps below run whatever
            ' it does.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oiReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return oiReadyState

            End If

            ' This runs only after the working file and the other files have been closed. It
            ' receives Nothing when PreInit stopped before SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' This is the same folder cleanup used on the error path above, run here after a
            ' normal completion.
            oiReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            'En cas d'erreur
            If Not oiReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return oiReadyState

            End If

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d" & _
            "u testcomplete de la classe : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_TestComplete_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Throw oWinExcept

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "oTextBox"

    ''' <summary>
    ''' On recherche la première zone de texte de la feuille.
    ''' </summary>
    Private Function oTextBox(ByVal oSheet As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.Shape

        ' The Excel Shapes collection is indexed from 1, so the loop runs from 1 to Count. On
        ' a sheet with no shapes it does not run at all.
        Dim nRet As Integer
        Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "oTextBox")

        Try

            'On parcourt les shapes de la feuille
            For nRet = 1 To oSheet.Shapes.Count

                'On récupére le shape cible
                oShape = oSheet.Shapes.Item(nRet)

                'Si le shape est une zone de texte
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then

                    ' The first text box in Shapes order is returned, even if the sheet holds
                    ' several.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "oTextBox", "oShape")

                    Return oShape

                End If

            Next

        Catch oWinExcept As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "oTextBox")

            Throw

        Catch oExcept As Exception

            'En cas d'erreur
            Dim oWinExcept As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de l" & _
            "a fonction oTextBox du point : " & Me.GetType.ToString(), oExcept)

            oWinExcept.ErrorNumber = enuExceptionNumber.AU4x4414_oTextBox_Error
            Trace.TraceError("Error : " & oWinExcept.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "oTextBox")

            Throw oWinExcept

        End Try

        ' This line is reached when no shape is a text box. oShape then holds the last shape
        ' examined, or Nothing if the sheet has no shapes, so the returned value is not always
        ' a text box.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "oTextBox", "oShape")

        Return oShape

    End Function

#End Region

End Class
