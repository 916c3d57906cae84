' Runs one Word exercise through the base manager's lifecycle: PreInit, Init, PreTest and
' TestComplete, each returning a ReadyState. PreInit checks the application, empties the template
' folder, runs common setup and saves the user's application settings into pioUserParameters. Init
' copies the working document into the working and template folders, opens it in Word and applies
' document settings. PreTest checks that the document is present and active and that its bookmarks
' are in place; TestComplete restores settings and closes files. Each phase traces its entry and
' exit, and wraps any unexpected exception in a WindowsApplicationException that carries a
' phase-specific error number.
#Region " Imports "
Imports Jalralor.Editions.Common.Exceptions

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Microsoft.Office.Interop.Word
#End Region

''' <summary>
''' Every overridden phase ends by returning the base implementation's result, but only when all of
''' its own steps succeed.
''' </summary>
Class AU3x4808
    Inherits AssignedUnit.Manager

#Region " Propriétés "

    ''' <summary>
    ''' The identifier is parsed from a setting string on each read, so a malformed setting makes
    ''' New Guid throw a FormatException here.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid(My.Settings.AU3x4808)
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. CType passes Nothing through, but throws
    ''' InvalidCastException if the field holds an object of another type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Variables "

    ' variables ou constantes propres à l'AU
    Private pioUserParameters As AssignedUnits.Tools.UserParameters

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Error numbers run consecutively from the first value: PreInit 2021897, Init 2021898,
    ''' InitComplete 2021899, PreTest 2021900, Test 2021901, TestComplete 2021902.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4808_PreInit_Error = 2021897
        AU3x4808_Init_Error
        AU3x4808_InitComplete_Error
        AU3x4808_PreTest_Error
        AU3x4808_Test_Error
        AU3x4808_TestComplete_Error
    End Enum
#End Region

#Region " Déroulement "

    ''' <summary>
    ''' Returns the installation check's result as soon as it is not Ok; otherwise it prepares
    ''' folders and settings and then defers to the base class.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colResult As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            ' Est ce que l'application est installée et correctement configurée ?
            colResult = My.Component.PreInit.isApplicationInstalled(Resources)
            ' The early return skips the folder cleanup and the settings save, so
            ' pioUserParameters is left untouched.
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

            ' On nettoie le répertoire cible
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'Vérifier ou Créer les clés de registres nécessaires pour les composants de l'Ao
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des paramètres utilisateurs de l'application
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch exAppEx As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown with a bare Throw,
            ' which keeps its original stack trace and error number.
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exGlobal As System.Exception
            ' Any other exception is wrapped with the class name and the PreInit error number. It
            ' is logged through Trace.TraceError before the trace exit is written and the wrapper
            ' is thrown.
            Dim exAppEx As WindowsApplicationException
            exAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exGlobal)
            exAppEx.ErrorNumber = enuExceptionNumber.AU3x4808_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & exAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Opens the exercise document and leaves it open in Word, because PreTest later looks it up by
    ''' the same working-folder path.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofiSourceFiles As Client.Plugin.Base.Component.FileInfos
        Dim ofoSources As Client.Plugin.Base.Component.FolderInfos
        Dim ofoTemplates As Client.Plugin.Base.Component.FolderInfos
        Dim oDocument As Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            ' Copie du document de travail dans le répertoire de travail
            ofoSources = New Client.Plugin.Base.Component.FolderInfos
            ofoSources.SourceFolder = Me.Paths.SourceFilePath
            ' The Paths default indexer, given the resources, yields the working folder. PreTest
            ' and TestComplete build their paths from this same value.
            ofoSources.DestinationFolder = Me.Paths(Me.Resources)

            ' A single file pair is registered: the source file name and the destination file name
            ' both come from resources, so the copy can rename the file.
            ofiSourceFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                                        Resources.GetStringValue("File_DestinationName_1"))
            ofoSources.FileInfosList.Add(ofiSourceFiles)

            Client.Plugin.Base.Component.FileSystem.FileCopy(ofoSources)

            ' Copie du document de travail dans le répertoire des templates
            ofoTemplates = New Client.Plugin.Base.Component.FolderInfos
            ' The template copy reads from the same source folder but targets the folder that
            ' PreInit emptied.
            ofoTemplates.SourceFolder = Me.Paths.SourceFilePath
            ofoTemplates.DestinationFolder = Me.Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(ofoTemplates)

            ' ouverture 
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(IO.Path.GetFullPath(IO.Path.Combine(ofoSources.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()

            ' on réaffiche la fenetre WORD 
            If oDocument IsNot Nothing Then
                ' Puts Word's active window back into the normal state so that the opened document
                ' is visible to the user.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateNormal
            End If

            ' Modifier les paramètres juste après l'init 
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' traitements à effectuer juste avant l'utilisation 
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch exAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exGlobal As System.Exception
            Dim exAppEx As WindowsApplicationException
            exAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exGlobal)
            exAppEx.ErrorNumber = enuExceptionNumber.AU3x4808_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & exAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exAppEx
        Finally
            ' Only the local references are cleared; the document itself is not closed.
            ofoSources = Nothing
            ofiSourceFiles = Nothing
            ofoTemplates = Nothing
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first result that is not Ok. The base
    ''' result is returned only when all four checks pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocument As Document = Nothing
        Dim arBookmarks() As String


        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            ' If the common checks fail, the document lookup below is never attempted.
            colResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

            ' => Activate l'application
            My.Component.ApplicationManager.Activate()

            ' => Récupérer le document d'entrainement
            colResult = My.Component.PreTest.GetDocument(Me.Resources, oDocument, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetDocument fills oDocument through its argument, and the next two checks use that
            ' reference.
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

            ' Vérifier que le document est actif
            colResult = My.Component.PreTest.IsDocumentActive(Me.Resources, oDocument)
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

            ' => Vérifier que le signet est correctement posé
            arBookmarks = New String() {"e01", "s01", "t01"}
            ' All three bookmark names are passed together in a single call; any result other than
            ' Ok stops the pre-test.
            colResult = My.Component.PreTest.IsBookmarkOK(Me.Resources, oDocument, arBookmarks)
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

        Catch exAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exGlobal As System.Exception
            Dim exAppEx As WindowsApplicationException
            exAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exGlobal)
            exAppEx.ErrorNumber = enuExceptionNumber.AU3x4808_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & exAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exAppEx
        Finally
            ' Clearing the reference does not close the document, so it stays open for the test
            ' itself.
            oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Restores the document settings, closes the working file and the other documents, restores
    ''' the application settings, and finally closes whatever is still open from the working and
    ''' template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim colCloseResult As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Try
            colResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A failed common check skips every restore step. Only the None state still triggers
            ' the folder close; any other state is returned straight away.
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The folder close result wins only when it is not Ok. For example, if CommonTasks
                ' returns None and the close returns Ok, the method returns None.
                If colResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    colCloseResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
                    If colCloseResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                        Return colCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

            ' Restaurer les paramètres utilisateur avant de quitter
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            ' On ferme le document si il a été créé
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' On ferme tous les documents
            colResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here skips the application settings restore and the final folder close.
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

            ' Restaurer les paramètres utilisateur avant de quitter
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' The folder close runs after the application settings are restored, using the same
            ' two folders as in the None branch above.
            colResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.FullTemplatePath(Resources), Resources)
            If colResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
                Return colResult
            End If

        Catch exAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch exGlobal As System.Exception
            Dim exAppEx As WindowsApplicationException
            exAppEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exGlobal)
            exAppEx.ErrorNumber = enuExceptionNumber.AU3x4808_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & exAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw exAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodInfo.GetCurrentMethod.Name)

        ' The base result is reached only when every close step has reported Ok.
        Return MyBase.TestComplete()

    End Function


#End Region

End Class
