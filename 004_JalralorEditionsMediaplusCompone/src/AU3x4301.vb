' Implements an assigned unit that prepares, opens, checks and then closes a Word document over
' four lifecycle phases. PreInit checks that the application is installed, empties the template
' folder and saves application settings into pioUserParameters. Init copies the working file and
' the template files, then opens the copied file in Word. PreTest runs a chain of checks on that
' open document, and TestComplete restores the saved settings and closes files. pioUserParameters
' is filled only by PreInit, so PreInit must run before the other phases. Every phase returns a
' non-OK ReadyState as soon as one appears and wraps unexpected exceptions with an error number
' for that phase.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Jalralor.Editions.Common.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports sysPath = System.IO.Path
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

#Region "AU3x4301"
''' <summary>
''' Each overridden phase does its own work first and only then hands over to the matching base
''' Manager method, which supplies the final ReadyState when everything here succeeded.
''' </summary>
Class AU3x4301
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Déclaration des variables"
    ''' <summary>
    ''' Holds the settings captured in PreInit by SaveParamApplication and later used by
    ''' SaveParamDocument, IsNumberparagraphOK and the restore calls in TestComplete; it stays
    ''' Nothing until PreInit has run.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters
#End Region

#Region "Déclaration des enumerations privées"
#End Region

#Region "Déclaration des constantes privées"
#End Region

#Region "Type Publics"
#End Region

#Region "Constructeur"
#End Region

