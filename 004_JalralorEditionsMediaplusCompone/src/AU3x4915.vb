' Drives one Word assigned unit through the phases its base manager defines: PreInit, then Init,
' InitComplete, PreTest and finally TestComplete, with each override ending by returning the base
' class result. PreInit checks the application is installed, empties the template folder and
' captures the user's application settings into pioUserParameters. Init copies the exercise file
' into the working folder, opens it maximised and records the document settings. PreTest checks
' that document, and TestComplete closes the files and puts back the user's settings captured
' earlier. Every phase follows the same pattern of tracing, early return on a non-Ok ReadyState,
' and exception wrapping.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Wd = Microsoft.Office.Interop.Word

''' <summary>
''' Every override calls DebutTrace first and FinTrace on each exit path (early return, rethrow,
''' wrapped throw and normal end), so a new return inside any phase needs its own FinTrace to keep
''' the pairs balanced.
''' </summary>
Friend Class AU3x4915
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration"
    'Classe de sauvegarde des paramètres de configuration de l'application.
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase and running from 2022071 to
    ''' 2022076; each Catch block sets only the value for its own phase, so a log entry can be
    ''' traced back to the failing phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Une erreur est survenue durant la phase de pré-initialisation de l'Assigned-Unit (AU3x4915_PreInit_Error)
        ''' </summary>
        AU3x4915_PreInit_Error = 2022071 'Une erreur est survenue durant la phase de pré - initialisation de l'Assigned-Unit
        ''' <summary>
        ''' Une erreur est survenue durant la phase d'initialisation de l'Assigned-Unit (AU3x4915_Init_Error)
        ''' </summary>
        AU3x4915_Init_Error = 2022072 'Une erreur est survenue durant la phase d'initialisation de l'Assigned-Unit
        ''' <summary>
        ''' Une erreur est survenue durant la phase d'initialisation de l'Assigned-Unit (AU3x4915_InitComplete_Error)
        ''' </summary>
        AU3x4915_InitComplete_Error = 2022073 'Une erreur est survenue durant la phase d'initialisation de l'Assigned-Unit
        ''' <summary>
        ''' Une erreur est survenue durant la phase de pré-test de l'Assigned-Unit (AU3x4915_PreTest_Error)
        ''' </summary>
        AU3x4915_PreTest_Error = 2022074 'Une erreur est survenue durant la phase de pré-test de l'Assigned-Unit
        ''' <summary>
        ''' Une erreur est survenue durant la phase de test de l'Assigned-Unit (AU3x4915_Test_Error)
        ''' </summary>
        AU3x4915_Test_Error = 2022075 'Une erreur est survenue durant la phase de test de l'Assigned-Unit
        ''' <summary>
        ''' Une erreur est survenue durant la phase de testcomplete de l'Assigned-Unit (AU3x4915_TestComplete_Error)
        ''' </summary>
        AU3x4915_TestComplete_Error = 2022076 'Une erreur est survenue durant la phase de testcomplete de l'Assigned-Unit
    End Enum

#End Region 'Declaration

#Region "Overridable Property"

    ''' <summary>
    ''' Fixed identifier for this unit; it is rebuilt on each read from the same literal, so
    ''' changing the literal changes the unit's identity.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid("{BB554A1B-E861-451f-9DAC-E4851DA6B9E8}")
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Word component's Paths type, so calls in this class to
    ''' Paths.SourceFilePath, Paths.FullTemplatePath and Paths(Resources) go through this type and
    ''' read and write the pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        'Lecture
        Get
            Return pioPaths
        End Get
        'Ecriture
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region 'Overridable Property

#Region "Overridable Function"
    'Sert à faire avant l'initialisation les vérifications de type pré requis.
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Runs the prerequisite checks in order and stops at the first one that does not report
        ' Ok, returning that state unchanged to the caller.
        DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim filReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            filReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' When the application is not installed, the method returns before the template folder
            ' is emptied and before pioUserParameters is filled, so that field stays as it was.
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return filReadyState
            End If
            ' Clears the template destination before Init copies files into it again.
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' The settings captured here are the only source for SaveParamDocument in Init and for
            ' the two Restore calls in TestComplete.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Exceptions already of type WindowsApplicationException are rethrown by the Catch
            ' above with their own number. Any other exception is wrapped here with the PreInit
            ' number, keeping the original as the inner exception, and is logged through
            ' Trace.TraceError before it is thrown.
            Dim lioWinAppEx As Common.Exceptions.WindowsApplicationException
            lioWinAppEx = New Common.Exceptions.WindowsApplicationException( _
                            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), _
                            ex)
            lioWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4915_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioWinAppEx.ToString)
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lioWinAppEx
        End Try
        ' Reached only when every check returned Ok and no exception occurred; the base PreInit
        ' result then becomes the overall state.
        FinTrace(Me.GetType().ToString(), "PreInit")
        'Retourne l'état général
        Return MyBase.PreInit()
    End Function

    'Prépare les fichiers et ouvre le document de travail.
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing so the Finally block can clear it even if Documents.Open never ran.
        Dim filApp As Wd.Document = Nothing

        DebutTrace(Me.GetType().ToString(), "Init")
        Dim filFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim filFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim filFolderInfos3 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

            ' First copy: one file, named by the File_SourceName_1 resource, goes from the source
            ' folder to the working folder returned by Paths(Resources) and is saved under the
            ' File_DestinationName_1 name.
            filFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            filFolderInfos.SourceFolder = Paths.SourceFilePath
            filFolderInfos.DestinationFolder = Paths(Resources)

            filFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            filFolderInfos.FileInfosList.Add(filFileInfos)
            ' The copy must finish before Documents.Open below, which opens the file at the
            ' destination path.
            FileSystem.FileCopy(filFolderInfos)

            ' Second copy goes to the template folder emptied in PreInit; no FileInfos entry is
            ' added to its list, unlike the first copy.
            filFolderInfos3 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            filFolderInfos3.SourceFolder = Paths.SourceFilePath
            filFolderInfos3.DestinationFolder = Paths.FullTemplatePath(Resources)
            FileSystem.FileCopy(filFolderInfos3)

            ' The path is rebuilt from the same destination folder and File_DestinationName_1
            ' resource used for the copy, so both must stay in step; PreTest builds the same path
            ' again for GetDocument.
            filApp = My.Component.ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(filFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            filApp.Activate()

            ' Maximises the active window, which after Activate above is the window of the
            ' document just opened.
            If Not filApp Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Wd.WdWindowState.wdWindowStateMaximize
            End If

            ' Document settings are stored only once the working document is open and active, and
            ' use the parameters captured in PreInit.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim lioWinAppEx As Common.Exceptions.WindowsApplicationException
            lioWinAppEx = New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                ex)
            lioWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4915_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioWinAppEx.ToString)
            FinTrace(Me.GetType().ToString(), "Init")
            Throw lioWinAppEx
        Finally
            ' Clearing these locals only drops the references held by this method; the Word
            ' document stays open for the later phases.
            filFolderInfos = Nothing
            filFileInfos = Nothing
            filFolderInfos3 = Nothing
            filApp = Nothing
        End Try

        ' As in PreInit, the base result is returned only when the Try block completes without an
        ' exception.
        FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' With no open document, nothing is saved and the view is left as it is, and the phase
            ' still goes on to the base result.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
                ' Turns off the display of nonprinting formatting marks in the active window after
                ' the save.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowAll = False
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim lioWinAppEx As Common.Exceptions.WindowsApplicationException
            lioWinAppEx = New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), _
                ex)
            lioWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4915_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioWinAppEx.ToString)
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw lioWinAppEx
        End Try
        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim filApp As Wd.Document = Nothing
        DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            Dim filReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check below runs only if the one before it returned Ok; the first failing state
            ' is returned as is, and later checks are skipped.
            filReadyState = My.Component.PreTest.CommonTasks(Resources)
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return filReadyState
            End If


            'Démarrage de l'application
            My.Component.ApplicationManager.Activate()

            ' Looks for the working document at the same path Init opened, that is the
            ' Paths(Resources) folder combined with the File_DestinationName_1 resource. The same
            ' filApp variable is then handed to each later check.
            filReadyState = My.Component.PreTest.GetDocument(Resources, filApp, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return filReadyState
            End If

            ' Runs after the application was activated and the document was looked up, so the
            ' remaining checks work on that document.
            filReadyState = My.Component.PreTest.IsDocumentActive(Resources, filApp)
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return filReadyState
            End If

            'Test de la case à cocher
            filReadyState = My.Component.PreTest.IsCheckBoxOK(Resources, filApp, 4)
            ' The check above is called with the literal 4; its result is handled like every other
            ' step, with early return on a non-Ok state.
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return filReadyState
            End If
            ' Only one bookmark name is checked; to require more names, enlarge the array and fill
            ' each index before IsBookmarkOK is called.
            Dim filArrBookmarksName(0) As String
            filArrBookmarksName(0) = "e01"

            'Test des champs nécessaire
            filReadyState = My.Component.PreTest.IsBookmarkOK(Resources, filApp, filArrBookmarksName)
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return filReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Same exception policy as the other phases, with the PreTest error number used when
            ' wrapping.
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim lioWinAppEx As Common.Exceptions.WindowsApplicationException
            lioWinAppEx = New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), _
                ex)
            lioWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4915_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioWinAppEx.ToString)
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lioWinAppEx
        Finally
            ' Drops this method's reference to the document on every exit path, including the
            ' early returns from inside the Try block.
            filApp = Nothing
        End Try

        ' The base PreTest result is returned only after all five checks returned Ok.
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim filReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok result here skips all restore and close steps below. When the state is
            ' None, the method first tries to close files left in the working and template
            ' folders. If that close fails, its state is returned in place of the original one;
            ' otherwise the original CommonTasks state is returned.
            filReadyState = My.Component.TestComplete.CommonTasks(Resources)

            'si plantage de test
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'si TimeOut.
                If filReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Test si un fichier traine. Si oui, le ferme.
                    Dim filCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    ' Uses the same two folders as the final cleanup at the end of the method.
                    filCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If filCloseReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return filCloseReadyState
                    End If
                End If
                ' Reached for any non-Ok state other than None, and for None once the close
                ' attempt has returned Ok.
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return filReadyState
            End If

            'Remet les paramètres de configuration du document de l'utilisateur
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Ferme le fichier qui a servi à la vérification
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Fermeture des fichiers
            filReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreParamApplication and the final folder cleanup,
            ' so in that case the application settings saved in PreInit are not put back. The
            ' document settings were already restored, and the working file was closed before this
            ' step.
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return filReadyState
            End If

            'Remet les paramètres de configuration de l'utilisateur
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'Vérifie si des fichiers traine. Si oui, ferme les fichiers d'jalralor.
            filReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Last sweep over the working and template folders, run after the user's application
            ' settings have been put back.
            If filReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return filReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim lioWinAppEx As Common.Exceptions.WindowsApplicationException
            lioWinAppEx = New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), _
                ex)
            lioWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4915_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & lioWinAppEx.ToString)
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lioWinAppEx
        End Try

        FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Returned only when every close and restore step above completed and each checked state
        ' was Ok.
        Return MyBase.TestComplete()
    End Function
#End Region 'Overridable Function

End Class
