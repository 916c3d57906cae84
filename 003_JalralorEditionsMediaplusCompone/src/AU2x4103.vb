' Runs one PowerPoint exercise through the base manager's lifecycle. PreInit checks the
' application, empties the template folder and keeps the user's settings. Init copies the exercise
' file and opens it maximized. InitComplete resets the view and saves, PreTest validates the
' working presentation, and Test scores the active window's view. TestComplete restores settings
' and closes files. The settings from PreInit live in pioUserParameters and are read again by Init
' and TestComplete, so the phases must run in that order on the same instance; each phase returns
' the first non-Ok ReadyState it meets, or defers to the base implementation once every check
' passes.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.DialogBox
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports PP = Microsoft.Office.Interop.PowerPoint
Imports Interfaces = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Overrides each lifecycle phase of the base manager. Every phase follows the same shape: open a
''' trace, call helpers in a fixed order, stop at the first non-Ok ReadyState, and wrap unexpected
''' exceptions. Every return and throw calls FinTrace first, so any new exit path added to a phase
''' must do the same to keep the trace pairs balanced.
''' </summary>
Friend Class AU2x4103
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Déclarations"

    ' Variables
    Private pioUserParameters As UserParameters

    ''' <summary>
    ''' One error number per lifecycle phase, six in all. A phase's catch-all handler stamps its own
    ''' member onto the WindowsApplicationException it raises, so a logged error tells which phase
    ''' failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x4103_PreInit_Error = 2031334
        AU2x4103_Init_Error = 2031335
        AU2x4103_InitComplete_Error = 2031336
        AU2x4103_PreTest_Error = 2031337
        AU2x4103_Test_Error = 2031338
        AU2x4103_TestComplete_Error = 2031339
    End Enum

    'Read-only fields

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ' Propiétés
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base property and reinterprets the base field pioPaths as
            ' Component.Paths. DirectCast throws InvalidCastException if that field holds an
            ' object of another type. Code that reaches this member through a base-typed reference
            ' gets the base property, not this one.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes the shared base field, so base code reading pioPaths sees the value set here.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Fonctions"

#End Region

