Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
''' -----------------------------------------------------------------------------
''' Group:          AssignedUnit
''' Class:          AU3x4409
''' Project:        mediaplus ; bibliotheque JALRALOR (2.1)
''' Module:         3 : Creation de l'EDL
''' Sous Module:    4 : Creation et gestion du document dans Word
''' AssignedUnit:   9 : Exportation en EAD et EML
''' Module:         EDL
''' Traitement:     2 - En série
''' Tests:          Test en lecture, Test en écriture, Test d'exploitation complète
''' Configuration:  1 - Sans field, Avec métathèque dans le même document (à l'interieur)
''' Description:    1 - Catalogue
'''                 2 - Export EAD
'''                 3 - Export EML
''' <remarks></remarks>
Friend Class AU3x4409
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit with the user's Word settings, passed to SaveParamDocument in Init, and
    ''' restored in TestComplete. It stays Nothing if PreInit exits before saving them.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' One consecutive code per phase, from 2021213 to 2021218. Each phase's catch-all handler
    ''' stamps its code onto the wrapped exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' PreInit - Erreur lors de la pré - initialisation
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4409_PreInit_Error = 2021213

        ''' <summary>
        ''' Init - Erreur lors de l'initialisation
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4409_Init_Error = 2021214

        ''' <summary>
        ''' InitComplete - Erreur lors de la régularisation de l'initialisation
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4409_InitComplete_Error = 2021215

        ''' <summary>
        ''' PreTest - Erreur lors de la pré - initialisation du test
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4409_PreTest_Error = 2021216

        ''' <summary>
        ''' Test - Erreur lors du test
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4409_Test_Error = 2021217

        ''' <summary>
        ''' TestComplete - Erreur lors de la régularisation du test
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4409_TestComplete_Error = 2021218
    End Enum

    ''' <summary>
    ''' Identifiant Unique de l'application
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Path de l'unite
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pré - Initialisation des composants de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Verification que l'application Word est installée
            PreInit = Word.AssignedUnits.My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than ContinueExecutionState is returned unchanged. The template
            ' folder is then not emptied, the user settings are not saved, and the base PreInit is
            ' not called.
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            ' vidage du dossier template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Taches communes
            Word.AssignedUnits.My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' enregistrement des paramètres utilisateur
            Me.pioUserParameters = Word.AssignedUnits.My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ExceptionWindows As WindowsApplicationException
            ' Exceptions already of this type are rethrown untouched so that the error number set
            ' lower down survives. Only foreign exceptions are wrapped with this unit's code.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Levee d'erreur d'application
            Dim NewEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                ex)

            NewEx.ErrorNumber = enuExceptionNumber.AU3x4409_PreInit_Error
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewEx
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after the installation check, the folder emptying and the
        ' settings capture have all succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisation des composants de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Document As Microsoft.Office.Interop.Word.Document = Nothing
        Dim FileInformations As Client.Plugin.Base.Component.FileInfos
        Dim FolderInformations As Client.Plugin.Base.Component.FolderInfos
        Dim TemplateFolderInformations As Client.Plugin.Base.Component.FolderInfos

        DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Declared outside the inner Try so that the inner Catch clause can bind to this
            ' variable by name.
            Dim ExceptionWindows As WindowsApplicationException
            Try
                'Copie de la source dans la destination
                FolderInformations = New Client.Plugin.Base.Component.FolderInfos
                FolderInformations.SourceFolder = Paths.SourceFilePath
                FolderInformations.DestinationFolder = Paths(Resources)
                ' The file is copied under its destination name, and the same resource key is used
                ' to open it below. Both places must keep reading File_DestinationName_1.
                FileInformations = New Client.Plugin.Base.Component.FileInfos( _
                     Resources.GetStringValue("File_SourceName_1"), _
                     Resources.GetStringValue("File_DestinationName_1"))
                FolderInformations.FileInfosList.Add(FileInformations)
                Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInformations)

                'Copie de la source dans template
                TemplateFolderInformations = New Client.Plugin.Base.Component.FolderInfos
                TemplateFolderInformations.SourceFolder = Paths.SourceFilePath
                TemplateFolderInformations.DestinationFolder = Me.Paths.FullTemplatePath(Resources)
                Client.Plugin.Base.Component.FileSystem.FileCopy(TemplateFolderInformations)

                '*******************************************************************
                '  FIN DES ACTIONS D'INITIALISATION SPECIFIQUES A CETTE UNITE 
                '*******************************************************************

                ' ouverture du fichier du catalogue (doc)
                Document = Word.AssignedUnits.My.Component.ApplicationManager.Application.Documents.Open( _
                    FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(FolderInformations.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                ' Activating the document makes its window the ActiveWindow that is maximised
                ' next. It also makes it the ActiveDocument that InitComplete saves.
                Document.Activate()


                If Not Document Is Nothing Then
                    ' maximiser la vue d'affichage
                    Word.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' récupération de la liste des paramètres de Creation d'un fichier 
                Word.AssignedUnits.My.Component.Init.SaveParamDocument(Me.pioUserParameters)

                ' taches courantes finales
                Word.AssignedUnits.My.Component.Init.FinalTasks(Resources, Me.Paths)
            Catch ExceptionWindows
                FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch ex As Exception
                ' Levee d'erreur d'application
                Dim NewEx As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                    ex)

                NewEx.ErrorNumber = enuExceptionNumber.AU3x4409_Init_Error
                FinTrace(Me.GetType.ToString, "Init")
                Throw NewEx
            End Try
        Finally
            ' Runs whether Init succeeded or threw, so only this method's own references are
            ' dropped.
            FolderInformations = Nothing
            FileInformations = Nothing
            TemplateFolderInformations = Nothing

            Document = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region

#Region "InitComplete"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Régularisation de l'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Sauvegarde du document s'il y en a un d'ouvert
            If Word.AssignedUnits.My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' ActiveDocument is read only when at least one document is open. Whichever
                ' document is active at that moment is the one saved.
                Word.AssignedUnits.My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

            '*******************************************************************
            '  FIN DES ACTIONS D'INITIALISATION SPECIFIQUES A CETTE UNITE 
            '*******************************************************************

        Catch ExceptionWindows As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            ' Levee d'erreur d'application
            Dim NewEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                ex)

            NewEx.ErrorNumber = enuExceptionNumber.AU3x4409_InitComplete_Error
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewEx
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "PreTest"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' pré-test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Document As Microsoft.Office.Interop.Word.Document = Nothing

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Couches communes
            PreTest = Word.AssignedUnits.My.Component.PreTest.CommonTasks(Me.Resources)
            ' A non-continue state from the common tasks is returned as is. Word is then not
            ' brought to the front.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' Activer l'affichage de l'application
            Word.AssignedUnits.My.Component.ApplicationManager.Activate()

            '*******************************************************************
            '  FIN DES ACTIONS D'INITIALISATION SPECIFIQUES A CETTE UNITE 
            '*******************************************************************

        Catch ExceptionWindows As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            ' Levee d'erreur d'application
            Dim NewEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                ex)

            NewEx.ErrorNumber = enuExceptionNumber.AU3x4409_PreTest_Error
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewEx
        Finally

            Document = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "TestComplete"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Regularisation du Test (Restitution des données, fermeture de l'application,...)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            TestComplete = Word.AssignedUnits.My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Only ReadyStateOK gets the folder cleanup before returning. Every other non-continue
            ' state returns immediately, without restoring settings or closing anything.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If TestComplete.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseState As Client.Plugin.Base.AssignedUnit.ReadyState = Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    ' If the cleanup itself stops execution, its state replaces the ReadyStateOK
                    ' from the common tasks. Otherwise ReadyStateOK is returned.
                    If CloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseState
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' restauration des paramètres de l'application Word en cours
            Word.AssignedUnits.My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' fermeture du fichier en cours si le fichier existe
            Word.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Fermeture de tous les documents WORD
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            TestComplete = Word.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Stopping here leaves the application settings unrestored and Word running. The
            ' document settings have already been restored and the working file closed.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' restauration des paramètres de l'application Word
            Word.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' cloture de tous les fichiers des dossiers MEDIA
            TestComplete = Word.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Stopping here skips QuitApplication and the recent-file cleanup. The application
            ' settings have already been restored.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' cloture du logiciel
            Word.AssignedUnits.My.Component.ApplicationManager.QuitApplication()

            ' Vider la liste des documents recents utilises
            DeleteRecentDocument("Software\Microsoft\Office\12.0\Word\File MRU", Me.Paths.FullTemplatePath(Me.Resources) & "\" & Resources.GetStringValue("File_DestinationName_2"))

        Catch ExceptionWindows As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            ' Levee d'erreur d'application
            Dim NewEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                ex)

            NewEx.ErrorNumber = enuExceptionNumber.AU3x4409_TestComplete_Error
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewEx
        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every closing step returned
        ' ContinueExecutionState.
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Removes from the current user's hive every value under SubKey whose text contains
    ''' DocumentToDelete, compared after lower-casing both. For example, "C:\Data\Tpl\Exo.doc" is
    ''' matched by "c:\data\tpl\exo.doc". Because the match is on a substring, a target of
    ''' "C:\Tpl\a.doc" also removes an entry holding "C:\Tpl\a.docx".
    ''' </summary>
    Private Sub DeleteRecentDocument(ByVal SubKey As String, ByVal DocumentToDelete As String)

        Dim ObjRegistry As Microsoft.Win32.RegistryKey = Nothing
        Dim sKey As String = ""


        DebutTrace(Me.GetType.ToString, "DeleteRecentDocument")
        Try
            ' The key is opened writable so that DeleteValue is allowed. GetValueNames returns an
            ' array taken before the loop, so deleting values while iterating does not disturb the
            ' enumeration. Any exception raised here is caught and not rethrown, so this cleanup
            ' never makes TestComplete fail.
            Try
                ' remplissage de ObjRegistry avec la sousclef
                ObjRegistry = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey, True)

                ' parcours de toutes les clefs de la sous-clef
                For Each ValueKey As String In ObjRegistry.GetValueNames

                    ' lecture de la valeur en cours
                    sKey = ObjRegistry.GetValue(ValueKey).ToString

                    ' recherche du nom du document dans la valeur de la clef
                    If sKey.ToLower.Contains(DocumentToDelete.ToLower) Then

                        ' suppression de la clef
                        ObjRegistry.DeleteValue(ValueKey)
                    End If
                Next
                ' fermeture de la cle
                ObjRegistry.Close()

            Catch ex As Exception
                FinTrace(Me.GetType.ToString, "DeleteRecentDocument")
            End Try

        Finally
            ObjRegistry = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "DeleteRecentDocument")
    End Sub
End Class
