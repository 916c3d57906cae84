' Runs one Word exercise through the plug-in's phases. PreInit checks that the application is
' installed, empties the template folder, closes running instances and saves the application
' settings. Init copies the exercise file into the working folder and opens it maximized, and
' InitComplete saves it in print layout. PreTest then checks that the same document is open and
' active and that its bookmarks and single table have the expected shape; Test scores the table 0
' or 100, and TestComplete restores the settings and closes every file. The phases must run in
' this order because pioUserParameters is filled in PreInit and read in Init and TestComplete.
' Inside its Try block, each phase rethrows WindowsApplicationException unchanged and wraps any
' other exception in one that carries its own enuExceptionNumber code, closing the trace first.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word
Imports System.Windows.Forms
Imports System.IO

Partial Friend Class AU3x4504
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Champs prives "

    ''' <summary>
    ''' Set in PreInit from SaveParamApplication, then passed to SaveParamDocument in Init and to
    ''' both restore calls in TestComplete. If PreInit returned early or failed, these later calls
    ''' get whatever the field already held, which is Nothing on a fresh instance.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Error codes attached to wrapped exceptions, one per check. Only the first value is explicit
    ''' and each following member is one higher, so AU3x4504_Init_Error is 2021580 and
    ''' AU3x4504_isTableOk504_Error is 2021587. Inserting a member in the middle renumbers every
    ''' member after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4504_PreInit_Error = 2021579
        AU3x4504_Init_Error
        AU3x4504_InitComplete_Error
        AU3x4504_PreTest_Error
        AU3x4504_Test_Error
        AU3x4504_TestComplete_Error
        AU3x4504_ColumnDeletedOK_Error
        AU3x4504_IsBookmarkOK504_Error
        AU3x4504_isTableOk504_Error
    End Enum

#End Region

#Region " Proprietes "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Casts the base-class pioPaths to the Word component's Paths type, and CType throws
    ''' InvalidCastException if pioPaths holds another type. Paths.SourceFilePath is the copy
    ''' source, Paths(Resources) the working folder and Paths.FullTemplatePath(Resources) the
    ''' template folder.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes de la class Manager"

    ''' <summary>
    ''' Prepares the machine before any exercise file is copied. A non-Ok installation state is
    ''' returned as it is, which skips the folder cleanup, the process cleanup, the settings capture
    ''' and MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oResultState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Vérifier que l'application est installée sur le poste
            oResultState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResultState
            End If

            'Nettoyer le dossier Template
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Application toujours ouverte. Fermer l'application et tuer le process s'il persiste des instances ouvertes.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde de parametres applicatifs
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged after the trace is closed. Wrapping it again would replace that
            ' code.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure, for example while emptying the template folder, is wrapped with
            ' code 2021579 and logged before it is thrown.
            Dim oAppException As New Exceptions.WindowsApplicationException( _
                                            String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_PreInit_Error
            ' Exception.ToString includes the inner exception, so the log keeps the original cause
            ' as well as the wrapper.
            Diagnostics.Trace.TraceError(String.Concat("Error : ", oAppException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oAppException
        End Try
        ' Reached only when every step succeeded; the base PreInit then supplies the final state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'Appelle la methode preInit du DefaultBehavior
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder under its destination name, copies from the
    ''' same source into the template folder that PreInit emptied, then opens the working copy in
    ''' Word. The path that is opened is built from the same DestinationFolder and the same
    ''' File_DestinationName_1 key as the copy, so the two must agree.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oSourceFolderInfosTemplate As Client.Plugin.Base.Component.FolderInfos
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            'Copie des fichiers de la solution
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. Changing the destination key affects the copy, the Open
            ' below and the path PreTest looks for.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            FileSystem.FileCopy(oFolderInfos)

            ' A second FolderInfos with the same source but the template folder as its
            ' destination; unlike the first, no FileInfos entry is added to its list.
            oSourceFolderInfosTemplate = New Client.Plugin.Base.Component.FolderInfos
            'Copie des fichiers de la solution
            oSourceFolderInfosTemplate.SourceFolder = Paths.SourceFilePath
            oSourceFolderInfosTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            FileSystem.FileCopy(oSourceFolderInfosTemplate)

            Dim oDocuments As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
            ' GetFullPath turns the combined folder and file name into an absolute path before
            ' Open. PreTest builds the same absolute path to find this document again.
            oDocument = oDocuments.Open(FileName:=IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()

            'Ouverture en 'phantom' du document de travail afin que le retaillage soit effectif
            If oDocument IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde de parametres du document Word
            My.Component.Init.SaveParamDocument(pioUserParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oAppException As New Exceptions.WindowsApplicationException( _
                                                String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            ' Wrapped with code 2021580, for example when a copy fails or Word cannot open the
            ' file.
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_Init_Error
            Diagnostics.Trace.TraceError(String.Concat("Error : ", oAppException.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oAppException
        Finally
            ' Clearing the locals in Finally drops this method's references to the copy
            ' descriptors and the Word document, on success and on failure alike.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oSourceFolderInfosTemplate = Nothing
            oDocument = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only when all copy and open steps succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves the working document that Init opened. With at least one document open, the active
    ''' window is switched to print layout and the active document is saved. With no document open
    ''' nothing is saved, and the base InitComplete still runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Enregistrement du document
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oAppException As New Exceptions.WindowsApplicationException( _
                                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                Me.GetType.ToString, ex)
            ' Code 2021581. The message text repeats the wording used by Init, so only this number
            ' tells the two phases apart in the log.
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_InitComplete_Error
            Diagnostics.Trace.TraceError("Error : " & oAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oAppException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks, before scoring, that the application, the working document and its structure are
    ''' what Test expects. The checks run in a fixed order and the first non-Ok state is returned at
    ''' once. For example, a missing e01 bookmark ends the method before IsBookmarkOK504 or
    ''' isTableOk504 runs, and MyBase.PreTest is never reached.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Vérifier que l'application ouverte soit l'application utilisée pour ce point
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' CommonTasks receives only the resources; a non-Ok result from it ends PreTest
                ' before the application is brought to the front.
                Return oReadyState
            End If

            'Remettre l'application en avant-plan
            My.Component.ApplicationManager.Activate()

            'Vérifier que le document est ouvert et en avant-plan
            oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' oDocument is Nothing on entry and is handed to GetDocument with the same absolute
            ' working-file path that Init opened. The checks that follow all use oDocument as it
            ' stands after this call.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Remettre le document en avant-plan
            oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier que les bookmarks requis sont présents dans le document
            Dim tabstrBookMarks() As String = {"e01"}
            ' The shared IsBookmarkOK is given only the name e01 in tabstrBookMarks; the four s
            ' bookmarks are checked separately by IsBookmarkOK504.
            oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, tabstrBookMarks)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier que les bookmarks requis sont présents dans le document
            oReadyState = IsBookmarkOK504(Resources, oDocument)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            'Vérifier le document Word comporte bien un tableau avec une seule tableau
            oReadyState = isTableOk504(Resources, oDocument)
            ' isTableOk504 runs last, so a document that fails both the bookmark and the table
            ' checks gets the bookmark result.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oAppException As New Exceptions.WindowsApplicationException( _
                                                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                Me.GetType.ToString, ex)
            ' Code 2021582. Errors raised inside the helper methods already come back as
            ' WindowsApplicationException with their own codes and pass through the first Catch
            ' unchanged.
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_PreTest_Error
            Diagnostics.Trace.TraceError("Error : " & oAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oAppException
        Finally
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the document Word has active, not the one PreTest located, so it relies on PreTest
    ''' having brought the working document to the front. A failed rule gives a score of 0 with a
    ''' resource message but still returns an Ok state, meaning the phase itself completed; only
    ''' exceptions signal that the phase failed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'Instanciation du HtmlResult - Obligatoire afin de remonter le taux de réussite du point
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Récupérer le document ouvert dans l'application
        oDocument = My.Component.ApplicationManager.Application.ActiveDocument

        ' Tables(1) is the table that isTableOk504 required to be the only one. If the document
        ' has no table, this call throws and the error is wrapped with code 2021583.
        Try
            'Tester qu'il y a bien 3 colonnes
            If oDocument.Tables(1).Range.Columns.Count <> 3 Then
                result.Score = 0
                ' The actual Range.Columns.Count replaces the #1 placeholder in Html_Response_A;
                ' for example, a 4-column table puts 4 into the message.
                result.Message = Resources.GetStringValue("Html_Response_A").Replace("#1", oDocument.Tables(1).Range.Columns.Count.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tester que la colonne Diffusion a bien été supprimée
            If ColumnDeletedOK(oDocument) = False Then
                ' Reached only with exactly three columns, so a 4-column table never gets here. A
                ' False result from ColumnDeletedOK scores 0 with Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tout est conforme - On attribue un score de 100
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oAppException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException( _
                                                                            "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_Test_Error
            Diagnostics.Trace.TraceError("Error : " & oAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oAppException

        Finally
            oDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' This is the same Ok state that the failing branches return; the score stored in result
        ' is what separates a pass from a fail.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the settings captured in PreInit and Init, closes the working file and any other
    ''' open files, then closes the files in both exercise folders. Each non-Ok state stops the
    ''' sequence and is returned to the caller.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Fermer l'application et tuer le process s'il persiste des instances ouvertes.
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When CommonTasks does not report Ok, no settings are restored. A None state still
            ' closes the files in the working and template folders, and a failed close returns its
            ' own state instead of None. Any other non-Ok state is returned directly.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fermer tous les fichiers des repertoires de travail
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oSaveResultState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oSaveResultState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oSaveResultState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Avant de fermer l'application, récupérer les paramétres
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Application toujours ouverte et document en cours ouvert
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Source et Cible existent. Alors on récupère les autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The working file is closed after the document settings are restored and before the
            ' other files. A non-Ok result from CloseOtherFiles returns before the application
            ' settings are restored.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Restauration de paramétres applicatifs
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Tous nos fichiers sont enregistrés. Il faut maintenant que si deux fichiers ou plus ont ensuite été enregistrés sous un autre nom ou un autre emplacement,
            'ceux-ci soient tous au préalable fermés afin que l'environnement soit propre avant le point suivant sont ouverts et peut-être non enregistrés
            'donc ils peuvent gêner le test suivant.
            '(Cas du point 1017, brevet à TRANSFERTS et sauvegarde ensuite dans le dossier TEMPLATES. La source et la cible sont ouvertes simultanément.)
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Closes the files in the same two folders as the None branch above, this time after
            ' both restores.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oAppException As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException( _
                                                                            "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                                            Me.GetType.ToString, ex)
            ' Code 2021584; MyBase.TestComplete runs only when every close and restore step above
            ' returned Ok.
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_TestComplete_Error
            Diagnostics.Trace.TraceError("Error : " & oAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oAppException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'Appelle la methode testComplete du DefaultBehavior
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Checks the table structure before Test reads it: exactly one table, a cell count equal to
    ''' columns times rows, and three columns that can be addressed. Each failure returns
    ''' ShowDialogAndStartAgain with the same General_Message_D warning, so the caller gets a dialog
    ''' state rather than an exception; only unexpected errors are thrown.
    ''' </summary>
    Private Function isTableOk504(ByVal resources As Client.Plugin.Base.V1.ResourceManager, _
                                  ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oColumn As Microsoft.Office.Interop.Word.Column = Nothing

        Dim ioUserMessage As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isTableOk504")

        Try

            'Tester le nombre de tableau dans le document
            If oDocument.Tables.Count <> 1 Then
                ' Dans le cas d'une réponse caviardée, l'utilisateur se voit proposer de relancer les tests
                ' Paramétrage de message d'erreur
                ioUserMessage = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                ' Zero tables and two or more tables fall into the same branch; for example, a
                ' document with 2 tables is rejected here before any table is read.
                With ioUserMessage
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Diagnostics.Trace.TraceInformation("Retour Nombre de tableau: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk504", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                                                                      ioUserMessage)
            End If

            'Tester le nombre de cellules du tableau
            If oDocument.Tables(1).Range.Cells.Count <> (oDocument.Tables(1).Columns.Count * oDocument.Tables(1).Rows.Count) Then
                ' Dans le cas d'une réponse caviardée, l'utilisateur se voit proposer de relancer les tests
                ' Paramétrage de message d'erreur
                ioUserMessage = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                ' A table of 4 rows and 3 columns must hold 12 cells. If Cells.Count differs from
                ' Columns.Count times Rows.Count, for example 11 cells against that 4 by 3 grid,
                ' the table is rejected.
                With ioUserMessage
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Diagnostics.Trace.TraceInformation("Retour Structure du tableau: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk504", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                                                                 ioUserMessage)
            End If

            ' Columns.Item throws when the table has fewer columns than the index requested; for
            ' example, a 2-column table fails at index 3, and the inner Catch turns that into the
            ' warning state instead of an error. A table with more than three columns passes here
            ' and is left to the column count in Test.
            Try
                'Tester les colonnes du tableaux sont celles attendues
                For iindex As Integer = 1 To 3
                    'C'est à ce niveau qu'on réalise le catch de notre erreur
                    'Si l'utilisateur supprime une colonne (ou plusieurs), alors on renvoit un message pour demander une réponse conforme
                    oColumn = oDocument.Tables(1).Columns.Item(iindex)
                Next
            Catch ex As Exception
                ' Dans le cas d'une réponse caviardée, l'utilisateur se voit proposer de relancer les tests
                ' Paramétrage de message d'erreur
                With ioUserMessage
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Diagnostics.Trace.TraceInformation("Retour Structure des colonnes: ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk504", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                                                                      ioUserMessage)
            End Try
            ' Reached only when all three structure checks have passed.
            Diagnostics.Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk504", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk504")
            Throw
        Catch ex As Exception
            ' Only exceptions raised outside the inner column loop reach this point, for example
            ' while reading Tables or Cells. They are wrapped with code 2021587.
            Dim oAppException As New Exceptions.WindowsApplicationException( _
                                            "Une erreur est survenue durant la vérification de la fonction isTableOk504 du point : " & Me.GetType.ToString, ex)
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_isTableOk504_Error
            Diagnostics.Trace.TraceError("Error : " & oAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk504")
            Throw oAppException
        Finally
            oColumn = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the bookmarks s01 to s04. The four Not terms are joined with And, so the warning is
    ''' returned only when none of the four exists; a document that keeps any one of them, for
    ''' example only s03, gets Ok. And does not short-circuit, so all four Exists calls run every
    ''' time.
    ''' </summary>
    Private Function IsBookmarkOK504(ByVal resources As Client.Plugin.Base.V1.ResourceManager, _
                                   ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ioUserMessage As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsBookmarkOK504")
        Try


            'Tester si les signets requis sont présents dans le document
            If Not oDocument.Bookmarks.Exists("s01") And _
               Not oDocument.Bookmarks.Exists("s02") And _
               Not oDocument.Bookmarks.Exists("s03") And _
               Not oDocument.Bookmarks.Exists("s04") Then
                ' Dans le cas d'une réponse caviardée, l'utilisateur se voit proposer de relancer les tests
                ' Paramétrage de message d'erreur
                With ioUserMessage
                    ' This is the same General_Message_D warning as in the table checks, so the
                    ' message alone does not show which check failed; only the trace text does.
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Diagnostics.Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK504", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                                                                      ioUserMessage)
            End If
            Diagnostics.Trace.TraceInformation("Retour : Ok")
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK504", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK504")
            Throw
        Catch ex As Exception
            Dim oAppException As New Exceptions.WindowsApplicationException( _
                                                        "Une erreur est survenue durant la vérification de la fonction IsBookmarkOK504 du point : " & Me.GetType.ToString, ex)
            ' Wrapped with code 2021586, for example when oDocument is Nothing and reading
            ' Bookmarks throws.
            oAppException.ErrorNumber = enuExceptionNumber.AU3x4504_IsBookmarkOK504_Error
            Diagnostics.Trace.TraceError("Error : " & oAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsBookmarkOK504")
            Throw oAppException
        End Try
    End Function

End Class
