Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports System.IO.Path

Friend Class AU4x4403
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declaration / Variable / Enumeration / Property "

#Region " Files & Folders "
#End Region

#Region "User Parameters"
    ''' <summary>
    ''' This is set only in PreInit and read only in TestComplete, so the same instance must live
    ''' across both phases.
    ''' </summary>
    Dim pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
#End Region

    ''' <summary>Cette méthode doit représenter un GUID valide </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property


    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            ' DirectCast raises InvalidCastException if pioPaths holds anything other than the
            ' Excel Paths type.
            Return DirectCast(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' There is one error code per phase. Each is set on the wrapped exception in that phase's
    ''' generic handler, so the codes must stay distinct.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4403_PreInit_Error = 2005222
        AU4x4403_Init_Error = 2005223
        AU4x4403_InitComplete_Error = 2005224
        AU4x4403_PreTest_Error = 2005225
        AU4x4403_Test_Error = 2005226
        AU4x4403_TestComplete_Error = 2005227
    End Enum

#End Region

#Region " Event Handlers "

#Region " Client Plugin Base "

#Region "     AssignedUnit "
    ''' <summary>
    '''     Cette procédure est appelée de manière synchrone avant l'exécution des autres tâches de la classe. Dans cette procédure 
    '''     doivent être effectuées les vérifications garantissant la stabilité de l’exécution. Exemple de l’utilisation de la fonction :
    '''     * Vérification de la version d’Internet Explorer pour une UA dont l’élément de formation est basé sur du contenu web.
    '''     * Vérification que l’application traitée dans la classe soit active.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The application is checked before CommonTasks runs. A non-Ready state stops PreInit
            ' and is returned to the caller as is.
            Dim pioReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Every early return calls FinTrace itself, because no Finally block closes the
                ' trace opened by DebutTrace.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' This saves the user's settings before the exercise changes them. The settings are
            ' restored in TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' WindowsApplicationException is rethrown unchanged so that its own ErrorNumber is
            ' kept. Any other exception is wrapped and given this phase's code.
            Throw

        Catch ex As Exception

            Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            pioException.ErrorNumber = enuExceptionNumber.AU4x4403_PreInit_Error
            Trace.TraceError("Error : " & pioException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit

    End Function

    ''' <summary>
    '''     Cette procédure s'exécute seulement si la valeur True est retournée par la procédure PreInit. Cette procédure 
    '''     d'exécution doit utiliser les ressources déjà présentes sur le poste pour installer le cours et préparer l’environnement 
    '''     d’apprentissage. Exemple d’utilisation de la fonction :
    '''     * Lancement de l’application lié au cours.
    '''     * Ouverture d’un fichier de données.
    '''     * Création d’un raccourci
    '''     Pendant l’installation de l’élément de formation, les avertissements à l’utilisateur doivent être évités et les boites de 
    '''     dialogue paramétrées pour la bonne exécution de la classe.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioSourceFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pioFoldersInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            pioFoldersInfo = New Client.Plugin.Base.Component.FolderInfos()
            pioFoldersInfo.SourceFolder = Paths.SourceFilePath
            pioFoldersInfo.DestinationFolder = Paths(Resources)

            ' The practice file is copied from the source folder to the destination folder, and
            ' only the copy is opened. The learner therefore never edits the source file.
            pioSourceFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFoldersInfo.FileInfosList.Add(pioSourceFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFoldersInfo)

            ' This path must match the one rebuilt in PreTest from Paths(Resources) and
            ' File_DestinationName_1. Otherwise GetWorkBook will not find the opened workbook.
            pioWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(GetFullPath(Combine(pioFoldersInfo.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The cast to _Workbook is needed because Workbook exposes Activate as both a method
            ' and an event, and a direct call is ambiguous.
            DirectCast(pioWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            'masque les boulettes jaunes
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'On maximise la fenetre
            If Not pioWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The exercise folder passed here is built under the user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, GetFullPath(Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pioException.ErrorNumber = enuExceptionNumber.AU4x4403_Init_Error
            Trace.TraceError("Error : " & pioException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioException

        Finally
            ' This only drops the managed reference. The workbook stays open in Excel.
            pioWorkBook = Nothing
            pioSourceFiles = Nothing
            pioFoldersInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    '''     Cette procédure détermine les actions à réaliser juste après l’exécution du matériel pédagogique.
    ''' </summary>
    ''' <remarks>Utilisation possible : </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The save is skipped when no workbook is open. It saves the active workbook, which is
            ' not necessarily the practice copy if the learner switched workbooks.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pioException.ErrorNumber = enuExceptionNumber.AU4x4403_InitComplete_Error
            Trace.TraceError("Error : " & pioException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    '''     Cette procédure est une étape supplémentaire permettant de préparer l’environnement lié à la classe. Elle ne concerne 
    '''     pendant, ni l’installation, ni la suppression du cours et ne doit pas être utilisée pour installer l’environnement 
    '''     d’apprentissage. Exemple de l’utilisation de la fonction :
    '''     * Paramétrage de la boite de dialogue (Masquer le Windows Office Assistant d’Office).
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' The checks run in order, and the first non-Ready state is returned without running
            ' the rest.
            pioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Excel refuses automation calls while a cell is being edited, so this check must come
            ' before any workbook access.
            pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' GetWorkBook fills pioWorkBook ByRef. Every check below that receives pioWorkBook
            ' depends on it running first and returning Ready.
            pioReadyState = My.Component.PreTest.GetWorkBook(Resources, pioWorkBook, GetFullPath(Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, pioWorkBook)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            ' The sheet indexes are passed as given: 0 here, and 1 for the comment and chart
            ' checks.
            pioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, pioWorkBook, 0)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If


            pioReadyState = My.Component.PreTest.IsCommentOK(Resources, pioWorkBook, 1, "I9")
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsChartOK(Resources, pioWorkBook, 1)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            pioException.ErrorNumber = enuExceptionNumber.AU4x4403_PreTest_Error
            Trace.TraceError("Error : " & pioException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioException

        Finally

            pioWorkBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    '''     La procédure Test permet de vérifier la réalisation des objectifs pédagogiques. Elle s’exécute suivant l’ordre induit par 
    '''     la numérotation de cette méthode. En fonction des chapitres de validation, cette méthode est complétée par plusieurs 
    '''     autresate (Jusqu’à Test99, Test98, Test97 …). Avant l’exécution définitive des tests, la méthode Test1 est exécutée 
    '''     pour préparer l’exécution de la méthode Test.
    '''     Suivant la plateforme d’apprentissage, l’état du matériel pédagogique change. Exemple pour la plateforme "Mediaplus" : 
    '''     si la commande retourne 1, les tests sont exécutés et les résultats stockés et utilisés par un autre programme pour le 
    '''     compte rendu en temps réel. Si zéro (0) est retourné, aucun résultat n’est affiché en temps réel et le compte rendu est 
    '''     dressé à la fin du cours.
    '''     Cette méthode est utilisée dans un cadre évaluatif et jamais pour une utilisation didactique. Une UA ne permet pas 
    '''     d’évaluer l’assimilation d’un savoir mais la réalisation d’un objectif ou de plusieurs objectifs pédagogiques. Les méthodes 
    '''     Test intermédiaires et finales sont exécutées uniquement sur un mode évaluatif. Lorsqu’un diagnostic doit être indiqué à 
    '''     l’utilisateur, la procédure Teac01 est utilisée. L’utilisation de la méthode Teac01 s’effectue uniquement en fonction de la 
    '''     manière de traiter un objectif pédagogique.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Both are typed Object because Selection can be any kind of object (a range, a chart
        ' element and so on), so its Name is read by late binding.
        Dim racine As Object = Nothing
        Dim typeobjet As Object = Nothing
        ' result is assigned before the Try block, so the ByRef caller always holds a Result even
        ' when an exception leaves the method.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Any failure to read the selection's name counts as a wrong answer, not an error.
            ' This covers an empty selection or a selected object with no Name property. The
            ' method still returns Ready with a score of 0.
            Try
                racine = My.Component.ApplicationManager.Application.Selection
                ' InvokeMember reads the Name property from whatever object is selected, with no
                ' arguments. The method fails if that object has no such property.
                typeobjet = racine.GetType.InvokeMember("Name", System.Reflection.BindingFlags.GetProperty, Nothing, racine, New Object() {})
            Catch ex As Exception

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' This is an exact string match against the resource value. If the read Name is
            ' Nothing, ToString raises here, and the outer handler reports it as
            ' AU4x4403_Test_Error rather than a score of 0.
            If typeobjet.ToString <> Resources.GetStringValue("Var_SerieSelect") Then

                ' A wrong selection is a graded result. It is reported through result, and the
                ' returned state stays Ready.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Grading is all or nothing: 100 when the selected object's name matches, otherwise 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            pioException.ErrorNumber = enuExceptionNumber.AU4x4403_Test_Error
            Trace.TraceError("Error : " & pioException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioException
        Finally
            racine = Nothing
            typeobjet = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    '''     Cette procédure est chargée de réaliser toutes les tâches nécessaires à la bonne suppression de la classe et de l’élément 
    '''     de formation. Pendant la suppression de l’élément de formation, la gestion des avertissements doit être désactivée 
    '''     (comme pour la procédure d’installation). Les actions à réaliser sur l’environnement d’apprentissage sont : la 
    '''     fermeture de l’application pilotée, la suppression du raccourci, l’arrêt des tâches spécifiques … Après l’exécution de la 
    '''     procédure TestComplete, Il ne doit plus y avoir d’impact sur les ressources du poste.
    '''     La suppression des données utilisateur ou non est une option et doit être programmée en fonction des attentes des 
    '''     utilisateurs.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Only the Unknown state gets a second attempt to close the files in the exercise
            ' folders. Any other non-Ready state is returned at once.
            Dim pioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If pioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim pioReadyStateFichierUser As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    ' If closing those files fails, that failure is returned. Otherwise the
                    ' original Unknown state from CommonTasks is returned.
                    If pioReadyStateFichierUser.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioReadyStateFichierUser
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' The edit-mode check is repeated before closing files, for the same reason as in
            ' PreTest.
            pioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If
            ' The state returned by CloseWorkingFile is not checked. Only CloseOtherFiles can stop
            ' the sequence here.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            ' The user parameters saved in PreInit are restored only after the other files closed
            ' successfully. If any earlier check returns non-Ready, this restore is skipped.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim pioException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            pioException.ErrorNumber = enuExceptionNumber.AU4x4403_TestComplete_Error
            Trace.TraceError("Error : " & pioException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#End Region

End Class
