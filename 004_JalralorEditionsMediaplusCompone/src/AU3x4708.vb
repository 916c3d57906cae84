' Drives one Word-based assigned unit through the manager's phases. PreInit checks the client
' application, empties the template folder and saves application settings. Init copies two
' resource-named files, opens the first in Word and applies document settings. InitComplete makes
' the open document a form-letter mail merge fed by the second file. PreTest validates that
' document, and TestComplete restores settings and closes files. Settings saved in PreInit live in
' pioUserParameters and are reused by Init and TestComplete, so PreInit must run first on the same
' instance.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component


''' / -----------------------------------------------------------------------------
''' Project	 : AU3x4708
''' Class	 : AU3x4708
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Description :  AU3x4708
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class AU3x4708
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Application settings captured by PreInit. Init passes them to SaveParamDocument, and
    ''' TestComplete passes them to both restore calls. The field stays Nothing if PreInit returned
    ''' early or failed, and Nothing is then what those later phases receive.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase builds when it wraps an
    ''' unexpected exception. Only the first member is set explicitly and the rest count up by one,
    ''' so Init_Error is 2021892 and TestComplete_Error is 2021896. No method in this class raises
    ''' Test_Error.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ' --- AU3x4708
        AU3x4708_PreInit_Error = 2021891
        AU3x4708_Init_Error
        AU3x4708_InitComplete_Error
        AU3x4708_PreTest_Error
        AU3x4708_Test_Error
        AU3x4708_TestComplete_Error
    End Enum

#Region " Declaration variables "

Public Overrides ReadOnly Property Guid() As Guid
' --- Identifiant unique
Get
Return Nothing
End Get
End Property

#End Region

#Region " Rubans "

#End Region

