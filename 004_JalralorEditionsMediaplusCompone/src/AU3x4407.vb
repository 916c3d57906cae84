' Runs one Word assigned unit that sets up a style-sheet exercise, in the order PreInit, Init,
' InitComplete, PreTest, TestComplete. PreInit checks Word, empties the template folder and saves
' the application settings into pioUserParameters; Init copies the template files, opens the
' working copy and saves the document settings; InitComplete saves the active document and deletes
' a quick-styles file. PreTest reopens the working copy and checks that the "e01" bookmark is
' present, and TestComplete restores both sets of settings and closes files. Each phase traces its
' start and end, rethrows WindowsApplicationException unchanged, wraps any other exception with
' that phase's error number, and calls the base implementation only on success.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

#Region " Classe AU3x4407 "

''' <summary>
''' Unité Assignee AU3x4407
''' </summary>
''' <remarks>
''' Action : Création d'une feuille de style dans un document Word
''' </remarks>
Friend Class AU3x4407
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region " Enumérations "
    ''' <summary>
    ''' Enumérations des exceptions définies pour cette classe
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' The phase methods put these values in ErrorNumber when they wrap an unexpected
        ''' exception, so a caller can tell from the number which phase failed.
        ''' </summary>
        AU3x4407_PreInit_Error = 2021194
        AU3x4407_Init_Error = 2021195
        AU3x4407_InitComplete_Error = 2021196
        AU3x4407_PreTest_Error = 2021197
        AU3x4407_Test_Error = 2021199
        AU3x4407_TestComplete_Error = 2021200
    End Enum
#End Region

#Region " Constantes "
#End Region

#Region " Membres "
#End Region

#Region " Accesseurs "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Hides the base Paths with the Word-specific type, over the same inherited pioPaths field.
    ''' The getter casts that field, so it throws InvalidCastException if the field holds any other
    ''' Paths type. The setter writes the same field, so the base class sees the value.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes générées du designer "
#End Region

#Region " Méthodes "

