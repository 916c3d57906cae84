Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports AppCom = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component
Imports enuReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState
Imports Microsoft.Office.Interop.Word

''' <summary>
''' Each phase below runs after the previous one and shares pioUserParameters: PreInit saves the
''' settings, Init and PreTest use them, and TestComplete restores them.
''' </summary>
Friend Class AU3x4413
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' This is set only in PreInit, after the installation check succeeds. If that check fails
    ''' or throws, it stays Nothing for the later phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    '''     Identifiant de la classe
    ''' </summary>
    ''' <remarks>
    '''     <para><b>Date de création : </b>27/08/2007</para>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Accésseur sur l'objet qui gère les chemins des fichiers
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Shadows hides the base Paths, so only code going through this class gets the
            ' Word-specific Paths type. A call made through a base-class reference gets the
            ' base member instead.
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    '''     On vérifie : 
    '''     <br />
    '''     - L'application est installée
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <remarks>
    '''     <para><b>Date de création : </b>27/08/2007</para>
    ''' </remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path, whether a return or a throw, calls FinTrace exactly once, so each
        ' DebutTrace is paired with one FinTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' S'il n'y a pas d'erreur on continue
            lReadyState = AppCom.PreInit.isApplicationInstalled(Resources)
            ' Returning here skips emptying the template folder and saving the settings, so
            ' TestComplete has nothing saved to restore.
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            End If

            ' This must run before Init, because Init copies the two template files into this
            ' same folder.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' Execute une suite d'instruction commune à toutes les classes "CommandComponent"
            AppCom.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des paramètres de l'application
            pioUserParameters = AppCom.PreInit.SaveParamApplication(Resources)

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber is
            ' kept. Only other exceptions are wrapped with this phase's number.
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4413_PreInit_Error
            ' The error is traced once, at the point of wrapping. Rethrown
            ' WindowsApplicationExceptions are not traced again here.
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''     On :
    '''     <br />
    '''     - On met la description de la réponse dans le dossier data de l'application, si un fichier du même nom existe on l'écrase
    '''     <br />
    '''     - Ouverture de l'application
    '''     <br />
    '''     - Ouverture du document indiqué en paramètre
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <remarks>
    '''     <para><b>Date de création : </b>27/08/2007</para>
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim lFolderInfosEditedFile, lFolderInfosTemplate As FolderInfos
        Dim lFileInfosEditedFile, lFileInfosTemplate1, lFileInfosTemplate2 As FileInfos
        Dim lWordDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            'Copie des fichiers présents dans le workingfolder vers le dossier data de l'application
            lFolderInfosEditedFile = New FolderInfos
            lFolderInfosEditedFile.SourceFolder = Paths.SourceFilePath
            ' The edited document goes to Paths(Resources). PreTest looks for it there, and
            ' TestComplete closes files from there.
            lFolderInfosEditedFile.DestinationFolder = Paths(Resources)
            lFileInfosEditedFile = New FileInfos(Resources.GetStringValue("File_SourceName_3"), _
                                                 Resources.GetStringValue("File_DestinationName_3"))
            lFolderInfosEditedFile.FileInfosList.Add(lFileInfosEditedFile)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lFolderInfosEditedFile)

            'Copie des fichiers présents dans le workingfolder vers le dossier data de l'application
            lFolderInfosTemplate = New FolderInfos
            lFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            ' The two templates go to the template folder, which PreInit emptied beforehand.
            lFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
            lFileInfosTemplate1 = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lFileInfosTemplate2 = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            lFolderInfosTemplate.FileInfosList.Add(lFileInfosTemplate1)
            lFolderInfosTemplate.FileInfosList.Add(lFileInfosTemplate2)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lFolderInfosTemplate)

            'Ouverture du document à évaluer
            lWordDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(lFolderInfosEditedFile.DestinationFolder, Resources.GetStringValue("File_DestinationName_3"))))
            ' Activating the document here is what PreTest later checks with IsDocumentActive.
            lWordDocument.Activate()
            If Not lWordDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'Supprime l'affichage des informations supplémentaires des botes de dialogues
            AppCom.Init.SaveParamDocument(pioUserParameters)

            'Tâches supplémentaires à la fin de Init
            AppCom.Init.FinalTasks(Resources, Paths)

        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4413_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNewException
        Finally
            'Libère la mémoire du objets
            lFolderInfosEditedFile = Nothing
            ' Only the local references are cleared. The document stays open in Word after
            ' Init.
            lFileInfosEditedFile = Nothing
            lFolderInfosTemplate = Nothing
            lFileInfosTemplate1 = Nothing
            lFileInfosTemplate2 = Nothing
            lWordDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    '''     On vérifie que le document à évaluer est ouvert et actif
    '''     <br />
    '''     On vérifie la numérotation des paragraphes du document
    '''     <br />
    '''     On verifie qu'il existe le marque page e01
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <remarks>
    '''     <para><b>Date de création : </b>27/08/2007</para>
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim lWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            lReadyState = AppCom.PreTest.CommonTasks(Resources)
            ' Each check returns its own ReadyState on failure, and the checks after it do not
            ' run. The base PreTest is reached only if all of them succeed.
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'On placera l'application en premier plan
            AppCom.ApplicationManager.Activate()

            'Récupère le document à évaluer
            lReadyState = AppCom.PreTest.GetDocument(Resources, lWordDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3"))))
            ' The path used to find the document is built from the same folder and
            ' File_DestinationName_3 key that Init used to open it. Changing either place
            ' alone breaks the lookup.
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            'Vérifie que le document demandé soit l'actif
            lReadyState = AppCom.PreTest.IsDocumentActive(Resources, lWordDocument)
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' The numbering check receives the settings saved in PreInit.
            lReadyState = AppCom.PreTest.IsNumberparagraphOK(Resources, lWordDocument, pioUserParameters)
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If

            ' The bookmark names are passed as an array, so the single required name "e01" can
            ' be extended.
            lReadyState = AppCom.PreTest.IsBookmarkOK(Resources, lWordDocument, New String() {"e01"})
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lReadyState
            End If


        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4413_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewException
        Finally
            lWordDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    '''     Restaure les paramètres enrigistrés durant la phase de Preinit
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <remarks>
    '''     <para><b>Date de création : </b>27/08/2007</para>
    ''' </remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = AppCom.TestComplete.CommonTasks(Resources)
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                'Si Other Error , find sinon poursuivre
                If lReadyState.ReadyState = enuReadyState.None Then
                    Dim lReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = AppCom.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If closing fails, the close result is returned and the original
                    ' OtherError state is lost.
                    If lReadyStateClose.ReadyState <> enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lReadyStateClose
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            'Restaure les paramètres du documents
            AppCom.TestComplete.RestoreParamDocument(pioUserParameters)

            ' on ferme le fichier de travail
            AppCom.TestComplete.CloseWorkingFile(Resources, 3)

            'Ferme les autres fichiers Word  
            lReadyState = AppCom.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips restoring the application settings and closing the files in
            ' the data and template folders.
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If

            ' on restaure les parametres
            AppCom.TestComplete.RestoreParamApplication(pioUserParameters)


            ' This runs last, after the settings are restored, and covers both the data folder
            ' and the template folder.
            lReadyState = AppCom.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If lReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lReadyState
            End If
        Catch objException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = enuExceptionNumber.AU3x4413_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objNewException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' The catch block of each phase sets the matching value as the ErrorNumber of the wrapping
    ''' exception.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4413_PreInit_Error = 2021588
        AU3x4413_Init_Error = 2021589
        AU3x4413_InitComplete_Error = 2021590
        AU3x4413_PreTest_Error = 2021592
        AU3x4413_Test_Error = 2021593
        AU3x4413_TestComplete_Error = 2021594
    End Enum
End Class
