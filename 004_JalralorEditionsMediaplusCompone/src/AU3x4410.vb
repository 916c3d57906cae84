Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' An exercise run in the order PreInit, Init, PreTest, Test, TestComplete. The settings saved into
''' pioUserParameters during PreInit and Init are restored in TestComplete.
''' </summary>
Friend Class AU3x4410
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration d'un champ avec accesseurs"
    ''' <summary>
    ''' userParameters récupère les paramétres utilisateurs si nécessaire
    ''' </summary>
    ''' <remarks></remarks>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Represente le dictionnaire contenant les dernier documents récemment utilisés
    ''' </summary>
    ''' <remarks></remarks>
    Private pioRegistryOldDictionnaries As List(Of RegistryValue)

    ''' <summary>
    ''' TabOpenDocument récupére les noms des fichiers ouvert par l'utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private vTabOpenDocument() As String = New String() {}

#End Region

#Region "Gestion d'une exception interparcours "

    ''' <summary>
    ''' L'ensemble des codes d'erreur interne à la classe du point
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Une erreur est survenue lors de l'appel de la méthode PreInit
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_PreInit_Error = 2021248
        ''' <summary>
        ''' Une erreur est survenue lors de l'appel de la méthode Init
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_Init_Error = 2021249
        ''' <summary>
        ''' Une erreur est survenue lors de l'appel de la méthode InitComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_InitComplete_Error = 2021250
        ''' <summary>
        ''' Une erreur est survenue lors de l'appel de la méthode PreTest
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_PreTest_Error = 2021251
        ''' <summary>
        ''' Une erreur est survenue lors de l'appel de la méthode Test
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_Test_Error = 2021252
        ''' <summary>
        ''' Une erreur est survenue lors de l'appel de la méthode TestComplete
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_TestComplete_Error = 2021253
        ''' <summary>
        ''' Une erreur est survenue lors de l'exécution de la fonction 'ClearDicRegistryValues'
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_ClearDicRegistryValues_Error = 2021522
        ''' <summary>
        ''' Une erreur est survenue lors de l'exécution de la fonction 'GetDicRegistryValues'
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_GetDicRegistryValues_Error = 2021523
        ''' <summary>
        ''' Une erreur est survenue lors de l'exécution de la fonction 'RestoreDicRegistryValues'
        ''' </summary>
        ''' <remarks></remarks>
        AU3x4410_RestoreDicRegistryValues_Error = 2021525
    End Enum

#End Region

#Region "Gestion du clone"

    ''' <summary>
    ''' retourne le GUID du point d'interet
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property
#End Region

#Region "Variables"
    ''' <summary>
    ''' Donne accé à paths contenant les chemin d'accés
    ''' </summary>
    ''' <value>Contient les chemin d'accés pour le point</value>
    ''' <returns>retourne la variable contenant les chemin d'accés</returns>
    ''' <remarks>Cette variable est propre au point</remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"

