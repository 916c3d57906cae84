Option Strict On
Option Explicit On 

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools



''' <summary>
''' One graded Word task run as a state machine: PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete. pioUserParameters is filled in PreInit and used in Init, PreTest and
''' TestComplete, so those phases depend on PreInit having run first.
''' </summary>
Friend Class AU3x4106
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des variables"

    ''' <summary>
    ''' Objet Contenant les parametres utilisateurs de l'application a modifier
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Declaration des enum"

    Friend Enum enuExceptionNumber As Integer

        'Erreur levée et non gerer dans la TacheUnitaire proprement dite
        AU3x4106_PreInit_Error = 2021176
        ''' <summary>
        ''' Each value matches the ErrorNumber set in the general catch of the phase of the same
        ''' name. Keep the two in step.
        ''' </summary>
        AU3x4106_Init_Error = 2021177
        AU3x4106_InitComplete_Error = 2021178
        AU3x4106_PreTest_Error = 2021179
        AU3x4106_Test_Error = 2021180
        AU3x4106_TestComplete_Error = 2021181
    End Enum

#End Region

#Region "Proprietes"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' CType fails if pioPaths holds another type. Inside a phase that failure is
            ' wrapped by the general catch.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes Machine a etats"

#Region "Phase de pre-initialisation"

    Public Overrides Function PreInit() As ReadyState

        ' Every exit path calls FinTrace before returning or throwing, so each DebutTrace is
        ' closed. Any new early return needs its own FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")


        Try

            'Vérifie que l'applicatif est installer sur la machine
            'Si ce n'est pas le cas prépare l'html adéquat
            Dim preInitState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If the application is missing, its ReadyState goes back as is. The folder is not
            ' emptied and no user parameters are saved, so pioUserParameters stays unset.
            If preInitState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            'Vide le répertoire temporaire
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Tache commune, utiliser a chaque preInit de TU Office
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegardes des parametres utilisateurs de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch DoBaseExeption As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' This exception is already logged with its own number. It is rethrown unchanged
            ' so it is not logged twice and its number is kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw 'attention pas de log sont déjà logés

        Catch Exp As System.Exception
            ' Any other exception is wrapped with this phase's number and logged once before
            ' it is thrown.
            Dim DoBaseExeption As WindowsApplicationException
            DoBaseExeption = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Exp)
            DoBaseExeption.ErrorNumber = enuExceptionNumber.AU3x4106_PreInit_Error
            Trace.TraceError("Error : " & DoBaseExeption.ToString) 'log technique
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")


            Throw DoBaseExeption
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Phase d'initialisation"

    Public Overrides Function Init() As ReadyState

        Dim USERdoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Copie le fichier source dans la boite de travail et le dossier integrateur de templates
            Dim FolderInfosSrcVersDst As New FolderInfos
            'Le dossier source
            FolderInfosSrcVersDst.SourceFolder = Paths.SourceFilePath

            'Le dossier de destination, on initialise que la memeboite de travail
            FolderInfosSrcVersDst.DestinationFolder = Paths(Resources)
            ' Source and destination file names come from resources. The same
            ' File_DestinationName_1 is used to open the copy below and to find it in PreTest.
            Dim fiFileInfo As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosSrcVersDst.FileInfosList.Add(fiFileInfo)
            FileSystem.FileCopy(FolderInfosSrcVersDst)

            'On copie le fichier dans le dossier Template
            Dim FolderInfosSrcVersDstT As New FolderInfos
            'Le dossier source
            FolderInfosSrcVersDstT.SourceFolder = Paths.SourceFilePath

            'Le dossier de destination, on initialise que la memeboite de travail
            FolderInfosSrcVersDstT.DestinationFolder = Paths.FullTemplatePath(Resources)

            FileSystem.FileCopy(FolderInfosSrcVersDstT)

            'Ouvre le document nouvellement créé
            USERdoc = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInfosSrcVersDst.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The document is activated before maximizing, because the next statements act on
            ' ActiveWindow rather than on USERdoc.
            USERdoc.Activate()
            If Not USERdoc Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegardes des parametres utilisateurs du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Taches a effectuer à la fin de l'init
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch DoBaseExeption As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw 'attention pas de log sont déjà logés
        Catch Exp As System.Exception
            Dim DoBaseExeption As WindowsApplicationException
            DoBaseExeption = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Exp)
            DoBaseExeption.ErrorNumber = enuExceptionNumber.AU3x4106_Init_Error
            Trace.TraceError("Error : " & DoBaseExeption.ToString) 'log technique
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw DoBaseExeption
        Finally
            'on libere de la mémoire
            USERdoc = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Reading ActiveDocument with no document open raises an error in Word, so the
            ' count guards it. Saving makes the file on disk match the prepared document.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch DoBaseExeption As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw 'attention pas de log sont déjà logés
        Catch Exp As System.Exception
            Dim DoBaseExeption As WindowsApplicationException
            DoBaseExeption = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Exp)
            DoBaseExeption.ErrorNumber = enuExceptionNumber.AU3x4106_InitComplete_Error
            Trace.TraceError("Error : " & DoBaseExeption.ToString) 'log technique
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw DoBaseExeption
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Phase de pre - testing"

    Public Overrides Function PreTest() As ReadyState

        Dim USERdocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Tache commune, utiliser a chaque PreTest de TU Office
            Dim preTestState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in order, and the first state that is not Ready goes back
            ' unchanged, so the learner sees that check's message. Later checks assume the
            ' earlier ones passed.
            If preTestState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'Passe l'application au premier plan
            My.Component.ApplicationManager.Activate()

            'Ouverture du document au travers de l'application
            'Contient ou pas le nom du document qui va etre testé
            preTestState = My.Component.PreTest.GetDocument(Resources, USERdocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' After this call USERdocument refers to the exercise file at the working path.
            ' The checks below read it.
            If preTestState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'Vérifie que le document est bien le document actif
            preTestState = My.Component.PreTest.IsDocumentActive(Resources, USERdocument)
            If preTestState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            ' Vérifie si la tâche est apte à être testée. 
            preTestState = My.Component.PreTest.IsNumberparagraphOK(Resources, USERdocument, pioUserParameters)
            If preTestState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            ' Vérifie les signets présents dans le document
            Dim aBookmarkListMandatoryArray() As String = New String() {"e01"}
            preTestState = My.Component.PreTest.IsBookmarkOK(Resources, USERdocument, aBookmarkListMandatoryArray)
            If preTestState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If


        Catch DoBaseExeption As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw 'attention pas de log sont déjà logés
        Catch Exp As System.Exception
            Dim DoBaseExeption As WindowsApplicationException
            DoBaseExeption = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Exp)
            DoBaseExeption.ErrorNumber = enuExceptionNumber.AU3x4106_PreTest_Error
            Trace.TraceError("Error " & DoBaseExeption.ToString) 'log technique
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw DoBaseExeption
        Finally
            'on libere de la mémoire
            USERdocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function


