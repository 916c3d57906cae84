' Runs one Word exercise through the base manager's staged lifecycle: PreInit checks prerequisites
' and saves the application settings, Init copies and opens the working document and saves its
' settings, InitComplete saves it and hides the Research task pane, PreTest validates the
' document, Test scores whether the Research pane is visible, and TestComplete restores settings
' and closes files. The field pioUserParameters is the state shared across stages: it is filled in
' PreInit, extended in Init and restored in TestComplete, so the stages depend on running in that
' order. Every stage traces its entry and each of its exits. Every stage also lets
' WindowsApplicationException through unchanged and wraps any other exception with that stage's
' number from enuExceptionNumber.
Imports System.IO
Imports Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions

#Region "  Imports  "
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
#End Region

''' <summary>
''' One instance holds the state of a single run, so its lifecycle methods are expected to be called
''' in sequence on the same object.
''' </summary>
Friend Class AU3x4313
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    'Gestion des paramètres spécifiques à l'AU
    ''' <summary>
    ''' Stocke les paramètres de l'application et du document que l'on modifie,
    ''' restaurés en fin d'AU
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Identifiant de la classe
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property
    ''' <summary>
    ''' Initialise la propriété permettant d'accèder aux éléments réservés aux fichiers utilisés dans les templates écrans
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' Narrows the base pioPaths field to the Word-specific Paths type; CType throws
            ' InvalidCastException if the field holds an object of an unrelated type.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    'Invalide les méthodes nécessaires au bon déroulement de la classe
#Region " PreInit "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/PreInit' />
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path of each stage, including early returns and catch blocks, calls FinTrace,
        ' so each DebutTrace has a matching end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Demande si les applications nécessaires à la phase de test sont installées
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' A non-Ok state is returned before the template folder is emptied and before the
            ' application settings are saved, so pioUserParameters stays unset in that case.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            'Suppression des fichiers s'il y en a
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch appExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack and ErrorNumber of exceptions that the helper
            ' components already raised as WindowsApplicationException.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped here so callers see a single exception type carrying
            ' a number that identifies this stage.
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = AU3x4313.enuExceptionNumber.AU3x4313_PreInit_Error
            Trace.TraceError("Error : " & _exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw _exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class result is returned rather than a fixed Ok, so the base PreInit
        ' still runs after this stage's own work.
        Return MyBase.PreInit
    End Function
#End Region

#Region " Init "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/Init0' />
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myDocument As Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myfileInfos As Client.Plugin.Base.Component.FileInfos
        Dim myFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim myFolderInfosTemplate As Client.Plugin.Base.Component.FolderInfos
        Try
            ' The source file File_SourceName_1 is copied into the working folder under the name
            ' File_DestinationName_1; the document opened below and the one PreTest finds are both
            ' located by that destination name.
            myFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            'Copy du document dans le répertoire de travail
            With myFolderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)

                myfileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                    Resources.GetStringValue("File_DestinationName_1"))
                .FileInfosList.Add(myfileInfos)
            End With
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos)

            'Copy du document dans le template écran
            myFolderInfosTemplate = New Client.Plugin.Base.Component.FolderInfos
            ' This second copy targets the screen template folder that PreInit emptied; unlike the
            ' first copy, no FileInfos entry is added to its list.
            With myFolderInfosTemplate
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.FullTemplatePath(Resources)
            End With
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfosTemplate)

            'Ouverture du document
            myDocument = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(myFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            myDocument.Activate()

            'Agrandit la fenêtre du document ouvert
            If (Not myDocument Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde les paramètres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Actions complémentaires pour adapter le comportement 
            'de la classe
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch appExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = AU3x4313.enuExceptionNumber.AU3x4313_Init_Error
            Trace.TraceError("Error : " & _exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw _exception
        Finally
            ' Only the local references are cleared here; the document itself stays open in Word
            ' for the later stages.
            myFolderInfos = Nothing
            myfileInfos = Nothing
            myFolderInfosTemplate = Nothing
            myDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region " Initcomplete "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/InitComplete1' />
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The guard skips the save and the pane change when no document is open, so
            ' ActiveDocument is not touched when nothing is open.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'Code à éxécuter pour Word
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                ' Hiding the Research pane sets the starting state that Test later inspects, so a
                ' visible pane at test time reflects a change made after this point.
                My.Component.ApplicationManager.Application.TaskPanes(WdTaskPanes.wdTaskPaneResearch).Visible = False
            End If
        Catch appExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = AU3x4313.enuExceptionNumber.AU3x4313_InitComplete_Error
            Trace.TraceError("Error : " & _exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw _exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region " PreTest "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/PreTest' />
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myDocument As Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks below run in a fixed order, and the first one that does not return Ok
            ' ends PreTest with that state; the later checks are then skipped.
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Tâches communes pour chaque classe
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Activation de l'applicaiton
            My.Component.ApplicationManager.Activate()

            'Récupération du document
            ReadyState = My.Component.PreTest.GetDocument(Resources, myDocument, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'S'assure que le document soit le document actif
            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, myDocument)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Détection des numéros de paragraphes qui aurait disparus ou apparus
            ReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, myDocument, pioUserParameters)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Détection des signets à ne pas supprimer
            Dim myBookmark As String() = {"e01"}
            ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, myDocument, myBookmark)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch appExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = AU3x4313.enuExceptionNumber.AU3x4313_PreTest_Error
            Trace.TraceError("Error : " & _exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw _exception
        Finally
            myDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region " Test "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/Test' />
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myDocument As Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The result object is created before the Try, so the ByRef argument is already replaced
        ' with a fresh Result even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        myDocument = My.Component.ApplicationManager.Application.ActiveDocument

        Try
            ' A hidden Research pane gives a score of 0 with the Html_Response_A message. The
            ' stage still returns Ok, because the ReadyState reports that the stage completed and
            ' the score carries pass or fail.
            If Not My.Component.ApplicationManager.Application.TaskPanes(WdTaskPanes.wdTaskPaneResearch).Visible Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                ' The extra trace argument records which branch ended the test, "Html_Response_A"
                ' here and "Ok" for the success path.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Définit le score
            result.Score = 100

            'Définit le message à enregistrer dans la réponse html
            result.Message = Resources.HtmlWellDone

        Catch appExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = AU3x4313.enuExceptionNumber.AU3x4313_Test_Error
            Trace.TraceError("Error : " & _exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw _exception
        Finally
            myDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/TestComplete' />
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Tâches communes à exécuter pour chaque AU
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A None state from the common tasks gets an extra attempt to close every file in the
            ' working and template folders; if that attempt fails, its state is returned instead.
            ' Otherwise the original non-Ok state, None included, ends the stage without restoring
            ' any settings.
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ReadyState_bis As Client.Plugin.Base.AssignedUnit.ReadyState
                    ReadyState_bis = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ReadyState_bis.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadyState_bis
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restaure les paramètres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des autres fichiers
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Restaure les paramètres de configuration de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' A final sweep closes whatever is still open from the working folder and the template
            ' folder, and its state decides whether the base TestComplete runs.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch appExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim _exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            _exception.ErrorNumber = AU3x4313.enuExceptionNumber.AU3x4313_TestComplete_Error
            Trace.TraceError("Error : " & _exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw _exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region " Trace and Exception "
    ''' <include file='XmlDocumentation.xml' path='Documentation/AU/ExceptionNumber' />
    Friend Enum enuExceptionNumber As Integer
        ''' <include file='XmlDocumentation.xml' path='Documentation/AU/AU_x_PreInit_Error' />
        AU3x4313_PreInit_Error = 2021472
        ''' <include file='XmlDocumentation.xml' path='Documentation/AU/AU_x_Init_Error' />
        AU3x4313_Init_Error = 2021473
        ''' <include file='XmlDocumentation.xml' path='Documentation/AU/AU_x_InitComplete_Error' />
        AU3x4313_InitComplete_Error = 2021475
        ''' <include file='XmlDocumentation.xml' path='Documentation/AU/AU_x_PreTest_Error' />
        AU3x4313_PreTest_Error = 2021477
        ''' <include file='XmlDocumentation.xml' path='Documentation/AU/AU_x_Test_Error' />
        AU3x4313_Test_Error = 2021478
        ''' <include file='XmlDocumentation.xml' path='Documentation/AU/AU_x_TestComplete_Error' />
        AU3x4313_TestComplete_Error = 2021479
    End Enum
#End Region

End Class