#Region " Properties "


   
    ''' <summary>
    ''' Declared Overloads with the same signature, so it hides the base member of that name. Both
    ''' accessors go straight to pioPaths. The source folder, the destination folder
    ''' Paths(Resources) and FullTemplatePath are all read through this object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " methodes "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' La phase PreInit est utilisée pour tester la présence d'Jalralor Mediaplus et les applications cliente
    ''' Il est deconseillé d'aller inserer des menus dans l'application. L'application n'étant pas lancé à l'exécution de cette commande (Exemple:'PreInit Word)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState


        ' DebutTrace opens a trace span that FinTrace closes. Every return and throw path in each
        ' phase calls FinTrace exactly once, so the pair stays matched.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' --- verifie si le client est installé
            objReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' When the application is not ready, the helper's state is returned untouched. This
            ' happens before the template folder is emptied or settings are saved, so
            ' pioUserParameters stays unset.
            If objReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReadyState
            End If

            ' Clears the template folder so the template copy in Init starts from an empty target.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' --- Réalise les tâches communes à la phase PreInit d'un client basé sur la gestion des paramètres Jalralor
            ''' <param name="ApplicationProcessName">Nom de l'application: exemple :"winword"</param>
            ''' <param name="Resources">Ressources</param>
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, Resources)

            ' --- Sauve les parame§tres de l'application pour modification dans Init
            ''' <param name="Resources">Ressources</param>
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' The exception is already a WindowsApplicationException from a helper. The trace is
            ' closed and it is rethrown as is, keeping its own ErrorNumber.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as inner exception, tagged with this
            ' phase's number, logged, and thrown. The other phases follow the same pattern.
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x4708_PreInit_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step above succeeded. The base implementation supplies the final
        ' ReadyState.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        ' Declared outside the inner Try so the outer Finally can drop the reference on every exit
        ' path.
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim objFileInfos As Base.Component.FileInfos
        Dim objFolderInfos As Base.Component.FolderInfos
        Dim objTemplateFolderInfos As Base.Component.FolderInfos

        Try

            Try
                '-------------------
                ' --- Copie des fichiers
                '-------------------
                objFolderInfos = New Base.Component.FolderInfos

                objFolderInfos.SourceFolder = Paths.SourceFilePath
                ' Paths(Resources) is the working destination folder. InitComplete, PreTest and
                ' TestComplete read the same value to find the copied files.
                objFolderInfos.DestinationFolder = Paths(Resources)
                ' Each FileInfos pairs a source and a destination file name read from resources.
                ' Entry 1 is the document opened below, and entry 2 is the mail merge data source
                ' used in InitComplete.
                objFileInfos = New Base.Component.FileInfos(CType(Resources, Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
                objFolderInfos.FileInfosList.Add(objFileInfos)
                objFileInfos = New Base.Component.FileInfos(CType(Resources, Base.V1.ResourceManager).GetStringValue("File_SourceName_2"), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))
                objFolderInfos.FileInfosList.Add(objFileInfos)
                Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

                '-------------------
                ' --- Copie TEMPLATE
                '-------------------
                objTemplateFolderInfos = New Base.Component.FolderInfos

                objTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
                ' Uses the same source folder as the first copy but adds no file entries. The
                ' target is the template folder that PreInit emptied.
                objTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)
                client.Plugin.Base.Component.FileSystem.FileCopy(objTemplateFolderInfos)

                ' Opens the copy of File_DestinationName_1 by absolute path, since GetFullPath
                ' turns a relative destination folder into a full path before Word opens it.
                ' Activate makes it the ActiveDocument that InitComplete works on.
                objDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
                objDocument.Activate()
                If Not objDocument Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

                ' --- Modifie les paramêtres de l'application pour calcul uniquement manuel
                ''' <param name="pioUserParameters">Définit les parametres utilisateur d'une application Office</param>
                My.Component.Init.SaveParamDocument(pioUserParameters)

                ' --- Réalise les tâches communes à la phase finale d'initialisation
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw
            Catch ex As Exception
                Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                objEx.ErrorNumber = enuExceptionNumber.AU3x4708_Init_Error
                Trace.TraceError("Error : " & objEx.ToString())
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Throw objEx
            End Try

        Finally
            ' Runs after success and after either rethrow. It only clears local references and
            ' does not close the Word document, which stays open for InitComplete.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objTemplateFolderInfos = Nothing
            objDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Reached after the Finally when nothing was thrown. Base Init gives the ReadyState.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' With no open document the mail merge setup is skipped silently, and the base result
            ' is still returned.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Fields are refreshed before the document becomes a form letter. OpenDataSource
                ' then attaches the second copied file from the same working folder, and Save
                ' persists these settings into the copy opened in Init.
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))))
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x4708_InitComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function PreTest, effectue les actions nécessaires au démarrage d'une unité de test. y compris le lancement de l'application
    ''' </summary>
    ''' <returns>Instance ATUnitInfo, comportant un flag ReadyState avec 4 états possibles : 
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim objDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim objReadyState As Base.AssignedUnit.ReadyState

            ' --- Réalise les tâches communes à la phase PreTest
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check in this phase returns the first non-Ok state it meets, so later checks
            ' run only on a document that passed the earlier ones.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            ' --- On active l'application
            My.Component.ApplicationManager.Activate()

            ' --- Récupère le Document de la tâche PreTest
            objReadyState = My.Component.PreTest.GetDocument(Resources, objDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' GetDocument is given the same path Init opened, and objDocument, passed in as
            ' Nothing, is the document the following checks use.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            ' --- Vérifie que le document est actif
            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, objDocument)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If


            ' Bookmark names handed to IsBookmarkOK, which checks them against the document
            ' obtained above.
            Dim strBookmarks() As String = {"e01", "s01"}
            objReadyState = My.Component.PreTest.IsBookmarkOK(Resources, objDocument, strBookmarks)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

            ' Runs after the bookmark check on the same document, so a bookmark problem is
            ' reported before the merge state is examined.
            objReadyState = My.Component.PreTest.isMergedDocument(Resources, objDocument)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x4708_PreTest_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw objEx
        Finally
            ' Clears only the local reference. Nothing in this phase closes the document.
            objDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim objReadyState As Base.AssignedUnit.ReadyState

            ' --- Réalise les tâches communes à la phase finale de wpe.
            ''' <param name="Resources">Ressources</param>
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' --- Pas d'erreur fatale?
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' --- Non, erreur retournée, l'application a-t-elle été lancée?
                If objReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' --- Oui, ferme tous les fichiers des dossiers des produits
                    Dim objCloseReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' On the None path, files in the working and template folders are closed
                    ' first. A failure there is returned instead of the CommonTasks state;
                    ' otherwise the CommonTasks state is returned.
                    If objCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return objCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                ' Any non-Ok state skips the restore and close steps below, so the saved settings
                ' are not applied back in that case.
                Return objReadyState
            End If

            ' --- Modifie les paramêtres de l'application pour calcul automatique du document
            ''' <param name="pioUserParameters">Définit les parametres utilisateurs d'une application Office</param>
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' --- Ferme le fichier de travail sans sauvegarder les modifications
            ''' <param name="Resources">Ressources</param>
            ''' <param name="epSaveOption">epSaveOption : Option d'enregistrement</param>
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' --- Ferme tous les autres fichiers
            ''' <param name="Resources">Ressources</param>
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The cleanup steps run in a fixed order: document settings are restored while the
            ' working file is still open, then the working file is closed, then the other files. A
            ' failure closing other files returns before the application settings are restored.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

            ' --- Restaure les paramêtres de l'application
            ''' <param name="pioUserParameters">Définit les parametres utilisateurs d'une application Office</param>
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Last, files under the working and template folders are closed, using the same call
            ' as on the None path above.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x4708_TestComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw objEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Base TestComplete decides the result only after all cleanup steps succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