#Region "PréInit"

    ''' <summary>
    ''' Prépare l'environement et est appelée avant la fonction Init
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException L'erreur est capturée dans le Testset</exception>
    ''' <remarks>Le ReadyState est dépendant de l'interprétation des exceptions remontés par la fonction</remarks>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie que l'application est installée : 
            Dim vioReadyState As ReadyState
            ' This is checked before anything else, so no folder is emptied and no setting is
            ' saved when the application is missing. On that early return pioUserParameters stays
            ' unset, and Init and TestComplete still pass it on.
            vioReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not vioReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return vioReadyState
            End If

            'vide le chemin qui va contenir les fichiers. Si les fichiers y sont déjà, il sont écrasés.Evite les erreurs.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Effectue les taches communes à tous les points du composant Office2007.Word
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            'Sauvegarde les paramètres applicatifs de Word (selon la version).
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch wae As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is so its ErrorNumber survives. Any
            ' other exception is wrapped below with this phase's own code.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the base class supplies the final state.
        Return MyBase.PreInit
    End Function
#End Region


#Region "Init"
    ''' <summary>
    ''' Initialise un point d'interet et est appelée avant la fonction Test
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException L'erreur est capturée dans le Testset</exception>
    ''' <remarks>Le ReadyState est dépendant de l'interprétation des exceptions remontés par la fonction</remarks>
    Public Overrides Function Init() As ReadyState

        Dim wordAppli As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'copie du fichier pour le sujet par défaut
            Dim vioFolderInfo As New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            Dim vioFileInfo As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
            ' The source file is copied into FullTemplatePath, the folder PreInit emptied. Test
            ' uses the same folder to build the expected template path, and TestComplete uses it
            ' to find the recent-documents entry.
            With vioFolderInfo
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.FullTemplatePath(Resources)
                vioFileInfo = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                .FileInfosList.Add(vioFileInfo)
                Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(vioFolderInfo)
            End With


            'Ouverture du fichier
            wordAppli = My.Component.ApplicationManager.Application.Documents.Add()
            'And then Activate
            wordAppli.Activate()

            'Vérifie qu'une instance word a été créée avant de la maximiser
            If (Not wordAppli Is Nothing) Then
                ' ActiveWindow is the window of the document activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ''Sauvegarde les paramètres applicatifs du document (selon la version).
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Effectue les tâches finales communes à tous les points d'intérêts du composant Office2007.Word
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_Init_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' This drops only this method's reference to the document; it does not release the
            ' underlying COM object.
            wordAppli = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "PréTest"

    ''' <summary>
    ''' Modification de l'environnement nécessaire pour effectuer les tests et est appelée avant la foncton Test
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException L'erreur est capturée dans le Testset</exception>
    ''' <remarks>Le ReadyState est dépendant de l'interprétation des exceptions remontés par la fonction</remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim wordAppli As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim vioReadyState As ReadyState

            'Effectue les tâches communes à tous les points d'intérêts du composant Office2007.Word
            vioReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state from the common tasks is returned before the document is activated.
            If Not vioReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return vioReadyState
            End If

            ' Rend actif le fichier ouvert à l'initialisation du point d'intérêt.
            My.Component.ApplicationManager.Activate()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_PreTest_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            wordAppli = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"

    ''' <summary>
    ''' Tests devant être effectués pour cette activité
    ''' </summary>
    ''' <param name="result">note du test, page web indiquant si le test est réussi ainsi que comment il peut être amélioré s'il n'est pas validé</param>
    ''' <returns>resultat ReadyState</returns>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException L'erreur est capturée dans le Testset</exception>
    ''' <remarks>Le ReadyState est dépendant de l'interprétation des exceptions remontés par la point</remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim wordAppli As Microsoft.Office.Interop.Word.Document = Nothing
        Dim Filename As String = ""
        ' This is assigned before the Try, so the caller's Result is replaced even when the test
        ' later throws.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' With no document open, the Else branch scores 0 with Html_Response_D.
            If Not My.Component.ApplicationManager.Application.Documents.Count = 0 Then
                ' Récupère le chemin du document de la sélection
                Filename = My.Component.ApplicationManager.Application.Selection.Document.Path

                ' Récupère le document de travail
                wordAppli = My.Component.ApplicationManager.Application.ActiveDocument

                ' Teste si le volet accueille un document
                If Not Filename = "" Then
                    ' A non-empty path means the selected document has been saved to disk, so only
                    ' an unsaved new document goes on to the template checks.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Récupère le nom de la fenêtre courante
                Filename = My.Component.ApplicationManager.Application.ActiveWindow.Caption
                ' i is declared outside the loop so its last value carries the result. Without
                ' Exit For it ends at vTabOpenDocument.Length, which fails the check below: 3 for
                ' a three-entry array, and 0 for an empty one because the loop then never runs.
                Dim i As Integer
                ' Teste si le document fait parti des documents ouverts par l'utilisateur 
                For i = 0 To vTabOpenDocument.Length - 1
                    If Filename = vTabOpenDocument(i) Then
                        Exit For
                    End If
                Next
                ' Si le document fut ouvert par l'utilisateur, on ne le prend pas en compte
                If i <= vTabOpenDocument.Length - 1 Then
                    ' Reached only when Exit For fired, meaning the window caption equals one of
                    ' the stored names exactly, case included.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Teste si un document modèle est ouvert
                If Left(wordAppli.Name, Resources.GetStringValue("Var_TemplateName1").Length) = Resources.GetStringValue("Var_TemplateName1") Or Left(wordAppli.Name, Resources.GetStringValue("Var_TemplateName2").Length) = Resources.GetStringValue("Var_TemplateName2") Then
                    ' Left returns the whole name when it is shorter than the prefix, so such a
                    ' name never matches. Or evaluates both comparisons every time.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Teste si le fichier attaché est le bon
                If CType(wordAppli.AttachedTemplate, Microsoft.Office.Interop.Word.Template).FullName.Trim.ToLower <> (Paths.FullTemplatePath(Resources) & "\" & Resources.GetStringValue("Var_TemplateFile")).Trim.ToLower Then
                    ' Both paths are trimmed and lower-cased before comparing, so case and
                    ' surrounding spaces are ignored but any other difference fails, such as
                    ' another folder. If AttachedTemplate cannot be cast to Template, the
                    ' exception is wrapped with AU3x4410_Test_Error.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Si tout est OK : on valide le test !!!
                result.Score = 100
                ' Score 100 is reached only when every earlier check has let execution fall
                ' through.
                result.Message = Resources.HtmlWellDone

            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_Test_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        Finally
            wordAppli = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Repositionnement de l'environnement dans son état initial et est appelée une fois la fonction Test est terminée
    ''' </summary>
    ''' <returns>Retourne un readystate</returns>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException L'erreur est capturée dans le Testset</exception>
    ''' <remarks>Le ReadyState est dépendant de l'interprétation des exceptions remontés par la fonction</remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim vioReadyState As ReadyState

        Try
            'Effectue les tâches communes à tous les points d'intérêts du composant Office2007.Word
            vioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not vioReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Only a Nook state triggers closing the files in the exercise folders. The
                ' original state is still returned unless that closing fails, in which case the
                ' closing state is returned.
                If vioReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim vioCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If Not vioCloseReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return vioCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vioReadyState
            End If

            'Restaure les paramètres applicatifs du document modifiés à l'Init (selon la version).
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Effectue les tâches spécifiques de fermeture de document vierge
            My.Component.TestComplete.CloseNewFiles()

            'Effectue les tâches de fermeture des autres fichiers (qui ne sont pas dans les répertoires utilisés par Jalralor)
            vioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure to close other files stops here, before the application settings are
            ' restored and before the exercise folders are closed.
            If Not vioReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vioReadyState
            End If

            'Restaure les paramètres applicatifs modifiés lors de la PréInit
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' This runs after RestoreParamApplication and before QuitApplication, so Word is still
            ' running while these files are closed. The recent-documents entry for the copied file
            ' is removed only after Word has quit.
            vioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If Not vioReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return vioReadyState
            End If

            'Fermeture d'Word
            My.Component.ApplicationManager.QuitApplication()

            ' Supprime le document ouvert par l'utilisateur pour les prochains points
            DeleteRecentDocument("Software\Microsoft\Office\12.0\Word\File MRU", Paths.FullTemplatePath(Resources) & "\" & Resources.GetStringValue("File_DestinationName_1"))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_TestComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#Region "Méthodes spécifique"

    ''' <summary>
    ''' Cette méthode supprime le ou les documents spécifiés dans le registre dans une liste des documents récemment ouverts
    ''' </summary>
    ''' <param name="SubKey">Chemin du registre dans lequel les documents sont enregistrés</param>
    ''' <param name="DocumentToDelete">Nom du document à supprimer du registre</param>
    ''' <remarks>
    ''' </remarks>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException 
    ''' </exception>
    Private Sub DeleteRecentDocument(ByVal SubKey As String, ByVal DocumentToDelete As String)
        Dim RegistryKey As Microsoft.Win32.RegistryKey = Nothing
        Dim RegistryValue As String = ""

        TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteRecentDocument")
        ' The key is opened writable because values are deleted from it.
        Try
            ' Ouvre la clé donnée en paramètre
            RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey, True)
            ' Récupère les valeurs des clés de registres
            For Each ValueName As String In RegistryKey.GetValueNames()
                ' Parcours toutes les clés du répertoire
                RegistryValue = RegistryKey.GetValue(ValueName).ToString()
                ' Si une clé contient le document à effacer alors on détruit cette clé 
                If RegistryValue.ToLower.Contains(DocumentToDelete.ToLower) Then
                    ' GetValueNames returned an array, so deleting a value here does not alter the
                    ' sequence being iterated. Matching uses Contains on lower-cased text, so a
                    ' value that holds the path among other text is removed as well.
                    RegistryKey.DeleteValue(ValueName)
                End If
            Next ValueName

        Catch ex As Exception
            ' Every failure is only traced and never rethrown, including the
            ' NullReferenceException raised when OpenSubKey returns Nothing for an absent subkey,
            ' so the caller carries on.
            TraceHelp.FinTrace(Me.GetType.ToString, "DeleteRecentDocument", "Exception")
        Finally
            If RegistryKey IsNot Nothing Then RegistryKey.Close()
            RegistryKey = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "DeleteRecentDocument")
    End Sub

    ''' <summary>
    ''' Fonction de comparaison des Elements 
    ''' </summary>
    ''' <param name="Item1">Item 1</param>
    ''' <param name="Item2">Item 2</param>
    ''' <returns>Integer </returns>
    ''' <remarks></remarks>
    Private Function CompareItemDocument(ByVal Item1 As RegistryValue, ByVal Item2 As RegistryValue) As Integer
        ' Orders values by name with the culture-sensitive String.CompareTo, in the shape
        ' List.Sort accepts as a Comparison.
        CompareItemDocument = Item1.Name.CompareTo(Item2.Name)
    End Function

    ''' <summary>
    ''' Permet de récupérer toutes les valeurs qui seront sauvegarder pour l'utilisation postérieur
    ''' lorsque le partcours est rejoué il faut remettre les éventuelles valeurs dans le dictionnary d'enregsitrement
    ''' </summary>
    ''' <param name="regKey">La clé dont on doit récupérer les valeurs</param>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException est levée par les autres fonctions</exception>
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        TraceHelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")
        Try
            ' Ici on met toutes les valeurs anciennes dans un dictionnaire temporaire 
            For Each ValueName As String In regKey.GetValueNames
                ' Appends without clearing, so calling it twice for one key records each value
                ' twice. The kind is stored so that the value can be written back with its
                ' original type.
                pioRegistryOldDictionnaries.Add(New RegistryValue(ValueName, regKey.GetValueKind(ValueName), regKey.GetValue(ValueName)))
            Next

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_GetDicRegistryValues_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
    End Sub

    ''' <summary>
    ''' Permet de supprimer toutes les valeurs présente dans une clé
    ''' </summary>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException est levée par les autres fonctions</exception>
    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        TraceHelp.DebutTrace(Me.GetType.ToString, "ClearDicRegistryValues")
        Try

            For Each ValueName As String In regKey.GetValueNames
                ' Deletes every value of the key, so regKey must be open for writing. The names
                ' array is taken before the loop, so deletions do not disturb it.
                regKey.DeleteValue(ValueName)
            Next
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_ClearDicRegistryValues_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
    End Sub

    ''' <summary>
    ''' Permet de remttre dans la clé toutes les valeurs récupérer par la fonction GetDicRegistryValues
    ''' </summary>
    ''' <remarks></remarks>
    ''' <exception cref="WindowsApplicationException">WindowsApplicationException est levée par les autres fonctions</exception>
    Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        Dim vieIndex As Integer = 1

        TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
        Try
            For Each regValue As RegistryValue In pioRegistryOldDictionnaries
                ' Contains is case-sensitive. A name holding neither word is not written back, and
                ' a name holding both goes to the Friendly branch.
                If regValue.Name.Contains("Friendly") Then
                    regKey.SetValue("Friendly" & vieIndex.ToString, regValue.Value, regValue.Type)
                ElseIf regValue.Name.Contains("Template") Then
                    regKey.SetValue("Template" & vieIndex.ToString, regValue.Value, regValue.Type)
                    ' The index advances only after a Template entry, so names are renumbered in
                    ' pairs in list order. For example, Friendly3, Template3, Friendly7, Template7
                    ' are written back as Friendly1, Template1, Friendly2, Template2. A Friendly
                    ' entry must come before its Template to get the same number.
                    vieIndex += 1
                End If
            Next
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x4410_RestoreDicRegistryValues_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
    End Sub

    ''' <summary>
    ''' Représente une valeur de registre (nom, type et contenu)
    ''' </summary>
    ''' <remarks></remarks>
    Private Class RegistryValue
        ''' <summary>
        ''' Holds one registry value as read, with its name, kind and data, so it can be written
        ''' back unchanged.
        ''' </summary>
        Private pieType As Microsoft.Win32.RegistryValueKind
        Private pisName As String
        Private pioValue As Object

        Sub New(ByVal name As String, ByVal type As Microsoft.Win32.RegistryValueKind, ByVal value As Object)
            With Me
                .Name = name
                .Type = type
                .Value = value
            End With
        End Sub

        Public Property Type() As Microsoft.Win32.RegistryValueKind
            Get
                Return pieType
            End Get
            Set(ByVal value As Microsoft.Win32.RegistryValueKind)
                pieType = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return pisName
            End Get
            Set(ByVal value As String)
                pisName = value
            End Set
        End Property
        Public Property Value() As Object
            Get
                Return pioValue
            End Get
            Set(ByVal value As Object)
                pioValue = value
            End Set
        End Property

    End Class

#End Region

#End Region

End Class
