' Prepares a Word working document for an exercise step, checks it, and then cleans up, with the
' plug-in base class calling each phase. PreInit confirms the target application is installed,
' empties the template folder and saves the user parameters. Init copies the source file into the
' working and template folders, opens the working copy in Word and records document parameters.
' PreTest finds the same copy by the same rebuilt path and checks its state and bookmarks.
' TestComplete restores the saved parameters and closes the files. pioUserParameters is the only
' state carried between phases, so PreInit has to complete before Init or TestComplete use it.
Imports Jalralor.Editions.Mediaplus
Imports Jalralor.Editions.Common
'''**********************************************************************
''' Project	: Jalralor.Editions.Mediaplus.Components.Office.V2007.Word
'''
''' Class	: AU3x4207
'''
''' <summary>Unité Métiers AU3x4207</summary>
'''**********************************************************************
''' <summary>
''' Exercise step run by the plug-in framework in the order PreInit, Init, PreTest,
''' TestComplete. Each phase opens and closes a trace pair on every exit, returns the first
''' state that is not Ready unchanged, and wraps any exception that is not a
''' WindowsApplicationException with this class's error number.
''' </summary>
Friend Class AU3x4207
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Assigned only in PreInit, from SaveParamApplication. Init passes it to SaveParamDocument,
    ''' and TestComplete passes it to RestoreParamDocument and RestoreParamApplication. It stays
    ''' Nothing if PreInit returned early or threw before that step.
    ''' </summary>
    Private pioUserParameters As AssignedUnits.Tools.UserParameters
    ''' -----------------------------------------------------------------------------
    ''' <summary>Retourne le GUID de l'Unité Métiers</summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim lioGuid As Guid
            Return lioGuid
        End Get
    End Property
    ''' -----------------------------------------------------------------------------
    ''' <summary>Information de chemins</summary>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the inherited Paths so that the inherited pioPaths field is exposed as
            ' Component.Paths. CType throws InvalidCastException if the stored object is not of
            ' that type, and the setter writes that same field.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#Region "Methodes publiques "
    ''' -----------------------------------------------------------------------------
    ''' <summary>Pré-intialistion de la méthode</summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Test de l'installation de l'application cible'
            Dim lioRes As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)

            ' A failed install check is returned before the template folder is emptied or any
            ' parameter is saved, so nothing is changed when the application is missing. On
            ' success, emptying the template folder here leaves it ready for the copy that Init
            ' makes into it.
            If lioRes.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lioRes
            End If
            'Vidage du dossier de template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            'Appel de la méthode propre à chaque application
            'permet de réaliser des traitements communs aux unités métiers
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Enregistrement des parametres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Throw on its own rethrows the exception with its stack trace and its existing error
            ' number, so an error already tagged by a helper is not wrapped a second time.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' The wrapper keeps the original exception as its inner exception and carries the
            ' PreInit number 2021381, so the logged text shows both the phase and the root cause.
            Dim lioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = AU3x4207.enuExceptionNumber.AU3x4207_PreInit_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lioEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above completed, so the returned state is the base
        ' implementation's rather than the install check's.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder under its destination name, then copies into
    ''' the template folder, opens the working copy in Word and maximizes its window, and finally
    ''' stores document parameters.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loDoc As Microsoft.Office.Interop.Word.Document = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim lioFiles As Client.Plugin.Base.Component.FileInfos
        Dim lioFolders As Client.Plugin.Base.Component.FolderInfos
        Dim lioFoldersTemplate As Client.Plugin.Base.Component.FolderInfos
        Try
            lioFolders = New Client.Plugin.Base.Component.FolderInfos
            lioFolders.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) calls the default indexed property of Component.Paths to get the
            ' working folder. PreTest and TestComplete use the same expression, so all three
            ' phases agree on where the working copy lives.
            lioFolders.DestinationFolder = Paths(Resources)
            ' The entry pairs the File_SourceName_1 resource with File_DestinationName_1, so the
            ' copy in the working folder can carry a different name from the source file.
            lioFiles = New Client.Plugin.Base.Component.FileInfos( _
                                                   Resources.GetStringValue("File_SourceName_1"), _
                                                   Resources.GetStringValue("File_DestinationName_1") _
                                                   )

            lioFolders.FileInfosList.Add(lioFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(lioFolders)

            'copie du template'
            lioFoldersTemplate = New Client.Plugin.Base.Component.FolderInfos
            ' Uses the same source folder as the first copy but sends the result to the template
            ' folder that PreInit emptied.
            lioFoldersTemplate.SourceFolder = Paths.SourceFilePath
            lioFoldersTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(lioFoldersTemplate)

            Dim myDocuments As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents
            ' The folder and destination name are combined and made absolute, giving the same
            ' value that PreTest rebuilds for GetDocument. The variable is typed Object because
            ' the interop Documents.Open parameters are Object.
            Dim myName As Object = System.IO.Path.GetFullPath(System.IO.Path.Combine(lioFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1")))
            ' Each optional argument after the file name is Missing.Value, which makes Word use
            ' its own default for that option.
            loDoc = myDocuments.Open(myName, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value, _
                                      System.Reflection.Missing.Value)
            loDoc.Activate()
            If loDoc IsNot Nothing Then
                ' The window is reached through ActiveWindow, so this relies on the Activate call
                ' above having made this document's window the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            ' Runs after the document is open and records into the object that PreInit filled.
            ' TestComplete later restores from that same object.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = AU3x4207.enuExceptionNumber.AU3x4207_Init_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lioEx
        Finally
            'Libération des objets
            lioFolders = Nothing
            ' The Finally only clears local references, on success and on failure alike. The
            ' document itself is not closed here, so it stays open for PreTest to find by path.
            lioFiles = Nothing
            lioFoldersTemplate = Nothing
            loDoc = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Pré-test de la classe</summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Runs its checks in a fixed order and returns at the first state that is not Ok. loDoc
        ' starts as Nothing; it is handed to GetDocument and then to the activity and bookmark
        ' checks.
        Dim loDoc As Microsoft.Office.Interop.Word.Document = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Résultat du pré-test'
            Dim lpiReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'ETAPE 1 Test commun des applications'
            lpiReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' When the common check fails, Word is not activated and no document is looked up.
            If lpiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lpiReadyState
            End If
            'ETAPE 2 Recupere l'application'
            My.Component.ApplicationManager.Activate()
            'ETAPE 3 Ouvre le document de travail
            lpiReadyState = My.Component.PreTest.GetDocument(Resources, loDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is rebuilt exactly as Init built it when opening the file, so a change to
            ' the folder or the destination name must be made in both places.
            If lpiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lpiReadyState
            End If

            'ETAPE 4 Test que le document est actif
            lpiReadyState = My.Component.PreTest.IsDocumentActive(Resources, loDoc)
            If lpiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lpiReadyState
            End If

            'ETAPE 5 Test la présence des signets
            Dim lposBookMarks() As String = {"e01", "s01", "s02", "s03", "t01"}
            ' These five names are the bookmarks the working copy is checked for. If the source
            ' document's bookmarks change, this list must change with them.
            lpiReadyState = My.Component.PreTest.IsBookmarkOK(Resources, loDoc, lposBookMarks)
            If lpiReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lpiReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = AU3x4207.enuExceptionNumber.AU3x4207_PreTest_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lioEx
        Finally
            'Libére les documents ouvert lors du pré-test'
            loDoc = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all the checks were Ok; the base implementation then supplies the
        ' final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Closes everything the earlier phases opened and restores the saved parameters, returning
    ''' early on the first close step that reports a state other than Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim loState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Methode commune au test complete'
            loState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common check fails with state None, the files in the working and template
            ' folders are still closed. When that close fails, its own state is returned;
            ' otherwise the None state is returned. Any other failing state is returned without
            ' clean-up or parameter restore.
            If loState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If loState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim liback As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If liback.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return liback
                    End If
                End If
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loState
            End If
            'Restaure le paramètre utilisateur'
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            ' Fermeture du ou des fichier(s) envois ou de modèles
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'ferme les autres fichiers
            loState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' RestoreParamDocument and CloseWorkingFile with index 1 have already run and their
            ' results are not checked. Only CloseOtherFiles decides whether the method goes on to
            ' restore the application parameters.
            If loState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loState
            End If
            'Restaure les paramètres d'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            'ferme tout les fichiers uniquement contenu dans les dossiers JALRALOR
            loState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The folder clean-up runs last on the normal path, after both kinds of parameters are
            ' restored. It is the same call the None branch above makes, so both paths end by
            ' closing files in the working and template folders.
            If loState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lioEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lioEx.ErrorNumber = AU3x4207.enuExceptionNumber.AU3x4207_TestComplete_Error
            Trace.TraceError("Error : " & lioEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lioEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every close step reported Ok, so the final state comes from the base
        ' implementation.
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' The generic catches of PreInit, Init, PreTest and TestComplete set 2021381, 2021382, 2021384
    ''' and 2021386 respectively. The values run consecutively from 2021381 to 2021386, one per
    ''' phase name.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4207_PreInit_Error = 2021381
        AU3x4207_Init_Error = 2021382
        AU3x4207_InitComplete_Error = 2021383
        AU3x4207_PreTest_Error = 2021384
        AU3x4207_Test_Error = 2021385
        AU3x4207_TestComplete_Error = 2021386
    End Enum
End Class
