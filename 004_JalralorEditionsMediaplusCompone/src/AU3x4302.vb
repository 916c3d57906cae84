' Runs one Word-based assigned unit through the plugin stages PreInit, Init, PreTest and
' TestComplete, handing most of the work to shared helpers under My.Component and to the base
' manager. PreInit checks that the application is installed, empties the template folder, runs
' common tasks and captures the user parameters. Init copies the subject file into the working
' folder, opens and maximizes it in Word and saves its settings. PreTest checks the open document,
' and TestComplete restores settings and closes files. pioUserParameters is the shared state: only
' PreInit assigns it, and Init, PreTest and TestComplete read it, so PreInit must run first. Each
' stage stops early on a non-Ok ready state and wraps unexpected exceptions with its own error
' number.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Microsoft.Office.Interop

''' <summary>
''' Each overridden stage ends with the base implementation's result when all its own steps succeed,
''' so the base manager decides the final state of a successful stage.
''' </summary>
Friend Class AU3x4302
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Dim idGuid As System.Guid
            Return idGuid
        End Get
    End Property

#Region "Objets"

    'objet contenant les paramètres utilisateur
    Private pioUserParameters As Tools.UserParameters
    ' représente du chemin d'accès à un répertoire dans le cadre de la structure du media+
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member so this class sees the field as Component.Paths, whose
            ' indexer Paths(Resources) and FullTemplatePath are used by every stage. CType throws
            ' if pioPaths holds another type, and the stage's catch-all handler would then wrap
            ' that error. The setter writes the same base field, so both views share one object.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Erreurs"

    ''' <summary>
    ''' Each stage's catch-all handler stamps its own code on the wrapping exception, so a caller
    ''' can tell which stage failed from ErrorNumber alone.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4302_PreInit_Error = 2021333
        AU3x4302_Init_Error = 2021334
        AU3x4302_InitComplete_Error = 2021335
        AU3x4302_PreTest_Error = 2021337
        AU3x4302_Test_Error = 2021339
        AU3x4302_TestComplete_Error = 2021341
        AU3x4302_countCharInText_Error = 2022102
    End Enum

#End Region

    ''' <summary>
    ''' tâche unitaire de "prè-initialisation" du plugin
    ''' </summary>
    ''' <returns>Retourne le status de l'opération</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below, including early returns and rethrows, calls FinTrace first, so
        ' each DebutTrace is always paired with one FinTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'contrôle de la présence du logiciel de retouche
            Dim meRepEtat As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' If the application check is not Ok, that state is returned before any folder is
            ' touched, and pioUserParameters stays unassigned.
            If meRepEtat.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return meRepEtat
            End If

            ''suppression des fichiers contenu dans le répertoire COMMON
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            '' initialisations et tâches communes à tous les éléments de la chaine de traitement
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ''sauvegarde du parametrage de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application type are rethrown with Throw, which keeps
            ' their stack trace and the ErrorNumber set where they were raised.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, so the cause is
            ' not lost when the PreInit code is attached.
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x4302_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the installation check is Ok and the cleanup, common tasks and
        ' parameter save all completed without throwing.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside the Try so the Finally block can clear it on both success and failure.
        Dim docTemplate As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim srcFolderInfo As Client.Plugin.Base.Component.FolderInfos
        Dim pioFilesInfo As Client.Plugin.Base.Component.FileInfos
        Dim dstFolderInfo As Client.Plugin.Base.Component.FolderInfos

        Try

            ' One file is copied from SourceFilePath into the working folder Paths(Resources): the
            ' resource File_SourceName_1 names the source and File_DestinationName_1 names the
            ' copy.
            srcFolderInfo = New Client.Plugin.Base.Component.FolderInfos
            srcFolderInfo.SourceFolder = Paths.SourceFilePath
            srcFolderInfo.DestinationFolder = Paths(Resources)

            pioFilesInfo = New Client.Plugin.Base.Component.FileInfos(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            srcFolderInfo.FileInfosList.Add(pioFilesInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(srcFolderInfo)

            ' No FileInfos entry is added to this list, unlike srcFolderInfo, so what reaches the
            ' template folder depends on how FileCopy handles an empty list.
            dstFolderInfo = New Client.Plugin.Base.Component.FolderInfos
            dstFolderInfo.SourceFolder = Paths.SourceFilePath
            dstFolderInfo.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(dstFolderInfo)

            'ouverture du fichier de travail, gabarit w8 de l'ICL
            docTemplate = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(srcFolderInfo.DestinationFolder, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            ' The document was opened from the working folder joined with File_DestinationName_1,
            ' the same path PreTest rebuilds to find it; activating it makes its window the
            ' ActiveWindow that is maximized next.
            docTemplate.Activate()

            If Not docTemplate Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'sauvegarde du parametrage du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ''tâches finales
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x4302_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Only the local references are dropped here. The Word document opened above stays
            ' open for PreTest and is closed later by TestComplete.
            srcFolderInfo = Nothing
            pioFilesInfo = Nothing
            dstFolderInfo = Nothing
            docTemplate = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after the copies, the document open, the settings save and the final tasks
        ' all completed.
        Return MyBase.Init

    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside the Try so the Finally block can release it on every path.
        Dim docSujet As Microsoft.Office.Interop.Word.Document = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'exécution des tâches de PreTest communes à tous les plugins
            Dim meStatus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Checks run in a fixed order, and the first non-Ok state is returned at once. For
            ' example, if IsDocumentActive fails, the numbering and bookmark checks never run.
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return meStatus
            End If

            '' Activer l'application avant d'écrire
            My.Component.ApplicationManager.Activate()

            ''récupération du document sujet
            meStatus = My.Component.PreTest.GetDocument(Resources, docSujet, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The path passed here matches the one Init opened. docSujet enters as Nothing, and
            ' the checks below all receive this same variable.
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return meStatus
            End If

            'vérification que c'est bien le document sujet qui est actif
            meStatus = My.Component.PreTest.IsDocumentActive(Resources, docSujet)
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return meStatus
            End If

            'vérification de l'application de la numérotation des paragraphes
            meStatus = My.Component.PreTest.IsNumberparagraphOK(Resources, docSujet, pioUserParameters)
            ' Paragraph numbering is checked against the parameters captured in PreInit, so
            ' calling PreTest without PreInit passes an unassigned value.
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return meStatus
            End If

            'vérification de la présence des marque-pages
            Dim tabBookmarkList() As String = {"e01", "s01", "s02", "t01"}
            meStatus = My.Component.PreTest.IsBookmarkOK(Resources, docSujet, tabBookmarkList)
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return meStatus
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x4302_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            docSujet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '' Fermer le document de travail sans le sauvegarder
            Dim meStatus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok common result stops the stage. Only the None state also triggers cleanup of
            ' the working and template folders first, and a failed cleanup state is returned in
            ' place of None; any other state returns with no cleanup.
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If meStatus.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim meCloseStatus As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If meCloseStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return meCloseStatus
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return meStatus
            End If

            'enregistrement du parametrage du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'fermeture du document traités
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'fermeture des fichiers ouverts dans les répertoires géré par l'ICL.
            meStatus = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing other files fails, the application parameters are not restored and the
            ' folders are not cleaned, although the document settings were already restored and
            ' the working file closed.
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return meStatus
            End If

            'réinitialisation des paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ''suppression des fichiers contenu dans le répertoire COMMON
            meStatus = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' This is the same folder cleanup used in the None branch above, run last once the
            ' application parameters have been restored.
            If meStatus.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return meStatus
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x4302_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and restore step reported Ok.
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' cette méthode fournit le nombre de fois que "sCharacter" est présent dans "sText".
    ''' </summary>
    ''' <param name="sText">text dans lequel on effectue le comptage</param>
    ''' <param name="sCharacter">le caractère à compter</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function countCharInText(ByVal sText As String, ByVal sCharacter As Char) As Integer
        ' Counts exact, case-sensitive matches. For example, sText "a,b,,c" with ',' gives 3, and
        ' an empty string gives 0. A Nothing sText fails at ToCharArray and is rethrown wrapped
        ' with the countCharInText code.
        Dim iCpt As Integer = 0
        ' Starts as an empty array and is replaced with the text's characters inside the Try, so a
        ' conversion failure is caught by the handlers below.
        Dim tabChar(-1) As Char
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "countCharInText")
        Try

            ' initialiser le tableau de caractère avec le text à traiter
            tabChar = sText.ToCharArray()

            ' Compares every character once, so the cost is linear in the text's length.
            For Each meChar As Char In tabChar
                If meChar = sCharacter Then iCpt += 1
            Next
            Trace.TraceInformation("Retour : " & iCpt.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText", "iCpt")
            Return iCpt

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant le comptage du nombre de caractère dans un texte", ex)
            newEx.ErrorNumber = enuExceptionNumber.AU3x4302_countCharInText_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText")
            Throw newEx
        End Try
    End Function
End Class
