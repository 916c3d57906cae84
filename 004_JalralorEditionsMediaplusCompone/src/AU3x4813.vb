' Sets up and checks a Word exercise, then tears it down. PreInit checks that the application is
' installed, empties the template folder and keeps the user's application settings in
' pioUserParameters. Init copies the exercise file, opens it maximized in Word and saves the
' document settings. PreTest runs a chain of checks on the opened copy and returns the first state
' that is not Ok. TestComplete restores the settings kept in pioUserParameters and closes every
' file involved, so PreInit has to run before Init and TestComplete.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports MSWord = Microsoft.Office.Interop.Word

''' <summary>
''' Each overridden phase logs entry and exit with TraceHelp. A WindowsApplicationException is
''' rethrown unchanged, and any other exception is wrapped with this class's error number, logged
''' and thrown.
''' </summary>
Friend Class AU3x4813
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Declaration des Variables"

    ''' <summary>
    ''' Only assigned in PreInit. Init, then TestComplete, pass it to the save and restore helpers,
    ''' so it is Nothing if PreInit has not run.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Enumaration des CodeErr"
    ''' <summary>
    ''' Numbers count up by one from the first value, so Init_Error is 2022005, TestComplete_Error
    ''' is 2022009, CountSection813Ok_Error is 2022010 and NoColumns_Error is 2022011. The blank
    ''' line does not break the count.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4813_PreInit_Error = 2022004
        AU3x4813_Init_Error
        AU3x4813_InitComplete_Error
        AU3x4813_PreTest_Error
        AU3x4813_Test_Error
        AU3x4813_TestComplete_Error

        AU3x4813_CountSection813Ok_Error
        AU3x4813_NoColumns_Error
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'IMPORTANT : Le Guid doit être unique et propre à chaque assignedUnit

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name for code that goes through this class. Both
    ''' accessors read and write pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Fonctions"

#Region "PreInit"
    ''' <summary>
    ''' Returns the installation check's state as soon as it is not Ok, before any folder is emptied
    ''' or any setting is saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim PreInitState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            PreInitState = My.Component.PreInit.isApplicationInstalled(Resources)
            If PreInitState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInitState
            End If

            ' Clears the template folder before Init copies files into it again.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' The settings kept here are restored in TestComplete by RestoreParamDocument and
            ' RestoreParamApplication.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ExWA As WindowsApplicationException
            ' The trace is closed before the exception leaves, so each DebutTrace has a matching
            ' FinTrace on every exit path.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' The original exception is passed as the inner exception, so its details stay
            ' available behind the phase-specific error number.
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4813_PreInit_Error

            Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw WAEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' The copy is opened from FolderInfosSource.DestinationFolder, which is Paths(Resources).
    ''' PreTest later looks the document up at that same folder and file name.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim docWorkingFile As MSWord.Document = Nothing
        Dim FolderInfosSource As FolderInfos

        Dim FileInfosEnConnaissance As FileInfos

        Dim folderInfosDestination As FolderInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            FolderInfosSource = New FolderInfos
            FolderInfosSource.SourceFolder = Paths.SourceFilePath
            FolderInfosSource.DestinationFolder = Paths(Resources)


            ' One entry maps the resource File_SourceName_1 to File_DestinationName_1, so the copy
            ' is renamed on the way into Paths(Resources).
            FileInfosEnConnaissance = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosSource.FileInfosList.Add(FileInfosEnConnaissance)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfosSource)

            ' The second copy uses the same source folder but targets the template folder emptied
            ' in PreInit, and no file entries are added to its list.
            folderInfosDestination = New FolderInfos
            folderInfosDestination.SourceFolder = Paths.SourceFilePath
            folderInfosDestination.DestinationFolder = Paths.FullTemplatePath(Resources)

            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosDestination)

            'Déclaration des objets Word source et destinations
            With My.Component.ApplicationManager.Application.Documents
                'Ouverture du fichier source
                docWorkingFile = .Open( _
                    IO.Path.GetFullPath(IO.Path.Combine(FolderInfosSource.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            End With

            docWorkingFile.Activate()

            If Not docWorkingFile Is Nothing Then
                ' Maximizes the active window, which is the opened document once Activate has run.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSWord.WdWindowState.wdWindowStateMaximize
            End If

            'Sauvegarde des parametres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)

            'Tache communes aux init des packs
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch WAex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAEx.ErrorNumber = enuExceptionNumber.AU3x4813_Init_Error

            Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAEx
        Finally
            ' Only the local references are cleared. The document itself stays open in Word for
            ' the later phases and is closed in TestComplete.
            FolderInfosSource = Nothing
            FileInfosEnConnaissance = Nothing
            folderInfosDestination = Nothing
            docWorkingFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Only reached when every step succeeded; each failure path throws instead.
        Return MyBase.Init

    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Each check runs only if the one before it returned Ok. The first non-Ok state, for example a
    ''' dialog asking the user to start again, is returned to the caller as is.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim PreTestState As AssignedUnit.ReadyState
        Dim docWorkingFile As MSWord.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            PreTestState = My.Component.PreTest.CommonTasks(Resources)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            My.Component.ApplicationManager.Activate()

            ' Looks up the working copy at the same path Init opened, Paths(Resources) combined
            ' with File_DestinationName_1. docWorkingFile is passed on to every later check.
            PreTestState = My.Component.PreTest.GetDocument(Resources, docWorkingFile, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            PreTestState = My.Component.PreTest.IsDocumentActive(Resources, docWorkingFile)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            ' Two bookmark names are fixed, and the other four come from resources. All six are
            ' checked on the working copy in one call.
            Dim NameBookmark() As String = New String() {"s01", "s02", Resources.GetStringValue("Var_NameBookmark"), _
                            Resources.GetStringValue("Var_NameBookmark1"), _
                            Resources.GetStringValue("Var_NameBookmark2"), _
                            Resources.GetStringValue("Var_NameBookmark3")}

            PreTestState = My.Component.PreTest.IsBookmarkOK(Resources, docWorkingFile, NameBookmark)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            ' Verif 813
            PreTestState = Me.CountSection813Ok(Resources, docWorkingFile, 2)
            ' The document must have at least two sections. With one section the warning state
            ' from CountSection813Ok is returned, and the page count is never checked.
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestState
            End If

            PreTestState = My.Component.PreTest.CountPagesOk(Resources, docWorkingFile, 6)
            If PreTestState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTestState
            End If

        Catch ExWA As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4813_PreTest_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            docWorkingFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "CountSection813Ok"
    ''' <summary>
    ''' Returns Ok when oDocument has at least iCountSection sections. Otherwise it returns
    ''' ShowDialogAndStartAgain together with a warning box built from the resources
    ''' General_Message_D and MessageBox_Title_Warning.
    ''' </summary>
    Private Function CountSection813Ok(ByVal resources As ResourceManager, _
                           ByVal oDocument As MSWord.Document, _
                           ByVal iCountSection As Integer _
                           ) As AssignedUnit.ReadyState
        Dim PointState As AssignedUnit.ReadyState
        Dim oMessageBox As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "CountSection813Ok")
        'Vérifie le nombre de section du document

        Try
            ' The comparison is strict. With iCountSection 2, a document with 1 section gets the
            ' warning, while one with 2 or 3 sections gets Ok.
            If oDocument.Sections.Count < iCountSection Then
                oMessageBox = New MessageBoxContent()
                With oMessageBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                Trace.TraceInformation("Retour Nombre de section: ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString, "CountSection813Ok", "ShowDialogAndStartAgain")
                ' The message box travels inside the returned state, so showing it is left to
                ' whoever receives the state.
                PointState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)

            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "CountSection813Ok", "Ok")
                PointState = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CountSection813Ok")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountSection813Ok du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4813_CountSection813Ok_Error

            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "CountSection813Ok")
            Throw oEx
        End Try

        Return PointState

    End Function
#End Region

#Region "NoColumns"
    ''' <summary>
    ''' Returns False only when all three conditions hold: the range's page setup has more than one
    ''' text column, the range text starts with a form feed, and the range spans exactly two
    ''' sections. Any single mismatch returns True.
    ''' </summary>
    Private Function NoColumns(ByVal oRange As MSWord.Range) As Boolean
        Dim oMessageBox As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "NoColumns")
        'Vérifie si le document ne contient aucune colonne

        Try
            ' The conditions are tested in order. When the column count is not 1 and the range
            ' text is empty, Substring(0, 1) throws, and the error is wrapped with
            ' NoColumns_Error. For example, a range with two columns, leading form-feed text and
            ' three sections returns True at the third test.
            If oRange.PageSetup.TextColumns.Count = 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "NoColumns", "True")
                NoColumns = True
            ElseIf oRange.Text.Substring(0, 1) <> ControlChars.FormFeed Then
                TraceHelp.FinTrace(Me.GetType.ToString, "NoColumns", "True")
                NoColumns = True
            ElseIf oRange.Sections.Count <> 2 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "NoColumns", "True")
                NoColumns = True
            Else
                TraceHelp.FinTrace(Me.GetType.ToString, "NoColumns", "False")
                NoColumns = False
            End If
        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "NoColumns")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NoColumns du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4813_NoColumns_Error

            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "NoColumns")
            Throw oEx
        End Try

    End Function
#End Region


#Region "TestComplete"
    ''' <summary>
    ''' A non-Ok state from the common tasks is returned at once. When that state is None, the
    ''' folders are also closed first, and a failure there is returned in place of the original
    ''' state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim TestCompleteState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            TestCompleteState = My.Component.TestComplete.CommonTasks(Resources)
            If TestCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If TestCompleteState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Closes every file open in the working folder and the template folder, using
                    ' the same two paths as the normal exit path below.
                    Dim CancelReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If CancelReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CancelReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteState
            End If

            'Restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

            'Fermeture du fichier de résultats
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermeture des documents oubliés ouverts
            TestCompleteState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document settings are restored while the working file is still open. Application
            ' settings are restored only after the other documents have closed.
            If TestCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteState
            End If

            'Restauration des paramètres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Last cleanup step. Its state is returned only when it is not Ok, otherwise the base
            ' class result is returned.
            TestCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)

            If TestCompleteState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestCompleteState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4813_TestComplete_Error

            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete

    End Function
#End Region

#End Region

End Class
