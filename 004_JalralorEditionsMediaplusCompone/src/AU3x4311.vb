Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports System
Imports System.Diagnostics
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' <summary>
''' Runs one Word exercise through the phases PreInit, Init, PreTest and TestComplete.
''' pioUserParameters carries the settings saved in PreInit into all the later phases.
''' </summary>
Friend Class AU3x4311
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Members & Properties "

    'Members
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Guid Property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    Protected Overloads Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Life and Death "

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers set on the wrapped exceptions, one per phase. They run in sequence from
    ''' 2021450 to 2021455.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Une erreur est survenue à la pré-initialisation.
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4311_PreInit_Error = 2021450

        ''' <summary>
        ''' Une erreur est survenue durant l'initialisation.
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4311_Init_Error = 2021451

        ''' <summary>
        ''' Une erreur est survenue durant l'initialisation complete.
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4311_InitComplete_Error = 2021452

        ''' <summary>
        ''' Une erreur est survenue durant le pretest.
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4311_PreTest_Error = 2021453

        ''' <summary>
        ''' Une erreur est survenue durant le test.
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4311_Test_Error = 2021454

        ''' <summary>
        ''' Une erreur est survenue durant le testcomplete.
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4311_TestComplete_Error = 2021455
    End Enum

#End Region

#Region " PreInit "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")

        'Overridable phase
        Try

            ' is Application Word Installed ?
            Dim reState As ReadyState
            reState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than 1 is returned as it stands. The template folder is then not
            ' emptied, no settings are saved and pioUserParameters stays Nothing, so the later
            ' phases must not run after this return.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return reState
            End If


            ' Renseignement dans la section recette pour la gestion des versions antérieures.
            'Vide du dossier Modele JALRALOR
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Modif du contexte prépresse
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Pour recupérer les données du fichier options avant intervention du gedetypo
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch Ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own error number is kept.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number, and the original is
            ' kept as the inner exception.
            Dim [New] As New WindowsApplicationException( _
              String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            [New].ErrorNumber = enuExceptionNumber.AU3x4311_PreInit_Error
            Trace.TraceError(String.Format("Error : {0}", [New].ToString))
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw [New]
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        DebutTrace(Me.GetType.ToString, "Init")

        'Seconde partie : copie du fichier dans le dossier Common Puis le dossier modèle
        Dim FichiersInfos As FileInfos
        Dim ModelInfo As FolderInfos
        Dim SourcFileInfos As FolderInfos
        Dim fic As Microsoft.Office.Interop.Word.Document = Nothing

        'Overridable phase
        Try

            'FileCopy du fichier gerbage dans le dossier user
            'COPIE DANS LE DOSSIER COMMON
            SourcFileInfos = New FolderInfos

            ' The first copy goes to the common folder. The exercise file is copied under
            ' File_DestinationName_1, which may differ from its source name.
            SourcFileInfos.SourceFolder = Paths.SourceFilePath
            SourcFileInfos.DestinationFolder = Paths(Resources)
            FichiersInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            SourcFileInfos.FileInfosList.Add(FichiersInfos)

            FileSystem.FileCopy(SourcFileInfos)

            'COPIE DANS LE DOSSIER MODELE
            ModelInfo = New FolderInfos

            ' The second copy goes into the template folder that PreInit emptied.
            ModelInfo.SourceFolder = Paths.SourceFilePath
            ModelInfo.DestinationFolder = Paths.FullTemplatePath(Resources)

            FileSystem.FileCopy(ModelInfo)


            With My.Component.ApplicationManager.Application.Documents
                ' This path must match the one PreTest passes to GetDocument. Both combine
                ' Paths(Resources) with File_DestinationName_1.
                fic = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(SourcFileInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

                fic.Activate()

                If fic IsNot Nothing Then
                    ' Maximizes the window that is active after the opened document was activated.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

            End With

            'restaure les options de l'utilisateur
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' Contôle de qualité ==> faux positif sur 5106
            My.Component.Init.FinalTasks(Resources, Paths)


        Catch Ex As WindowsApplicationException
            ' Rethrown as is to keep its own error number.
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Wrapped with the Init error number, keeping the cause as the inner exception.
            Dim [New] As New WindowsApplicationException( _
              String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            [New].ErrorNumber = enuExceptionNumber.AU3x4311_Init_Error
            Trace.TraceError(String.Format("Error : {0}", [New].ToString))
            FinTrace(Me.GetType.ToString, "Init")
            Throw [New]
        Finally
            ' This only drops the local references. The document stays open in Word for PreTest,
            ' which looks it up by path.
            SourcFileInfos = Nothing
            FichiersInfos = Nothing
            ModelInfo = Nothing
            fic = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " PreTest "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")

        Dim doc As Microsoft.Office.Interop.Word.Document = Nothing

        'Overridable phase
        Try

            'Contexte Office 2007
            Dim reState As ReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' The checks run in order and the first state other than 1 is returned. Later checks
            ' and the base PreTest are skipped in that case.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return reState
            End If


            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Ouverture du document Word
            reState = My.Component.PreTest.GetDocument(Resources, doc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return reState
            End If

            'Activation document Word
            reState = My.Component.PreTest.IsDocumentActive(Resources, doc)
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return reState
            End If

            'Vérification du nombre de colonnes/paragraphe
            reState = My.Component.PreTest.IsNumberparagraphOK(Resources, doc, pioUserParameters)
            ' The column check compares against the settings saved in PreInit, so
            ' pioUserParameters must not be Nothing here.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return reState
            End If

            ' test de detection de la balise
            Dim mybokeys() As String = {"e01"}
            reState = My.Component.PreTest.IsBookmarkOK(Resources, doc, mybokeys)
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return reState
            End If

        Catch Ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim [New] As New WindowsApplicationException( _
              String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType.ToString), ex)
            [New].ErrorNumber = enuExceptionNumber.AU3x4311_PreTest_Error
            Trace.TraceError(String.Format("Error : {0}", [New].ToString))
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw [New]
        Finally
            ' This only drops the local reference and does not close the document.
            doc = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region " TestComplete "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        'Overridable phase
        Try

            'TESTCOMPLETE
            'Contexte Office 2007
            Dim reState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Only a state other than 1 enters this branch. Files in the working and template
            ' folders are closed only when the state is 0. Any other state returns with those
            ' files left open.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'Ajout de la condition pour ne pas refermer les documents si la valeur de zero 
                'provient de la fermeture du doc à la fin du test complet.
                If reState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim reStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' When closing fails, its state is returned instead of the original one.
                    If reStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return reStateClose
                    End If
                End If

                ' Here closing succeeded or was not attempted, and the state from CommonTasks is
                ' returned.
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return reState
            End If

            'restaurer les params user du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Ferme Word sauf le Document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer tous les autres documents
            reState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document settings were restored above while the working file was still open, and
            ' CloseWorkingFile ran after that. Application settings are restored only once the
            ' other files are closed.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return reState
            End If


            'remettre les opt du user
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' ne pas toucher la source
            reState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Only the working and template folders are passed. Files in Paths.SourceFilePath are
            ' not closed here.
            If reState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return reState
            End If

        Catch Ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim [New] As New WindowsApplicationException( _
              String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType.ToString), ex)
            [New].ErrorNumber = enuExceptionNumber.AU3x4311_TestComplete_Error
            Trace.TraceError(String.Format("Error : {0}", [New].ToString))
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw [New]
        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only after every close step returned 1.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
