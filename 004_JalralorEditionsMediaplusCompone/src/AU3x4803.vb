Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component

Imports WA = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports WC = Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports WMC = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component

Imports AUT = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports V1 = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Partial Class AU3x4803
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    '///////////////////////////////////////////////////////////////////////
    '// EXCEPTIONS ET MESSAGES ASSOCIES
    '///////////////////////////////////////////////////////////////////////

#Region " Enumeration of errors "

    ''' <summary>
    ''' Enumeration of errors messages
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' These numbers are set as ErrorNumber on the wrapping exception, one per phase or
        ''' helper.
        ''' </summary>
        AU3x4803_PreInit_Error = 2021759
        AU3x4803_Init_Error = 2021760
        AU3x4803_InitComplete_Error = 2021761
        AU3x4803_PreTest_Error = 2021762
        AU3x4803_Test_Error = 2021763
        AU3x4803_TestComplete_Error = 2021764
        AU3x4803_FindText_Error = 2021765
        AU3x4803_isBookmarkS01_Error = 2022116
    End Enum

#End Region

    '///////////////////////////////////////////////////////////////////////
    '// VARIABLES
    '///////////////////////////////////////////////////////////////////////

#Region " Variables "

    ''' <summary>
    ''' Filled only at the end of PreInit. Init passes it to SaveParamDocument, and TestComplete
    ''' uses it to restore document and application settings. It stays Nothing if PreInit
    ''' returned early or threw.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Declared Shadows, not Overrides. Code holding a base-class reference gets the base
    ''' Paths, not this Word-specific one.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

    '//////////////////////////////////////////////////////////////////////
    '// PREINIT
    '//////////////////////////////////////////////////////////////////////

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Conduit les tâches spécifiques de la pré-initialisation de l'unité 
    '''   associée, puis, exécute les tâches communes de pré-initialisation.
    ''' </summary>
    ''' <remarks>Cette méthode ne doit pas être sécurisée : une exception doit 
    ''' remonter si une erreur survient</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As WA.ReadyState

        ' Every exit path below, including each catch, must close this trace with FinTrace.
        AUT.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification de la présence du logiciel associé.
            Dim oReadyState As WA.ReadyState = WMC.PreInit.isApplicationInstalled(Me.Resources)

            'Teste l'état.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                'Sort
                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' An early return here skips emptying the template folder and saving the user
                ' parameters.
                Return oReadyState

            End If

            'Vide les répertoires cibles du traitement.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            'Exécute les tâches communes de pré-initialisation.
            WMC.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            'Sauvegarde des paramêtres de l'application activée par défaut.
            Me.pioUserParameters = WMC.PreInit.SaveParamApplication(Me.Resources)

        Catch exWin As WindowsApplicationException

            'Trace.
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'Remonté l'erreur.
            Throw

        Catch ex As Exception

            'Définition de l'erreur.
            Dim BaseException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            ' Each phase wraps unexpected exceptions with its own number, so the number tells
            ' which step failed. A WindowsApplicationException raised further down is rethrown
            ' as is and keeps its own number.
            BaseException.ErrorNumber = enuExceptionNumber.AU3x4803_PreInit_Error

            'Définition de la trace d'erreur.
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", BaseException.ToString))

            'Trace.
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'Levée de l'erreur.
            Throw BaseException

        End Try

        'Trace.
        AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Renvoi du code de réussite.
        Return MyBase.PreInit

    End Function

    '//////////////////////////////////////////////////////////////////////
    '// INIT
    '//////////////////////////////////////////////////////////////////////

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Conduit les tâches spécifiques de l'initialisation de l'unité 
    '''   associée, puis, exécute les tâches communes d'initialisation.
    ''' </summary>
    ''' <remarks>Cette méthode ne doit pas être sécurisée : une exception doit 
    ''' remonter si une erreur survient</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As WA.ReadyState

        ' The document is opened from the destination folder filled by the first copy, under
        ' File_DestinationName_1. PreTest expects it at that same path.
        AUT.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFolderInfos As WC.FolderInfos
        Dim oFileInfos As WC.FileInfos
        Dim oTemplateFolderInfos As WC.FolderInfos
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        Try

            'Création de l'objet d'informations gérant la copie.
            oFolderInfos = New WC.FolderInfos
            ' The exercise file is copied into the destination folder. Init opens it there,
            ' and PreTest and TestComplete look for it under the same path.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Création de l'objet d'un fichier
            oFileInfos = New WC.FileInfos(CType(Me.Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))

            'Ajout du fichier dans la liste de fichiers à copier.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copie les fichiers.
            WC.FileSystem.FileCopy(oFolderInfos)

            'Création de l'objet d'informations gérant la copie.
            oTemplateFolderInfos = New WC.FolderInfos
            ' Same source folder, but the target is the template path that PreInit emptied.
            oTemplateFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oTemplateFolderInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)

            'Copie les fichiers.
            WC.FileSystem.FileCopy(oTemplateFolderInfos)

            '-> Ouvre le document dans Word.
            oDoc = WMC.ApplicationManager.Application.Documents.Open(CType(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), Object))

            'Activation du document.
            oDoc.Activate()

            If oDoc IsNot Nothing Then

                'On force la fenêtre active de Word en mode maximisé.
                WMC.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize

            End If

            'Sauvegarde des paramêtres.
            WMC.Init.SaveParamDocument(Me.pioUserParameters)

            'Exécute les tâches communes d'initialisation.
            WMC.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch exWin As WindowsApplicationException

            'Trace.
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'Remonté l'erreur.
            Throw

        Catch ex As Exception

            'Définition de l'erreur.
            Dim BaseException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            BaseException.ErrorNumber = enuExceptionNumber.AU3x4803_Init_Error

            'Définition de la trace d'erreur.
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", BaseException.ToString))

            'Trace.
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'Levée de l'erreur.
            Throw BaseException

        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oTemplateFolderInfos = Nothing
            ' This only drops the managed reference. The document stays open in Word, where
            ' PreTest looks it up again by path.
            oDoc = Nothing
        End Try

        AUT.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    '//////////////////////////////////////////////////////////////////////
    '// PRETEST
    '//////////////////////////////////////////////////////////////////////

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Conduit les tâches spécifiques de pré-test de l'unité associée, 
    '''   puis, exécute les tâches communes de pré-test.
    ''' </summary>
    ''' <remarks>Cette méthode ne doit pas être sécurisée : une exception doit 
    ''' remonter si une erreur survient</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As WA.ReadyState

        ' The checks run in order: common checks, activate Word, document open, document
        ' active, required bookmarks. Each failing check returns its state at once, so only
        ' the first failure is reported and later checks never run.
        AUT.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oReadyState As WA.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim tstrBookmark As String()

        Try

            '-> Vérification commune avant pré-test.
            oReadyState = WMC.PreTest.CommonTasks(Me.Resources)

            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                ' Returning here skips the Word activation and every document check.
                Return oReadyState

            End If

            'Activation du logiciel associé.
            WMC.ApplicationManager.Activate()

            '-> Vérification de l'ouverture du fichier doc.
            oReadyState = WMC.PreTest.GetDocument(Me.Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

            '-> Teste l'état.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '-> Vérification que le document est actif.
            oReadyState = WMC.PreTest.IsDocumentActive(Me.Resources, oDocument)

            '-> Teste l'état.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '-> Teste de l'existence de divers signets.
            tstrBookmark = New String() {"e01", "s01", "t01"}
            ' All three bookmarks must exist before the dedicated S01 check below runs.
            oReadyState = WMC.PreTest.IsBookmarkOK(Me.Resources, oDocument, tstrBookmark)

            '-> Teste l'état.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

            '-> Teste de l'existance du signet S01.
            oReadyState = IsBookmarS01OK(Me.Resources, oDocument)

            '-> Teste l'état.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState

            End If

        Catch exWin As WindowsApplicationException

            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim BaseException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            ' PreTest failures not already wrapped get this number; those from the common
            ' checks keep theirs.
            BaseException.ErrorNumber = enuExceptionNumber.AU3x4803_PreTest_Error

            'Définition de la trace d'erreur.
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", BaseException.ToString))

            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw BaseException

        Finally
            oDocument = Nothing
        End Try

        AUT.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Renvoi du code de réussite.
        Return MyBase.PreTest

    End Function

    '//////////////////////////////////////////////////////////////////////
    '// TESTCOMPLETE
    '//////////////////////////////////////////////////////////////////////

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Conduit les tâches spécifiques de finition des tests de l'unité 
    '''   associée, puis, exécute les tâches communes de finition des tests.
    ''' </summary>
    ''' <remarks>Cette méthode ne doit pas être sécurisée : une exception doit 
    ''' remonter si une erreur survient</remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As WA.ReadyState

        ' Order matters: document settings are restored while the working file is still open.
        ' Application settings are restored only after the other files are closed. A last pass
        ' then closes anything still open in the two folders.
        AUT.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Exécute les tâches communes de finition des tests
            Dim oReadyState As WA.ReadyState = WMC.TestComplete.CommonTasks(Me.Resources)

            '-> Teste l'état.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                '-> Teste l'état.
                If oReadyState.ReadyState = WA.ReadyState.enuReadyState.None Then

                    ' Only a Ko state closes the files in the destination and template folders
                    ' before returning. Any other non-Ok state is returned without closing
                    ' anything. If the close itself fails, its state is returned instead of
                    ' the Ko.
                    Dim oCloseReadyState As WA.ReadyState = WMC.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

                    '-> Teste l'état.
                    If oCloseReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                        '-> Fin de la trace.
                        AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return oCloseReadyState

                    End If

                End If

                'Fin de la trace.
                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' On this path neither the document nor the application parameters are
                ' restored.
                Return oReadyState

            End If
            ' -> Altere les paramêtres utilisateurs du document actif.
            WMC.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' -> Fermeture du document courant.
            WMC.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' -> Fermeture des autres fichiers s'ils sont encore ouverts.
            oReadyState = WMC.TestComplete.CloseOtherFiles(Me.Resources)

            '-> Teste l'état de fermeture des autres fichiers.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                '-> Fin de la trace.
                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Returning here skips RestoreParamApplication, so the application settings
                ' saved in PreInit stay unrestored.
                Return oReadyState

            End If

            '-> Réinitialisation les paramêtres utilisateurs.
            WMC.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            '-> Fermeture des tous les fichiers s'ils sont encore ouverts.
            oReadyState = WMC.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)

            '-> Teste l'état de fermeture des autres fichiers.
            If oReadyState.ReadyState <> WA.ReadyState.enuReadyState.Ok Then

                '-> Fin de la trace.
                AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' Reached after both parameter sets are restored, so only the final close
                ' result is reported.
                Return oReadyState

            End If

        Catch exWin As WindowsApplicationException

            '-> Fin de la trace.
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            '-> Retour de l'erreur et arrêt de la fonction.
            Throw

        Catch ex As Exception

            '-> Création de l'erreur.
            Dim BaseException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            ' Unexpected errors during restore or close are wrapped here. Any files still open
            ' stay open, because the folder-wide close below is not reached.
            BaseException.ErrorNumber = enuExceptionNumber.AU3x4803_TestComplete_Error

            '-> Définition de la trace d'erreur.
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", BaseException.ToString))

            '-> Fin de la trace.
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            '-> Retour de l'erreur et arrêt de la fonction.
            Throw BaseException

        End Try

        '-> Fin de la trace.
        AUT.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when the common tasks and every close step returned Ok.
        Return MyBase.TestComplete

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Vérifie qu'un texte est bien dans un ensemble (Range).
    ''' </summary>
    ''' <param name="oRange">Ensemble ou est recherché le texte.</param>
    ''' <param name="sTexte">Texte recherché.</param>
    ''' <returns>Nombre de fois ou il est présent.</returns>
    ''' -----------------------------------------------------------------------------
    Private Function FindText(ByVal oRange As Microsoft.Office.Interop.Word.Range, ByVal sTexte As String) As Integer

        ' Starting at 0 makes the count cover the whole range text.
        Dim iDebut As Integer = 0
        Dim iFindText As Integer = 0

        'Trace
        AUT.TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
        '-> Début de la fonction principale.
        Try

            ' Counts overlapping matches, because each search resumes one character after the
            ' previous match start rather than after its end. Searching "aa" in "aaaa" finds
            ' matches at 0, 1 and 2, so the count is 3. The comparison is the
            ' culture-sensitive String.IndexOf on the range text, read again from Word on
            ' every call. For an empty sTexte every position matches until the start index
            ' passes the text length; IndexOf then throws, and the error surfaces as
            ' FindText_Error.
            While oRange.Text.IndexOf(sTexte, iDebut) <> -1
                iFindText += 1
                iDebut = oRange.Text.IndexOf(sTexte, iDebut) + 1
            End While

            'Trace
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "iFindText")

            '-> Renvoi du code de réussite de la fonctionnalité.
            Return iFindText

            '-> Gestion des erreurs
        Catch exWin As WindowsApplicationException

            'Trace
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "FindText")

            '-> Renvoi de l'erreur de la méthode.
            Throw

        Catch ex As Exception

            'Définition de l'erreur.
            Dim BaseException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FindText du point : " & Me.GetType.ToString, ex)
            '-> Définition du numéro de l'erreur.
            BaseException.ErrorNumber = enuExceptionNumber.AU3x4803_FindText_Error

            'Définition de la trace d'erreur.
            System.Diagnostics.Trace.TraceError("Error : " & BaseException.ToString)

            'Trace
            AUT.TraceHelp.FinTrace(Me.GetType.ToString, "FindText")

            ' The count is never returned on error. Callers get either the count or this
            ' exception.
            Throw BaseException

        End Try

    End Function

#End Region

End Class
