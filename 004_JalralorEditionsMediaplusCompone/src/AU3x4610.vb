' Drives one Word-based assigned unit through the base Manager's lifecycle phases. PreInit checks
' that the application is installed, empties the template folder and captures the user's
' parameters. Init copies the source document and templates into working folders, then opens and
' maximizes the copy. InitComplete sets the view and saves, PreTest checks the document, a
' bookmark and its shapes, and TestComplete restores the parameters and closes the working files.
' The parameters captured in PreInit are held in pioUserParameters and read by Init and
' TestComplete, so PreInit must run first. Each phase returns a helper's non-OK ReadyState early,
' otherwise defers to the base implementation, and wraps unexpected exceptions with a
' phase-specific error number.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports MSWord = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Friend Class AU3x4610
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enums"
    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException, one per lifecycle phase, so a
    ''' logged failure can be traced to the phase that raised it; the values are consecutive,
    ''' starting at 2021726.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU3x4610_PreInit_Error = 2021726
        AU3x4610_Init_Error = 2021727
        AU3x4610_InitComplete_Error = 2021728
        AU3x4610_PreTest_Error = 2021729
        AU3x4610_Test_Error = 2021730
        AU3x4610_TestComplete_Error = 2021731
    End Enum
#End Region

#Region "Champs privés"

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' User parameters stored by PreInit; Init passes them to SaveParamDocument and TestComplete
    ''' hands them to both restore calls, so the field stays Nothing if PreInit fails before storing
    ''' it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a property over pioPaths; Paths(Resources) is used as the
    ''' working-document folder and FullTemplatePath(Resources) as the template folder in every
    ''' phase.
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


#Region "Implémentation des méthodes de base"

#Region "PreInit"

    ''' <summary>
    ''' Returns the installation check's state unchanged, before touching the file system, when the
    ''' application is not installed. Otherwise it empties the template folder so files from an
    ''' earlier run cannot linger, runs the shared preparation for the application process and
    ''' stores the user parameters. Only after all of that succeeds does the base PreInit supply the
    ''' result.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            Dim ReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            'Nettoyage du dossier de traitement
            Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Must complete before Init and TestComplete, which both read this field.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type pass through untouched so their own error
            ' number survives; any other exception is wrapped below with the PreInit number.
            ' FinTrace is called on every exit path so each DebutTrace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4610_PreInit_Error

            Trace.TraceError("Error : " & oEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the working folder
    ''' under the name File_DestinationName_1, copies from the source folder into the template
    ''' folder, and then opens the copied document in Word.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim Document As MSWord.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim SourceFile As FolderInfos
        Dim SourceTemplate As FolderInfos
        Dim Info_SourceName_1 As Base.Component.FileInfos
        Try
            SourceFile = New FolderInfos
            SourceFile.SourceFolder = Paths.SourceFilePath
            SourceFile.DestinationFolder = Paths(Resources)
            Info_SourceName_1 = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            SourceFile.FileInfosList.Add(Info_SourceName_1)

            Base.Component.FileSystem.FileCopy(SourceFile)

            SourceTemplate = New FolderInfos
            SourceTemplate.SourceFolder = Paths.SourceFilePath
            SourceTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
            Base.Component.FileSystem.FileCopy(SourceTemplate)

            ' The path is rebuilt from the same destination folder and name used for the copy, so
            ' Word opens the working copy and not the source file.
            Document = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(SourceFile.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            'Active le document
            Document.Activate()
            If Document IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSWord.WdWindowState.wdWindowStateMaximize
            End If

            ' Receives the parameters captured in PreInit, so this step depends on PreInit having
            ' completed.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4610_Init_Error

            Trace.TraceError("Error : " & oEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oEx

        Finally
            ' Runs on every path, including a rethrow; clearing these locals releases the
            ' references, while the document stays open in Word for PreTest to find by path.
            SourceFile = Nothing
            Info_SourceName_1 = Nothing
            SourceTemplate = Nothing
            Document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Only when at least one document is open does this switch the active window to print layout
    ''' with picture placeholders hidden and save the document. The spelling and grammar display
    ''' flags are then turned off on the active document.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try


            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = MSWord.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False


        Catch eEc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            ' The message text is the same as Init's; only the InitComplete error number tells the
            ' two failures apart.
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(),
                                                  ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4610_InitComplete_Error

            Trace.TraceError("Error : " & oEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-OK state without calling the base
    ''' PreTest. The order is the shared checks, activation of the application, finding the working
    ''' document at the path Init opened, whether that document is active, whether bookmark e01
    ''' exists, and the shapes check.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim Document As MSWord.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            'Vérifications génériques du pré test
            Dim ReadyState As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            'Active l'application
            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.GetDocument(Resources, Document, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            'Vérifie que le document est bien actif
            ReadyState = My.Component.PreTest.IsDocumentActive(Resources, Document)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Bookmark names the working document must contain; each name added here is added to
            ' the check.
            Dim Bookmarks_1 As String() = New String() {"e01"}
            ReadyState = My.Component.PreTest.IsBookmarkOK(Resources, Document, Bookmarks_1)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.isShapesOk(Resources, Document)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

        Catch eEc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(),
                                                  ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4610_PreTest_Error

            Trace.TraceError("Error : " & oEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oEx
        Finally
            Document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' When the shared end-of-test check is not OK, only a None state triggers closing every file
    ''' in the working and template folders. A failure of that close is returned in place of the
    ''' original state; otherwise the original state is returned. On OK, document parameters are
    ''' restored before the working file is closed, and application parameters are restored before
    ''' the final folder sweep. Each step that returns a state returns early on failure.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            'Vérification génériques de la fin du test
            Dim ReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                'Ferme tous les documents de travail en NoSave
                If ReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim CloseState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If CloseState.ReadyState <> ReadyState.EnuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return CloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ReadyState
            Else
                'Restaure les valeurs des parametres utilisateur du document
                My.Component.TestComplete.RestoreParamDocument(pioUserParameters)

                'Ferme tous les documents de travail en NoSave
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return ReadyState
                End If

                My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
                ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                If ReadyState.ReadyState <> ReadyState.EnuReadyState.OK Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return ReadyState
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x4610_TestComplete_Error

            Trace.TraceError("Error : " & oEx.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Moves the active window's view back to the main document body, leaving any header or footer
    ''' view, and moves the selection to the start of its current line.
    ''' </summary>
    Private Sub RestoreView()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "RestoreView")
        My.Component.ApplicationManager.Application.ActiveWindow.View.SeekView = MSWord.WdSeekView.wdSeekMainDocument
        My.Component.ApplicationManager.Application.Selection.HomeKey(MSWord.WdUnits.wdLine)
        TraceHelp.FinTrace(Me.GetType.ToString(), "RestoreView")

    End Sub

#End Region

End Class
