' Drives one Word test unit through the lifecycle hooks of its base manager. PreInit checks that
' the application is installed, empties the template folder, runs shared setup and saves the
' user's application parameters. Init copies a source file into that folder, opens a new maximized
' Word document and saves document parameters. PreTest brings Word to the front. TestComplete
' restores both parameter sets, closes files in a fixed order, quits Word and removes the copied
' file from the recent-files registry list. pioUserParameters carries state from PreInit into Init
' and TestComplete, so PreInit must run first.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports System.IO
Imports System.Diagnostics
Imports System.ComponentModel


Imports Microsoft.Office.Core
Imports System.Windows.Forms

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager


''' -----------------------------------------------------------------------------
''' Project	 : Components
''' Class	 : AssignedUnits.AU3x4411
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' 	Composant de test du Framework
''' </summary>
''' -----------------------------------------------------------------------------
Friend Class AU3x4411
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Set only by PreInit step 9, then read by Init (SaveParamDocument) and TestComplete
    ''' (RestoreParamDocument, RestoreParamApplication); it stays Nothing if PreInit returned early
    ''' or failed before step 9.
    ''' </summary>
    Private pioUserParameters As tools.UserParameters

    ''' <summary>
    ''' Supplies SourceFilePath and FullTemplatePath(Resources), which PreInit, Init and
    ''' TestComplete all use, so every hook works against the same folders.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property


#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise les actions et initialisations avant l'appel à la méthode Init()
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début du trace
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Receives the installation check result, which decides whether the rest of PreInit runs
        ' at all.
        Dim oState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' 1 - On test si l'application est disponible
            oState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any state other than Ok is returned as is: the folder is left untouched, parameters
            ' are not saved and MyBase.PreInit is not called.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oState
            End If

            ' 2 - vidage du dossier complet
            FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' 3 - Appel des traitements communs communs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' 9 - Sauvegarde des paramètres
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ExpManager As WindowsApplicationException
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw re-raises the original WindowsApplicationException with its stack, so
            ' errors already wrapped lower down are not wrapped twice.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' whose message names the concrete class, so callers only need to catch one type.
            Dim NewExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' PreInit failures carry 2021558, the first value of enuExceptionNumber.
            NewExp.ErrorNumber = enuExceptionNumber.AU3x4411_PreInit_Error
            Trace.TraceError("Error : " & NewExp.ToString)
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewExp
        End Try

        ' Fin du trace
        tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' 10 - Appel du base
        Return MyBase.PreInit()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise les actions et initialisations avant la sequence de tests
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Début du trace
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' The copy description pairs the source folder with the template folder that PreInit
        ' emptied, so after the copy that folder holds only this run's file.
        Dim oCopyfolder As FolderInfos
        Dim oFileInfos As FileInfos
        Dim document As Microsoft.Office.Interop.Word.Document
        Try
            Try
                oCopyfolder = New FolderInfos
                oCopyfolder.SourceFolder = Paths.SourceFilePath
                oCopyfolder.DestinationFolder = Paths.FullTemplatePath(Resources)

                ' Both file names come from resource keys, through a cast to the V1
                ' ResourceManager to reach GetStringValue; File_DestinationName_1 is read again in
                ' TestComplete to build the registry path, so both uses must stay on the same key.
                oFileInfos = New FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), _
                      CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
                oCopyfolder.FileInfosList.Add(oFileInfos)

                ' The copy runs before Word is touched, so a missing source file fails Init before
                ' any document is created.
                FileSystem.FileCopy(oCopyfolder)

                Dim datas As Microsoft.Office.Interop.Word.Documents = My.Component.ApplicationManager.Application.Documents

                ' Documents.Add with no arguments opens a new blank document in the running Word
                ' instance held by ApplicationManager.
                document = datas.Add()
                ' Activating the new document makes ActiveWindow refer to its window, which is the
                ' window maximized below.
                document.Activate()

                If Not document Is Nothing Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If

                ' 9 - Sauvegarde des paramètres
                My.Component.Init.SaveParamDocument(pioUserParameters)

                ' 10 - Tâches finales
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch ExpManager As WindowsApplicationException
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                ' Already wrapped errors are re-raised unchanged, after closing the Init trace.
                Throw
            Catch ex As Exception
                ' Other failures are wrapped with number 2021559 and logged with Trace.TraceError
                ' before being thrown.
                Dim NewExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                NewExp.ErrorNumber = enuExceptionNumber.AU3x4411_Init_Error
                Trace.TraceError("Error : " & NewExp.ToString)
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw NewExp
            End Try

        Finally
            ' The Finally runs on success and on failure and only clears the local references; the
            ' Word document itself stays open for the test run.
            oCopyfolder = Nothing
            oFileInfos = Nothing
            document = Nothing
        End Try

        ' Fin du trace 
        tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' MyBase.Init is reached only when copying, opening and saving parameters all succeeded.
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise les actions après le Init, si nécessaire
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Début du trace
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        ' The Try block is empty, so on this path InitComplete only traces and then calls
        ' MyBase.InitComplete; the catch branches would use number 2021560.
        Try

        Catch ExpManager As WindowsApplicationException
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim NewExp As WindowsApplicationException
            NewExp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewExp.ErrorNumber = enuExceptionNumber.AU3x4411_InitComplete_Error
            Trace.TraceError("Error : " & NewExp.ToString)
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewExp
        End Try

        ' Fin du trace
        tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise les actions et initialisations avant l'appel à la méthode Test()
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Début du trace
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim oState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        Try
            ' 1 - Appel des traitements communs
            oState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state from the shared pre-test tasks is returned at once, so Word is not
            ' activated and MyBase.PreTest is not called.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Brings the Word instance to the front before the tests run against it.
            My.Component.ApplicationManager.Activate()

        Catch ExpManager As WindowsApplicationException
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim NewExp As WindowsApplicationException
            NewExp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ' PreTest failures carry 2021561 (2021558 plus 3).
            NewExp.ErrorNumber = enuExceptionNumber.AU3x4411_PreTest_Error
            Trace.TraceError("Error : " & NewExp.ToString)
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewExp
        Finally
            document = Nothing
        End Try
        ' Fin du trace
        tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Réalise les actions et initialisations lorsque toutes les méthodes Test() ont été
    ''' executées.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Début du trace
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim oState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' 1 - Appel des traitements communs
            oState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok state from the shared tasks stops the normal cleanup; parameters are not
            ' restored and Word is not quit on this path.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None is handled apart from other states: the plugin and working folders are
                ' still cleared of open files before returning.
                If oState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' cas ou erreur mais nécessité d'exécuter les tâches suivantes
                    ' Fermeture de tous les fichiers du dossier Plugin et du dossier working
                    Dim oCloseState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    ' If that forced close fails, its state is returned in place of the original
                    ' one. If it succeeds, the original None is still returned, for example
                    ' CommonTasks returns None and the close returns Ok, and the result is None.
                    If oCloseState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Fin du trace
                        tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Every non-Ok result of CommonTasks leaves here without calling
                ' MyBase.TestComplete.
                Return oState
            End If

            ' 2 - Restauration des paramètres du Document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' 3 - Fermeture du fichier working
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' 4 - Fermeture des nouveaux fichiers ouverts au cours du test
            My.Component.TestComplete.CloseNewFiles()

            ' 5 - Fermeture des autres fichiers ouverts
            ' Fermeture de tous les fichiers ouverts sauf ceux du dossier Plugin et ceux du dossier working
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The order matters: document parameters are restored while the working file is still
            ' open, then the working file (index 1), then new files, then all other files are
            ' closed. A failure here returns before application parameters are restored and before
            ' Word is quit.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' 7 - Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' 8 - Fermeture de tous les fichiers du dossier Plugin et du dossier working
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Application parameters are restored before the final close, and a failed close
            ' returns early with Word still running.
            If oState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Fin du trace
                tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oState
            End If

            ' 9 - Fermeture de l'application
            My.Component.ApplicationManager.QuitApplication()
            ' After Word quits, this removes the recent-files registry entries that point at the
            ' copied file. The path is FullTemplatePath plus "\" plus the File_DestinationName_1
            ' value, for example folder C:\T and name a.docx give "C:\T\a.docx".
            DeleteRecentDocument("Software\Microsoft\Office\12.0\Word\File MRU", Paths.FullTemplatePath(Resources) & "\" & CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))

        Catch ExpManager As WindowsApplicationException
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim NewExp As WindowsApplicationException
            NewExp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' TestComplete failures carry 2021563, the last value of enuExceptionNumber.
            NewExp.ErrorNumber = enuExceptionNumber.AU3x4411_TestComplete_Error
            Trace.TraceError("Error : " & NewExp.ToString)
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewExp
        End Try
        ' Fin du trace
        tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Opens the HKCU subkey for writing and deletes each value whose string data contains
    ''' DocumentToDelete, ignoring case. Any exception is caught and logged as a warning, including
    ''' the NullReferenceException when OpenSubKey returns Nothing for a missing key, so cleanup
    ''' problems never fail TestComplete.
    ''' </summary>
    Private Sub DeleteRecentDocument(ByVal SubKey As String, ByVal DocumentToDelete As String)
        Dim sValueName As String ' Name of the child
        Dim objSetting As Microsoft.Win32.RegistryKey
        Dim sTempString As String = ""

        ' Début du trace
        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "DeleteRecentDocument")


        Try
            ' Edit the Windows Registry. Open the Key.
            objSetting = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey, True)

            ' Loop through the child Registry Keys.
            For Each sValueName In objSetting.GetValueNames
                ' Get the setting
                sTempString = objSetting.GetValue(sValueName).ToString
                ' Both sides are lowercased and compared as a substring, so an entry that wraps
                ' the path in extra text still matches. A path that is a prefix of another also
                ' matches: "C:\T\a.doc" is found inside "C:\T\a.docx".
                If sTempString.ToLower.Contains(DocumentToDelete.ToLower) Then
                    ' Deleting inside the loop is allowed because GetValueNames returned an array
                    ' copy of the names before the loop started.
                    objSetting.DeleteValue(sValueName)
                End If
            Next
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteRecentDocument", "Ok")
            ' Success is traced through both TraceHelp and Trace.TraceInformation.
            Trace.TraceInformation("Ok")
        Catch ex As Exception
            ' Fin du trace
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "DeleteRecentDocument", "Error Suppression clée fichier récent")
            ' Only a warning is written and nothing is thrown, so the caller goes on to
            ' MyBase.TestComplete.
            Trace.TraceWarning("Error Suppression clée fichier récent")
        Finally
            ' The key handle is closed in Finally, so it is released on both the success path and
            ' the error path.
            If objSetting IsNot Nothing Then objSetting.Close()
            objSetting = Nothing
        End Try

    End Sub

#Region "Enuméré des exceptions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Enuméré des erreurs de l'Assigned Unit
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Enum enuExceptionNumber As Integer
        ' Erreurs pratiques
        AU3x4411_PreInit_Error = 2021558
        ''' <summary>
        ''' The remaining members take consecutive values: Init_Error 2021559, InitComplete_Error
        ''' 2021560, PreTest_Error 2021561, Test_Error 2021562 and TestComplete_Error 2021563.
        ''' </summary>
        AU3x4411_Init_Error
        AU3x4411_InitComplete_Error
        AU3x4411_PreTest_Error
        AU3x4411_Test_Error
        AU3x4411_TestComplete_Error
    End Enum

#End Region

End Class