#Region "Implémentation de l'interface AssignedUnit"

    Public Overrides Function PreInit() As ReadyState
        Dim structReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        '-----------------------------------------------------------------------------
        ' Procédure : PreInit
        '-----------------------------------------------------------------------------
        ' But : Contrôle avant exécution, l'absence de la BAL dans le dossier des templates.
        '
        ' Paramètres : NA
        '
        ' Retour : NA 
        '-----------------------------------------------------------------------------
        Try
            'Eléments de contexte
            structReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The installation check runs before anything changes on disk. If it fails, the
            ' template folder is not emptied and pioUserParameters keeps whatever it held before.
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return structReadyState
            End If

            ' Suppression de tous les fichiers dans le dossier des templates
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            ' Vérifier si les boites de dialogue sont fermées
            structReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' This check comes after the template folder has already been emptied. A non-Ok return
            ' here therefore leaves the folder empty while the user's parameters are still
            ' unsaved.
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return structReadyState
            End If
            ' Interagir avec l'utilisateur afin d'obtenir son consentement pour fermer 
            ' toutes les instances de ce logiciel.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Sauvegarde des paramètres de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Exceptions.WindowsApplicationException
            ' This handler is listed before the general Exception handler, so an exception already
            ' of this type is rethrown with its own error number and stack instead of being
            ' wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException. It is logged through Trace.TraceError before being
            ' thrown.
            Dim MyException As New Exceptions.WindowsApplicationException( _
                 "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                 Me.GetType.ToString, ex)
            MyException.ErrorNumber = CInt(enuExceptionNumber.AU2x4103_PreInit_Error)
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw MyException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Even when every local check passes, the final verdict comes from the base PreInit.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos, oFolderInfosGuide As FolderInfos
        ' Starts as Nothing so the Finally block can clear it on every path, including when Open
        ' is never reached.
        Dim oPres As PP.Presentation = Nothing
        Try
            ' Copier les fichiers connexes exercice 
            ' ######################################## 
            oFolderInfos = New FolderInfos
            ' The destination is the same Paths(Resources) value that PreTest and TestComplete
            ' later use to find and close the working file. Changing it here without changing
            ' those places would break both.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            ' Copier les fichiers connexes du corrigé 
            oFileInfos = New FileInfos(DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ' Only one source/destination pair is registered. Any further exercise file must be
            ' added to FileInfosList before FileCopy runs, or it will not be copied.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' Copie effective des fichiers
            FileSystem.FileCopy(oFolderInfos)
            ' Ouverture du fichier de travail
            'Ouverture du fichier d’exercice
            My.Component.ApplicationManager.Application.Activate()
            ' The path is rebuilt from the destination folder and File_DestinationName_1, the same
            ' name used for the copy, so the file opened is the one just copied. GetFullPath
            ' normalizes the combined path. The fourth Open argument (WithWindow) is msoTrue, and
            ' the omitted ReadOnly and Untitled arguments take their defaults.
            oPres = My.Component.ApplicationManager.Application.Presentations.Open( _
                     System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, _
                  DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))), , , Global.Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Maximizes whatever window is active, relying on the just-opened presentation's
            ' window being the active one.
            If Not (oPres Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PP.PpWindowState.ppWindowMaximized
            End If

            ' Sauvegarde d'état de présentation
            My.Component.Init.SaveParamPresentation(pioUserParameters)

            ' Taches communes
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)
        Catch ex As Exceptions.WindowsApplicationException
            ' Les exceptions répertoriées par le développeur
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Les exceptions imprévues
            Dim MyException As New Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                  Me.GetType.ToString, ex)
            MyException.ErrorNumber = CInt(enuExceptionNumber.AU2x4103_Init_Error)
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw MyException
        Finally
            ' Libération des variables
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosGuide = Nothing
            ' Setting the reference to Nothing does not close the presentation; it stays open for
            ' InitComplete, PreTest and Test.
            oPres = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The result of a successful Init comes from the base class.
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' S'assurer d'avoir un fichier ouvert
            ' que se passe t'il si le consultant a fermé toutes les fenêtres ?
            ' On doit laisser au minimum une fenêtre ouverte 
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Runs only when at least one presentation is open. With a count of zero the whole
                ' block is skipped, nothing is saved, and the base result is still returned.
                My.Component.InitComplete.CommonTasks(My.Component.ApplicationManager.Application.ActivePresentation)
                ' Puts the active presentation in normal view on slide 1 before saving, so later
                ' phases start from that state.
                My.Component.InitComplete.ActiveSlide(PP.PpViewType.ppViewNormal, 1, False)
                ' Runs the built-in FileSave ribbon command through ExecuteMso, which saves the
                ' active presentation with the view just set.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim MyException As New Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                  Me.GetType.ToString, ex)
            MyException.ErrorNumber = CInt(enuExceptionNumber.AU2x4103_InitComplete_Error)
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw MyException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        Dim structReadyState As ReadyState
        Dim oPres As PP.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The PreTest checks run in a fixed chain, and each non-Ok state is returned at once
            ' without running the remaining checks.
            structReadyState = My.Component.PreTest.CommonTasks(Resources)
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return structReadyState
            End If
            ' Récupérer la fenêtre active
            My.Component.ApplicationManager.Activate()
            ' Récupérer la présentation de travail
            structReadyState = My.Component.PreTest.GetPresentation(Resources, oPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return structReadyState
            End If

            ' Vérifier que la présentation est active
            structReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPres)
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return structReadyState
            End If

            ' Vérifier les tags de la présentation
            structReadyState = My.Component.PreTest.TagOk(Resources, oPres)
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return structReadyState
            End If

            ' Vérifier le nombre de slides
            structReadyState = My.Component.PreTest.SlidesOk(Resources, oPres, 3)
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return structReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MyException As New Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                  Me.GetType.ToString, ex)
            MyException.ErrorNumber = CInt(enuExceptionNumber.AU2x4103_PreTest_Error)
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw MyException
        Finally
            ' Libération des variables
            oPres = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' When all five checks pass, the base PreTest decides the final state.
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim oPres As PP.Presentation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Affectation de Ok par défaut car le test commence ici
        result = New Interfaces.AssignedUnit.Result()
        ' Affecter sur la présentation sur laquelle s'opère le test
        oPres = My.Component.ApplicationManager.Application.ActivePresentation
        Try
            ' Vérifier que l'utilisateur est en mode trieuse de diapositives
            ' ################################################################
            If My.Component.ApplicationManager.Application.ActiveWindow.ViewType <> PP.PpViewType.ppViewSlideSorter Then
                ' Any view other than slide sorter scores 0 and returns the Html_Response_A
                ' resource as the message. For example, a window left in normal view gives Score
                ' 0. The ReadyState is still Ok, because a failed exercise is a result and not an
                ' error state.
                result.Score = 0
                result.Message = DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                ' The third FinTrace argument records which outcome ended the test.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reaching this line means the view is slide sorter, so scoring is binary: 0 above, or
            ' 100 here with the HtmlWellDone message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim MyException As New Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase du test de la classe : " & _
                  Me.GetType.ToString, ex)
            MyException.ErrorNumber = CInt(enuExceptionNumber.AU2x4103_Test_Error)
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw MyException
        Finally
            ' Libération des variables
            oPres = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test builds its own Ok state and never calls the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        Dim structReadyState As ReadyState
        Dim structReadyStateClose As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A non-Ok result from CommonTasks ends the phase before any saved parameters are
            ' restored.
            structReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None outcome closes the files in the working and
                ' template folders before returning. Any other non-Ok state returns at once
                ' and leaves those files open. If the close itself fails, its state is
                ' returned in place of the original one.
                If structReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    structReadyStateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If structReadyStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return structReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return structReadyState
            End If

            ' Restaurer certains paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Fermer le fichier de travail du consultant sans sauvegarde
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Fermer les fichiers ouverts par le consultant
            structReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips RestoreParamApplication, the final close of the working and
            ' template folders, and the quit step.
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return structReadyState
            End If
            ' Restaurer les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Fermer tous les fichier Jalralor ouverts
            structReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' A non-Ok state here returns before QuitAppForHiddenPresentation runs.
            If structReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return structReadyState
            End If

            ' Quitter PowerPoint dans le cas où ce dernier a été lancé via l'automation 
            ' et sans la présence de fichiers ouverts par le consultant
            My.Component.TestComplete.QuitAppForHiddenPresentation()
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim MyException As New Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                  Me.GetType.ToString, ex)
            MyException.ErrorNumber = CInt(enuExceptionNumber.AU2x4103_TestComplete_Error)
            Trace.TraceError("Error : " & MyException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw MyException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' After every closing step succeeds, the base TestComplete supplies the final state.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