#Region " Exécution "
    ''' <summary>
    ''' Set only by SaveParamApplication in PreInit, then passed to SaveParamDocument in Init and to
    ''' both Restore calls in TestComplete. Nothing resets it, so TestComplete restores whatever the
    ''' last PreInit on this instance saved.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region " PreInit "
    ''' <summary>
    ''' Vérification du pré-requis à l'intitialisation du composant
    ''' </summary>        
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The install check comes first so that no folder is emptied and no setting is saved when
        ' Word is not available.
        Try

            Dim enuRetour As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Vérifie que Word est installé
            enuRetour = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A non-Ok state is returned as is and MyBase.PreInit is skipped, so the caller gets
            ' the check's own reason.
            If Not enuRetour.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuRetour
            End If

            ' Vidage du dossier des fichiers temporaires
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Sauvegarde des paramètres de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch eApp As WindowsApplicationException
            ' Ends the trace before the rethrow so every DebutTrace still has a matching FinTrace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Any other failure, such as a folder that cannot be emptied, is wrapped with the
            ' PreInit number and keeps the original as its inner exception.
            Throw New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                  Me.GetType.ToString, e) With {.ErrorNumber = enuExceptionNumber.AU3x4407_PreInit_Error}
        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every preparation step has succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Traitement d'initialisation
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oFolderToClean As Base.Component.FolderInfos
        ' The inner Try turns failures into WindowsApplicationException, and the outer Finally
        ' clears the locals on both the success and the error path.
        Try
            Try

                ' Copie du fichier template feuille de style
                oFolderInfos = New Base.Component.FolderInfos
                oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
                oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
                ' The source and destination names come from resource keys. File_DestinationName_1
                ' is read again below, and again in PreTest, to find the same copy.
                oFileInfos = New Base.Component.FileInfos(CType(Me.Resources, Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
                oFolderInfos.FileInfosList.Add(oFileInfos)
                ' Copies the template into the working folder, Paths(Resources), which is where
                ' PreTest later reopens it.
                Base.Component.FileSystem.FileCopy(oFolderInfos)

                ' Copie du fichier template pour test
                oFolderToClean = New Base.Component.FolderInfos
                oFolderToClean.SourceFolder = Me.Paths.SourceFilePath
                oFolderToClean.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
                ' The target is the template folder that PreInit empties at its start and that
                ' TestComplete hands to the folder-closing call.
                Base.Component.FileSystem.FileCopy(oFolderToClean)

                ' Ouverture du document pour Test
                oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Me.Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

                'rendre le document visible par défaut  
                oDocument.Activate()

                'mettre en vue maximisé 
                If Not oDocument Is Nothing Then
                    ' ActiveWindow is the window of the document just activated, so only that
                    ' window is maximized.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' Sauvegarde des paramètres du modèle de document
                My.Component.Init.SaveParamDocument(Me.pioUserParameters)

                ' Tâches de finalisation de l'unité
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

            Catch eApp As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch e As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                      Me.GetType.ToString, e) With {.ErrorNumber = enuExceptionNumber.AU3x4407_Init_Error}

            End Try

        Finally

            ' Nettoyage
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderToClean = Nothing
            ' Setting the local to Nothing only drops the reference. The document stays open in
            ' Word, which InitComplete relies on when it saves ActiveDocument.
            oDocument = Nothing

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Base initialisation runs only after the copies, the document opening and the settings
        ' save have all succeeded.
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim sFichier As String = ""
        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            ' With no document open, nothing is saved or deleted, and the method still reaches
            ' MyBase.InitComplete.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Saves whichever document is active, normally the working copy that Init opened
                ' and activated.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                ' The path is joined with a literal backslash. For example, a FullQuickStylesPath
                ' of C:\Q and a resource value of S.dotx give C:\Q\S.dotx.
                sFichier = Me.Paths.FullQuickStylesPath(Me.Resources) + "\" + CType(Me.Resources, Base.V1.ResourceManager).GetStringValue("Var_FileToSave")
                If System.IO.File.Exists(sFichier) Then
                    System.IO.File.Delete(sFichier)
                End If
            End If
        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch e As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                  Me.GetType.ToString, e) With {.ErrorNumber = enuExceptionNumber.AU3x4407_InitComplete_Error}

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Traitement de prétest
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' Filled in by GetDocument and then shared by the active-document check and the bookmark
        ' check.
        Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim def_bookmark() As String
            Dim enuRetour As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes
            enuRetour = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Stops before Word is activated or any document is touched when the common checks
            ' fail.
            If Not enuRetour.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            ' Activation de l'Application
            My.Component.ApplicationManager.Activate()

            ' Ouverture du document à traiter
            enuRetour = My.Component.PreTest.GetDocument(Me.Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), CType(Me.Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The path is built the same way as in Init, from the working folder and
            ' File_DestinationName_1, so it points at the copy made there.
            If enuRetour.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            ' Modèle de document
            ' Vérification que le document actif est ok
            enuRetour = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            ' Makes sure the document returned above is the active one before its bookmarks are
            ' inspected.
            If enuRetour.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

            ' Vérification du bookmark
            ReDim def_bookmark(0)
            ' The template must contain the bookmark "e01". To require more bookmarks, enlarge the
            ' ReDim and fill the extra slots.
            def_bookmark(0) = "e01"

            ' Vérification que document contient le bookmark
            enuRetour = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, def_bookmark)
            ' A missing bookmark returns IsBookmarkOK's state and skips MyBase.PreTest.
            If enuRetour.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuRetour
            End If

        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch e As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                  Me.GetType.ToString, e) With {.ErrorNumber = enuExceptionNumber.AU3x4407_PreTest_Error}
        Finally

            ' Nettoyage
            oDocument = Nothing

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Etape de Testcomplet
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        ' Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' On success the order is: restore the document settings while the working file is
            ' open, close and save that file, close other files, restore the application settings,
            ' then close everything left in both project folders.
            Dim enuRetour As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes
            enuRetour = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not enuRetour.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Only the None state triggers the folder close before returning, and a failed
                ' close replaces None with its own state. Any other non-Ok state is returned at
                ' once without closing anything.
                If enuRetour.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    ' Fermeture des fichiers du projet Jalralor
                    Dim enuRetourFermeture As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If Not enuRetourFermeture.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuRetourFermeture
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the CommonTasks state even after a successful close, so the caller still
                ' sees None.
                Return enuRetour
            End If

            ' Restauration des paramètres du modèle de document
            My.Component.TestComplete.RestoreParamDocument(Me.pioUserParameters)

            ' Fermeture du fichier de travail en sauvegardant
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, My.Component.TestComplete.enuSave.Save)

            ' Fermeture des autres fichiers possiblement ouverts
            enuRetour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' If other files cannot be closed, the application settings are not restored and the
            ' project folders are not closed.
            If Not enuRetour.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuRetour
            End If

            ' Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(Me.pioUserParameters)

            ' Fermeture des fichiers du projet Jalralor
            enuRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            ' Both the working folder and the template folder are passed, matching the two folders
            ' Init copied into.
            If Not enuRetour.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuRetour
            End If

        Catch eApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch e As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                                  Me.GetType.ToString, e) With {.ErrorNumber = enuExceptionNumber.AU3x4407_TestComplete_Error}

        End Try

        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every restore and close step has returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
#End Region