#End Region

#Region "Phase de Test de l'Unite Démonstrative"

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        'Objet de type document de l'application
        Dim USERdocument As Microsoft.Office.Interop.Word.Document = Nothing
        'Contient le Text dans la derniere ligne du document
        Dim aText As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is made on every call, so a score from an earlier attempt never
        ' carries over.
        result = New Interfaces.AssignedUnit.Result()

        'Recuperer le document actif
        USERdocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            'Récupère le dernier paragraph (On enleve le caractère \r de fin)
            'Ici la chaine enleve le caractere de fin je ne comprends pas pourquoi
            aText = USERdocument.Paragraphs.Last.Range.Text

            ' In Word a paragraph's Range.Text ends with the paragraph mark (vbCr). It is cut
            ' off here so that the length check below compares only the typed characters.
            If aText.EndsWith(vbCr) Then
                aText = Left(aText, (aText.Length - 1))
            End If

            'Teste que le texte de retour soit dans le paragraphe
            If aText.Contains(Resources.GetStringValue("Var_Text")) = False Then
                ' A wrong answer is a graded result, not an error. Score 0 and a message are
                ' set, and Ready is still returned.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Teste qu'il n'y ai pas d'espace ou de blanc avant ou après le texte
            If aText.Trim(CType(" ", Char)) <> aText Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Teste que le texte ne soit pas wrappé sur deux lignes (paragraphe precedent doit être en fin de paragraph pas de \t)
            If aText.Contains(vbTab) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Teste que l'indentation de la première ligne est bien nulle
            'Indentation du dernier paragraphe = 0
            If USERdocument.Paragraphs.Item(USERdocument.Paragraphs.Count).FirstLineIndent <> 0 Then
                result.Score = 0
                ' It shares Html_Response_C with the tab check, so the learner gets the same
                ' message for both faults.
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'Teste que la dernier ligne du document ne contienne que le texte à insérer (pas de texte avant ni après le texte)
            If aText.Length <> Resources.GetStringValue("Var_Text").Length Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' la Task est juste. On termine le test du TU par un Affectation d'un score de 100 et Html de retour correspondant
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch DoBaseExeption As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Tu ne sait pas lever la DoBaseExeption
            'L'application a probablement était fermée donc on passe HS
            Throw 'attention log deja créer
        Catch Exp As System.Exception
            'Traitement des Exceptions
            Dim DoBaseExeption As WindowsApplicationException
            DoBaseExeption = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), Exp)
            DoBaseExeption.ErrorNumber = enuExceptionNumber.AU3x4106_Test_Error
            Trace.TraceError("Error : " & DoBaseExeption.ToString) 'log technique
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw DoBaseExeption
        Finally
            'on libere de la mémoire
            USERdocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        'Si les pré-condition sont juste l'unité informe que la tache est juste
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Phase de Post Test de l'Unité"

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'On appelle la méthode commonTask du MtuMachineAEtat contenant les tâches à effectuer durant toutes les phases du cycle de vie du module
            Dim testCompleteState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks fail, neither document nor application settings are
            ' restored in this call.
            If testCompleteState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'S'il y a une erreur lors des CommonTasks le module n'a pas pu quitter le fichier.
                If testCompleteState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' le  fichier n'a pas pu etre fermé du fais de la non sauvegarde de l'utilisateur et des quittances oubliés
                    'ON appel tout de même le manager pour qu'il ferme tous les documents et template
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'on renvoie l'html si l'etape du close all files s'est mal déroulé
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If
            'Restaure les paramètres utilisateurs du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'On ferme tous les fichiers qui aurraient pu reste ouvert
            testCompleteState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testCompleteState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If
            'Restaures les parametres utilisateurs de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'On appel tout de meme le manager pour fermer tous les documents + template de la boite
            testCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If testCompleteState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If
        Catch DoBaseExeption As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw 'attention log deja fait
        Catch Exp As System.Exception
            Dim DoBaseExeption As WindowsApplicationException
            DoBaseExeption = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Exp)
            DoBaseExeption.ErrorNumber = enuExceptionNumber.AU3x4106_TestComplete_Error
            Trace.TraceError("Error : " & DoBaseExeption.ToString)     'log technique
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw DoBaseExeption
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region


End Class
