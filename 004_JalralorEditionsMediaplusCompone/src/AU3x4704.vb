' Grades a Word exercise by checking whether a given building block entry exists, through the
' inherited assigned-unit phases PreInit, Init, InitComplete, PreTest, Test and TestComplete.
' PreInit saves application settings into pioUserParameters. Init copies the exercise document and
' template into place and opens the document, and InitComplete records both files' modification
' times. Test then either inspects the open document's attached template, or compares the stored
' times and reopens the template hidden, to pick a zero-score response or a full score.
' TestComplete restores the saved settings and closes files, and each phase wraps unexpected
' exceptions in a WindowsApplicationException carrying a number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

''' <summary>
''' Plugs into the base Manager by overriding its phase methods. Each phase returns a ReadyState,
''' and when its own work succeeds, every phase except Test hands back the base implementation's
''' result.
''' </summary>
Friend Class AU3x4704
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Enum "

    ''' <summary>
    ''' Return special exception Number for this Exercise
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' Each value is set as ErrorNumber on the WindowsApplicationException built when another
        ''' exception type escapes the matching phase or helper, so a logged error identifies where
        ''' it started. Exceptions that are already WindowsApplicationException are rethrown
        ''' unchanged and keep their own number.
        ''' </summary>
        AU3x4704_PreInit_Error = 2021797
        AU3x4704_Init_Error = 2021798
        AU3x4704_InitComplete_Error = 2021799

        AU3x4704_PreTest_Error = 2021800
        AU3x4704_Test_Error = 2021801
        AU3x4704_TestComplete_Error = 2021802

        AU3x4704_hasBuildingBlockEntry_Error = 2021803
        AU3x4704_isDocumentOpened_Error = 2021804
        AU3x4704_getOpenedDocument_Error = 2022121

    End Enum

#End Region

#Region " Attribut "

    ''' <summary>
    ''' Filled by PreInit from SaveParamApplication, then used by Init (SaveParamDocument) and
    ''' TestComplete (RestoreParamDocument, RestoreParamApplication), so PreInit must run before
    ''' either of them.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Captured in InitComplete and compared in Test; an equal value there means the file was not
    ''' rewritten in between. If no document was open at InitComplete, both keep Date's default
    ''' value, which a real file time will not match, so those Test checks fall through.
    ''' </summary>
    Private dDateTimeDocument As Date
    Private dDateTimeTemplate As Date

#End Region