#Region "Déclaration des propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    '''<summary>
    '''Propriété protégée permettant de récupérer un objet gérant les différents path des dossiers propres aux Assigned Units
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' The same object is also indexed as Paths(Me.Resources) elsewhere, which calls its
            ' default member with the resources to get the working folder path used as a copy
            ' destination and for closing files.
            Return MyBase.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes Publiques"
    ''' <summary>
    ''' Checks the installation first and stops there on failure, so the working folder is not
    ''' emptied and no settings are saved when the application is missing.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Déclaration de l'article dans la base de registre
            Dim lioReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than OK is returned as is, which skips MyBase.PreInit.
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lioReadyState
            End If
            'On vide le repertoire de travail
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Me.Resources))
            'on effectue les traitements communs avec l'article 1475
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            'Sauvegarde des paramètres application propres à l'article 4301
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException thrown further down already carries its own error
            ' number, so it is rethrown unchanged rather than wrapped again.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped so that callers see the PreInit error number, with
            ' the original kept as the inner exception.
            Dim lioException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            lioException.ErrorNumber = CInt(enuExceptionNumber.AU3x4301_PreInit_Error)
            Trace.TraceError("Error : " + lioException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lioException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only after all local steps succeed.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Lance les opérations d'installation de l'article.
    ''' Copie local des fichiers 
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Init() As ReadyState
        ' Set to Nothing in Finally, which only drops this reference; the document itself stays
        ' open in Word for the later phases.
        Dim liWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim folderinfoEditions As FolderInfos
        Dim fileinfo1 As FileInfos
        Dim folderinfoTemplate As FolderInfos
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'Copie local pour la structure de dossiers jalralor
            folderinfoEditions = New FolderInfos()
            folderinfoEditions.SourceFolder = Paths.SourceFilePath
            folderinfoEditions.DestinationFolder = Paths(Me.Resources)
            ' This single entry copies the source file under a new name, because both names come
            ' from the resources.
            fileinfo1 = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderinfoEditions.FileInfosList.Add(fileinfo1)
            FileSystem.FileCopy(folderinfoEditions)
            'Copie local pour le template
            folderinfoTemplate = New FolderInfos()
            folderinfoTemplate.SourceFolder = Paths.SourceFilePath
            folderinfoTemplate.DestinationFolder = Paths.FullTemplatePath(Me.Resources)
            ' Unlike the first copy, no FileInfos entries are added to this one.
            FileSystem.FileCopy(folderinfoTemplate)

            With ApplicationManager.Application.Documents

                ' Opens the file by combining the same destination folder and
                ' File_DestinationName_1 that the first copy used, so Word opens the copy just
                ' made; GetFullPath makes the path absolute.
                liWordDoc = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(folderinfoEditions.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            End With
            liWordDoc.Activate()
            If Not liWordDoc Is Nothing Then
                ' After Activate, the active window is the new document's window, so that window
                ' is the one maximized.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des paramètres du document propres à l'article 4301
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'on effectue les traitements'complémentaires visant à copier les fichiers spécifiques
            'et à les renommer. Cette méthode est commune aux article 4301 et 4306
            My.Component.Init.FinalTasks(Me.Resources, Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim lioException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            lioException.ErrorNumber = CInt(enuExceptionNumber.AU3x4301_Init_Error)
            Trace.TraceError("Error : " + lioException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw lioException
        Finally
            ' Clears the local references so the COM document object is not held after Init
            ' returns.
            folderinfoEditions = Nothing
            fileinfo1 = Nothing
            folderinfoTemplate = Nothing
            liWordDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim liWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim lioReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Each check runs only when the one before it returned OK, and the first non-OK state
            ' is returned unchanged. For example, if GetDocument fails, IsDocumentActive,
            ' IsNumberparagraphOK and IsBookmarkOK never run.
            lioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lioReadyState.ReadyState = ReadyState.EnuReadyState.OK Then
                ApplicationManager.Activate()
                ' Builds the document path the same way Init did, from the working folder and
                ' File_DestinationName_1, and passes liWordDoc in so the following checks receive
                ' the document.
                lioReadyState = My.Component.PreTest.GetDocument(Me.Resources, liWordDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
                If lioReadyState.ReadyState = ReadyState.EnuReadyState.OK Then
                    lioReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, liWordDoc)
                    If lioReadyState.ReadyState = ReadyState.EnuReadyState.OK Then
                        ' The paragraph check takes the settings saved in PreInit.
                        lioReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, liWordDoc, pioUserParameters)
                        If lioReadyState.ReadyState = ReadyState.EnuReadyState.OK Then
                            ' These are the bookmark names IsBookmarkOK is given to check in the
                            ' document.
                            Dim lstrTabSignets() As String = {"e01", "s01", "t01"}
                            lioReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, liWordDoc, lstrTabSignets)
                            ' The empty OK branch falls through past the whole chain to
                            ' MyBase.PreTest.
                            If lioReadyState.ReadyState = ReadyState.EnuReadyState.OK Then
                            Else
                                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                                Return lioReadyState
                            End If
                        Else
                            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                            Return lioReadyState
                        End If
                    Else
                        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                        Return lioReadyState
                    End If
                Else
                    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return lioReadyState
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return lioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim lioException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            lioException.ErrorNumber = CInt(enuExceptionNumber.AU3x4301_PreTest_Error)
            Trace.TraceError("Error : " + lioException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lioException
        Finally
            ' Drops the local document reference only and does not close the document.
            liWordDoc = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' When CommonTasks returns a non-OK state, none of the restore or close steps below
            ' run.
            Dim lioReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                ' On a 2 cas que vérifie la fermeture de tous les documents dans le cas où la méthode CommonTasks génère une erreur
                ' Cas 1 : cas où tous les documents ne sont pas fermés 
                ' Cas 2 : cas où un document impacté est malvenu dans Word et fermé de force
                If lioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lioReadyStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If lioReadyStateClose.ReadyState <> ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lioReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If
            'Restauration des paramètres sauvegardés en mode document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'Fermeture des fichiers autres
            lioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure to close the other files returns early, so the application settings are
            ' not restored and the final folder sweep is skipped.
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If
            'Restauration des paramètres sauvegardés en mode application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' A final sweep closes anything still open from either the working folder or the
            ' template folder before MyBase.TestComplete runs.
            lioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lioReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim lioException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            lioException.ErrorNumber = CInt(enuExceptionNumber.AU3x4301_TestComplete_Error)
            Trace.TraceError("Error : " + lioException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lioException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Méthodes Privées"
#End Region

#Region "Gestion des exceptions"
    ''' <summary>
    ''' These values are written into ErrorNumber by each phase's generic catch so that a wrapped
    ''' exception shows which phase of this unit failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4301_PreInit_Error = 2021325
        AU3x4301_Init_Error = 2021327
        AU3x4301_InitComplete_Error = 2021328
        AU3x4301_PreTest_Error = 2021329
        AU3x4301_Test_Error = 2021331
        AU3x4301_TestComplete_Error = 2021332
    End Enum
#End Region

End Class
#End Region
