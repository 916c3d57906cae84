#If DEBUG Then
#End If
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

''' <summary>
''' This class is one exercise step. Its phases run in order: PreInit, Init, InitComplete,
''' PreTest, Test, TestComplete. State is shared only through pioUserParameters and the copied
''' files.
''' </summary>
Friend Class AU3x4505
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des variables"
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Class unit assigned 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Friend Enum enuExceptionNumber As Integer
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        '''  Numéro d'erreur affectée de la classe pour la méthode PreInit()
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        AU3x4505_PreInit_Error = 2021610

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        '''  Numéro d'erreur affectée de la classe pour la méthode Init()
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        AU3x4505_Init_Error = 0

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        '''  Numéro d'erreur affectée de la classe pour la méthode InitComplete()
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        AU3x4505_InitComplete_Error = 2021611

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        '''  Numéro d'erreur affectée de la classe pour la méthode PreTest()
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        AU3x4505_PreTest_Error = 2021612

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        '''  Numéro d'erreur affectée de la classe pour la méthode Test()
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        AU3x4505_Test_Error = 2021613

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        '''  Numéro d'erreur affectée de la classe pour la méthode TestComplete()
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        AU3x4505_TestComplete_Error = 2021614
    End Enum

#End Region
#Region "Proprietes : Membres prives"
    ''' <summary>
    ''' This is set in PreInit and stays Nothing if PreInit returned before saving the settings.
    ''' Init, PreTest and TestComplete all read it.
    ''' </summary>
    Private pioUserParameters As UserParameters
#End Region
#Region "Proprietes : Accessor"


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne Guid of the current unit
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Sets or retrieves the Paths object.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            ' The base field is cast to the Word Paths type. If it holds another Paths type,
            ' CType throws InvalidCastException.
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region
#Region "Méthodes : Publiques"
    ''' <summary>
    ''' This runs before Init. It empties the template folder that Init copies into, and it
    ''' captures pioUserParameters, which Init, PreTest and TestComplete all use.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ''>>Verifie si l'application est installée
            Dim lookReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If lookReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' Returning here skips MyBase.PreInit and leaves pioUserParameters unset.
                Return (lookReadyState)
            End If

            ''>>Vide le répertoire des codes barres pour être sur que les images ne sont pas endommagées
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ''>>Ferme les processuspermettant d'éviter les problèmes d'execution
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ''>>Charge les parametrages des l'utilisateur en cours
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exAPP As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, which keeps the error
            ' number it already has. Any other exception is wrapped below with this class's
            ' number for the phase.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
            'Else if c'est une autre erreur
        Catch ex As System.Exception
            'Log
            Dim Ex2 As WindowsApplicationException
            ' The original exception is kept as the inner exception, so its stack trace is
            ' logged with the message.
            Ex2 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU3x4505_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", Ex2.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Ex2
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ''On lance le Preinit de BaseObjet
        Return (MyBase.PreInit())
    End Function

    ''' <summary>
    ''' Init copies the data file into Paths(Resources), then copies from the same source folder
    ''' into the template folder that PreInit emptied. It then opens the copy, not the source.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim objWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim InfosFile_1 As Client.Plugin.Base.Component.FileInfos
        Dim InfosFolder As Client.Plugin.Base.Component.FolderInfos
        Dim InfosFolderCOF As Client.Plugin.Base.Component.FolderInfos
        Try
            '----> On recupere les informations concernant les dossier pour chaque fichier a C&P
            InfosFolder = New Client.Plugin.Base.Component.FolderInfos
            InfosFolder.SourceFolder = Paths.SourceFilePath
            ' This destination folder is reused in PreTest and TestComplete through
            ' Paths(Resources).
            InfosFolder.DestinationFolder = Paths(Resources)

            '----> On recupere les informations concernant chaque fichier a C&P
            InfosFile_1 = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            '----> On ajoute le fichier de données à la liste des fichiers à C&P
            InfosFolder.FileInfosList.Add(InfosFile_1)
            Client.Plugin.Base.Component.FileSystem.FileCopy(InfosFolder)


            '----> On recupere les informations concernant les dossier pour chaque fichier a C&P
            InfosFolderCOF = New Client.Plugin.Base.Component.FolderInfos
            InfosFolderCOF.SourceFolder = Paths.SourceFilePath
            ' The template folder is the one PreInit emptied, so this copy starts from an
            ' empty folder.
            InfosFolderCOF.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(InfosFolderCOF)

            With My.Component.ApplicationManager.Application.Documents
                ' The file name must be the same File_DestinationName_1 that was used for the
                ' copy above, or Open looks for a file that was never copied.
                objWordDocument = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(InfosFolder.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            End With
            objWordDocument.Activate()
            If Not objWordDocument Is Nothing Then
                ' The window is maximized only after Open has returned a document.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            'Paramétrage de l'application
            ''>>Verifier si l'utilisateur souhaite afficher ou non les info-bulles
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ''>>Autoriser l'enregistrement de l'utilisation
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch exAPP As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
            'Else if c'est une autre erreur
        Catch ex As System.Exception
            'Log
            Dim Ex2 As WindowsApplicationException
            Ex2 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU3x4505_Init_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", Ex2.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Ex2
        Finally
            ' Clearing the locals does not close the document. It stays open in Word for the
            ' following steps.
            InfosFolder = Nothing
            InfosFile_1 = Nothing
            InfosFolderCOF = Nothing
            objWordDocument = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' With no open document the view is left as it is. Otherwise the active window is switched
    ''' to page view and the document is saved, so the view is written into the exercise copy.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'est-ce que la liste des documents est vide ???
            If Not My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ''>> ne change pas le mode d'affichage

            Else
                ''>> passe en mode Page
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                ' Save writes to the copied file in the destination folder, because that is
                ' the file Init opened.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch exAPP As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
            'Else if c'est une autre erreur
        Catch ex As System.Exception
            'Log
            Dim Ex2 As WindowsApplicationException
            Ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU3x4505_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & Ex2.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Ex2
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        '>>Appel de la méthode de la classe de base
        Return (MyBase.InitComplete)

    End Function

    Public Overrides Function PreTest() As ReadyState
        'Trace
        Dim objWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ''>>Effectue les taches de vérification dans le dossier de Windows
            Dim lookReadystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns at its first non-Ok state, so a later check runs only once
            ' the earlier ones pass. The document must be found and active before the table,
            ' numbering and bookmark checks read it.
            If lookReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (lookReadystate)
            End If

            ''>>Focus Application
            My.Component.ApplicationManager.Activate()

            ' This path must match the one Init copied and opened: Paths(Resources) combined
            ' with File_DestinationName_1. If either side changes alone, GetDocument looks at
            ' a different file.
            lookReadystate = My.Component.PreTest.GetDocument(Resources, objWordDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If lookReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (lookReadystate)
            End If

            lookReadystate = My.Component.PreTest.IsDocumentActive(Resources, objWordDocument)
            If lookReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (lookReadystate)
            End If

            ''>>Test si le tableau 1 à 3 lignes et 3 colonnes
            lookReadystate = My.Component.PreTest.isTableOk(Resources, objWordDocument, 1, 1, 3, 3, 9)
            If lookReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (lookReadystate)
            End If

            ''>>Verification si les paragraphes de 1 à 9 contiennent des numéros de paragraphes automatiques (CopyPaste)
            lookReadystate = My.Component.PreTest.IsNumberparagraphOK(Resources, objWordDocument, pioUserParameters)
            If lookReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (lookReadystate)
            End If

            ''>>Affecte les signets à vérifier (var unique pour réutilisation)
            Dim lookOpenBookMarks() As String = New String() {"e01"}
            ' The bookmark names are passed as an array so more names can be added without
            ' changing the call.
            lookReadystate = My.Component.PreTest.IsBookmarkOK(Resources, objWordDocument, lookOpenBookMarks)
            If lookReadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (lookReadystate)
            End If
        Catch exAPP As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
            'Else if c'est une autre erreur
        Catch ex As System.Exception
            'Log
            Dim Ex2 As WindowsApplicationException
            Ex2 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU3x4505_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", Ex2.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Ex2
        Finally
            ' Only the local reference is cleared here. The document stays open in Word for
            ' Test, which reads it again through ActiveDocument.
            objWordDocument = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ''>>appel de la méthode de la classe de base
        Return (MyBase.PreTest)
    End Function

    ''' <summary>
    ''' The caller's result is always replaced by a new Result before any check, so nothing left
    ''' in the old one is carried over.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim objWordDocument As Microsoft.Office.Interop.Word.Document = Nothing
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        'instanciation de Result
        result = New Result
        ' The active document is read before the Try, so an exception raised here leaves the
        ' method as it is, without the AU3x4505_Test_Error number or the closing trace.
        objWordDocument = My.Component.ApplicationManager.Application.ActiveDocument
        Try

            '-----------------------------------------------------------------------
            '>>Style appliqué à la table
            If CType(objWordDocument.Tables.Item(1).Style, Microsoft.Office.Interop.Word.Style).NameLocal.ToLower <> Resources.GetStringValue("Var_StyleTable").ToLower Then
                ' Only the style of the first table is compared, with both names lowered so
                ' case is ignored. A mismatch scores 0 and still returns Ok, so a wrong answer
                ' is reported as a result, not as an error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' An early return with Ok ends the step after a failed answer. The trace entry
                ' names the response key that was sent.
                Return (New ReadyState(ReadyState.EnuReadyState.Ok))
            End If
            'si fautes commises on ne passe jamais ici

            'affichage du message félicitations
            result.Score = 100
            ' The full score of 100 is reached only when the style check above passes.
            result.Message = Resources.HtmlWellDone
        Catch exAPP As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
            'Else if c'est une autre erreur
        Catch ex As System.Exception
            'Log
            Dim Ex2 As WindowsApplicationException
            Ex2 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU3x4505_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & Ex2.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Ex2
        Finally
            objWordDocument = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ''>> Vérifie que l'on se trouve bien sur la page des résultats
            Dim look As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            '>>Test si le readystate n'est pas ok alors test si le readystate est failed alors on ferme les fichiers dans C:\jalralor\bureaubib et .net
            If look.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a Failed state closes the files in both working folders first. Any
                ' other non-Ok state is returned with the files left open.
                If look.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lookReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If lookReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return (lookReadyState)
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (look)
            End If

            ''>> Rétablissement des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ''>> Fermeture HTML
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ''>> Fermeture des autres fichiers de l'application
            ''Fermeture de tous les autres fichiers de l'application
            look = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The order matters here. Document settings are restored before the working file
            ' is closed, and application settings only after the other files are closed. If
            ' CloseOtherFiles is not Ok, the application settings are not restored and the
            ' working folders are not closed.
            If look.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (look)
            End If

            ''>> Rétablissement des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ''>> Fermeture des fichiers jalralor dans c:\jalralor\...
            look = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            ' Both folders are closed because Init copied files into each of them.
            If look.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (look)
            End If
        Catch exAPP As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
            'Else if c'est une autre erreur
        Catch ex As System.Exception
            'Log
            Dim Ex2 As WindowsApplicationException
            Ex2 = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU3x4505_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", Ex2.ToString))
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Ex2
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region
#Region "Méthodes : Privées"


#End Region
End Class