#Region " Méthodes & Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides any base member named Paths rather than overriding it; the value lives in
    ''' pioPaths, and the phases use its SourceFilePath and FullTemplatePath members and its indexed
    ''' Paths(Resources) working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
        Get
            Return pioPaths
        End Get
    End Property

    ''' <summary>
    ''' Use this event to install custom software which has to be done 
    ''' in a chosen given order. Change the value of ReadyState to
    ''' EnuReadyState.NotReady if preinstallation should be aborted or failed.
    ''' Meaning preinstallation is considered a failure. If it sets
    ''' to .Ready (default value) all will be considered Ready in the result
    ''' field. If it sets to .Reboot reboot will be requested after all preinstall
    ''' will be finished.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' PreInit brackets its work with DebutTrace and calls FinTrace on every exit, including
        ' early returns and both catch blocks, so start and end entries in the trace stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Checked before anything touches the disk: when the application is not reported
            ' installed, that non-Ok state is returned unchanged and no folder is emptied and no
            ' setting saved.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Cette methode doit tjs être appelé en premier
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-wrapped exceptions propagate as they are, keeping the ErrorNumber given
            ' where they were created.
            Throw

        Catch ex As System.Exception
            ' Any other exception becomes the InnerException of a new WindowsApplicationException
            ' tagged with the PreInit number, is logged through Trace.TraceError, and is then
            ' thrown.
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the final state then comes from the base class.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim oFiles As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Copies the File_SourceName_1 file into the working folder under the
            ' File_DestinationName_1 name; InitComplete, PreTest and Test rebuild the same path
            ' from that key, so the key and folder must stay consistent across phases.
            oFiles.SourceFolder = Paths.SourceFilePath
            oFiles.DestinationFolder = Paths(Resources)
            oFiles.FileInfosList.Add(New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1")))
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFiles)

            ' The template folder PreInit emptied receives the exercise's template.
            Dim oTemplates As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            oTemplates.SourceFolder = Paths.SourceFilePath
            oTemplates.DestinationFolder = Paths.FullTemplatePath(Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oTemplates)

            ' Opens the copied file by absolute path and activates it, so the maximize on the next
            ' line applies to its window.
            My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(oFiles.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))).Activate()
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            ' Document-level settings go into the same pioUserParameters object PreInit filled,
            ' after the document is open; TestComplete hands them back to RestoreParamDocument.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            ' FinalTasks runs last, after the document is open and its settings saved, and
            ' receives both Resources and Paths.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4704_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Use this event to do initialization of exercice.
    ''' </summary>
    ''' <remarks></remarks>

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no document open, neither timestamp is recorded and both fields keep the values
            ' they already had.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' FileDateTime gives the file's last-modified time; this snapshot lets Test tell
                ' whether the working document was saved afterwards.
                dDateTimeDocument = FileDateTime(IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                ' The template is found under File_DestinationName_2 in the template folder, the
                ' same path Test compares and later opens.
                dDateTimeTemplate = FileDateTime(IO.Path.GetFullPath(IO.Path.Combine(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"))))
            End If

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Use this event to do some post checking before starting test.
    ''' Change the value of ReadyState to EnuReadyState.NotReady
    ''' to abort test. If the value is EnuReadyState.Ready (ReadyStateReady) and
    ''' AllowUserDefined is true in the test config file then user supplied
    ''' files will be executed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim oResult As AssignedUnit.ReadyState

            ' Checks run in a fixed order: common tasks, then the working document, then the
            ' template. The first non-Ok state ends PreTest and is returned as is.
            oResult = My.Component.PreTest.CommonTasks(Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            My.Component.ApplicationManager.Activate()

            ' Looks for File_DestinationName_1 in the working folder Init copied it into.
            oResult = My.Component.PreTest.hasDocument(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"), Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

            ' Only reached when the document check passed; the template is checked in the template
            ' folder under File_DestinationName_2.
            oResult = My.Component.PreTest.hasTemplate(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"), Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExp

        Finally
            oDocument = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks were Ok, so the base implementation supplies the final state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Use this event to do actual test.
    ''' Return the result in result object using Score and Message property.
    ''' The directory of the assigned unit is the current directory of the thread.
    ''' Change the value of ReadyState to EnuReadyState.NotReady
    ''' to fail test. 
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Function [Test](ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim oTemplateDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is ByRef, so this new Result object is the one the caller reads its Score and
        ' Message from.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' Matches on the file name only (bFullPath False), so a document with that name open
            ' from any folder is taken; the first match in Word's Documents collection wins.
            oDocument = getOpenedDocument(Resources.GetStringValue("File_DestinationName_1"), False)
            If oDocument IsNot Nothing Then
                ' si le document est ouvert
                If hasBuildingBlockEntry(oDocument, Resources) = True Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    ' The third FinTrace argument records which response was chosen, so the trace
                    ' shows the branch taken.
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' The document is closed here. An unchanged modification time means the working
            ' document was never saved after InitComplete, giving response B. Example: recorded
            ' 10:00:00 and still 10:00:00 returns B, while 10:05:00 moves on to the template
            ' check.
            If FileDateTime(IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1")))) = dDateTimeDocument Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Same comparison for the template file: if it was not rewritten since InitComplete,
            ' response C is returned.
            If FileDateTime(IO.Path.GetFullPath(IO.Path.Combine(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2")))) = dDateTimeTemplate Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' si le document est fermé
            oTemplateDocument = My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(Paths.FullTemplatePath(Resources), Resources.GetStringValue("File_DestinationName_2"))), Visible:=False)
            If hasBuildingBlockEntry(oTemplateDocument, Resources) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Ici l'insertion automatique n'est pas dans le templete (normal.dotm)
            ' et on ne l'a pas trouvé dans le document.
            result.Score = 100
            ' A score of 100 comes only when the document is closed, both files changed since
            ' InitComplete and the entry is absent. Execution then falls through to the Ok return
            ' after Finally.
            result.Message = Resources.HtmlWellDone

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_Test_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oExp

        Finally
            oDocument = Nothing

            If oTemplateDocument IsNot Nothing Then
                ' Close(False) discards changes, so this hidden copy is never saved. The check
                ' matters because on every return before the template is opened the variable is
                ' still Nothing.
                oTemplateDocument.Close(False)
            End If

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Use this event to restore the work directory in the original state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oResult As AssignedUnit.ReadyState
            ' When the common tasks report None rather than Ok, the files in the working and
            ' template folders are still closed before returning, and a non-Ok result from that
            ' closing replaces oResult. Any other non-Ok state returns at once, with nothing
            ' closed or restored.
            oResult = My.Component.TestComplete.CommonTasks(Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Document settings are restored while the working file is still open, before
            ' CloseWorkingFile runs.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Application settings are restored only after the working file and other files are
            ' closed, then both exercise folders are closed; any non-Ok result stops the sequence
            ' and is returned.
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim oExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oExp.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "")
            Throw oExp

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Méthodes privées "

    ''' <summary>
    ''' Permet de vérifier la présence ou non d'une insertion automatique
    ''' </summary>
    ''' <param name="oDocument">Document word sur lequel effectuer la vérification</param>
    ''' <param name="resources">Ressources contenant les textes du document contenant le test</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function hasBuildingBlockEntry(ByVal oDocument As Microsoft.Office.Interop.Word.Document, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Boolean

        Dim oBuildingEntry As Microsoft.Office.Interop.Word.BuildingBlock = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "hasBuildingBlockEntry")

        Try
            ' BuildingBlockEntries is a 1-based COM collection, hence 1 To Count, and an empty
            ' collection skips the loop and returns False. AttachedTemplate is typed as Object, so
            ' it is cast to Template on each access.
            For [Iterator] As Integer = 1 To CType(oDocument.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Count
                oBuildingEntry = CType(oDocument.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Item([Iterator])
                ' Type and entry names are compared after lowercasing, so they match
                ' regardless of case. The category must equal "JALRALOR" exactly. Because
                ' `And` does not short-circuit, all three properties are read for every entry.
                If oBuildingEntry.Type.Name.ToLower() = resources.GetStringValue("Var_AutoTextField").ToLower() And _
                oBuildingEntry.Name.ToLower = resources.GetStringValue("Var_AutoTextId").ToLower() And _
                oBuildingEntry.Category.Name = "JALRALOR" Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "hasBuildingBlockEntry", "True")
                    ' Stops at the first entry meeting all three conditions; later entries are not
                    ' read.
                    Return True
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "hasBuildingBlockEntry", "False")
            Return False

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "hasBuildingBlockEntry")
            Throw

        Catch ex As System.Exception
            ' Failures reading the template or its entries are wrapped with the
            ' hasBuildingBlockEntry number; Test's first catch then rethrows that exception
            ' unchanged.
            Dim oExp As New WindowsApplicationException(String.Concat(New String() {"Une erreur est survenue durant la vérification de la présence de l'insertion automatique du point 701"}), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_hasBuildingBlockEntry_Error
            Trace.TraceError("Error : " & oExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "hasBuildingBlockEntry")
            Throw oExp

        End Try

    End Function

    ''' <summary>
    ''' Permet d'indiquer si le document donné est ouvert dans word edition
    ''' </summary>
    ''' <param name="sFileName">Nom du document à vérifier au format long</param>
    ''' <param name="bFullPath">Informe s'il s'agit d'un chemin d'accès ou d'un nom de fichier</param>
    ''' <returns>Booléen indiquant la présence ou non du document ouvert</returns>
    ''' <remarks></remarks>
    Private Function isDocumentOpened(ByVal sFileName As String, Optional ByVal bFullPath As Boolean = True) As Boolean

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "isDocumentOpened")

        Try
            ' Scans every open Word document. bFullPath True compares FullName (for example
            ' C:\Work\Doc.docx), while False compares only Name (Doc.docx), so the caller must
            ' pass the matching form.
            For Each oDocument In My.Component.ApplicationManager.Application.Documents
                If bFullPath Then
                    If oDocument.FullName = sFileName Then
                        Return True
                    End If
                Else
                    If oDocument.Name = sFileName Then
                        Return True
                    End If
                End If
                oDocument = Nothing
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "isDocumentOpened", "False")
            Return False

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isDocumentOpened")
            Throw

        Catch ex As System.Exception
            ' The message text is shared with getOpenedDocument, so only the ErrorNumber tells the
            ' two failures apart.
            Dim oExp As New WindowsApplicationException(String.Concat(New String() {"Une erreur est survenue durant la v&rification d'un document ouvert du point 701"}), ex)
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_isDocumentOpened_Error
            Trace.TraceError("Error : " & oExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isDocumentOpened")
            Throw oExp

        End Try

    End Function

    ''' <summary>
    ''' Permet de récupérer le document ouvert dans word edition (si celui est ouvert)
    ''' </summary>
    ''' <param name="sFileName">Nom du document à récupérer au format long</param>
    ''' <param name="bFullPath">Informe s'il s'agit d'un chemin d'accès ou d'un nom de fichier</param>
    ''' <returns>Document ouvert ou rien</returns>
    ''' <remarks></remarks>
    Private Function getOpenedDocument(ByVal sFileName As String, Optional ByVal bFullPath As Boolean = True) As Microsoft.Office.Interop.Word.Document

        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "getOpenedDocument")

        Try
            ' Same scan as isDocumentOpened, but returns the first matching Document instead of a
            ' flag. It returns Nothing when no open document matches, including when none are
            ' open.
            For Each oDocument In My.Component.ApplicationManager.Application.Documents
                If bFullPath Then
                    If oDocument.FullName = sFileName Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "getOpenedDocument", "oDocument")
                        Return oDocument
                    End If
                Else
                    If oDocument.Name = sFileName Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "getOpenedDocument", "oDocument")
                        Return oDocument
                    End If
                End If
                oDocument = Nothing
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "getOpenedDocument", "Nothing")
            Return Nothing

        Catch oExp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "getOpenedDocument")
            Throw

        Catch ex As System.Exception
            Dim oExp As New WindowsApplicationException(String.Concat(New String() {"Une erreur est survenue durant la v&rification d'un document ouvert du point 701"}), ex)
            ' Tagged with its own number because the message above is identical to the one
            ' isDocumentOpened uses.
            oExp.ErrorNumber = enuExceptionNumber.AU3x4704_getOpenedDocument_Error
            Trace.TraceError("Error : " & oExp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "getOpenedDocument")
            Throw oExp

        End Try

    End Function

#End Region

End Class
