' Runs one graded Word exercise through the base class's phase methods. PreInit checks the
' application and saves the user's settings. Init copies and opens the exercise document, PreTest
' checks that the document is ready to be graded, and Test scores the shape of its single table.
' TestComplete restores the settings and closes the files. The settings captured in PreInit are
' held in pioUserParameters and read again by Init and TestComplete, so PreInit has to run before
' both. Each phase traces its start and end and returns early with a non-Ok ReadyState when a
' check fails; otherwise it hands off to the base implementation.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports System.Windows.Forms

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools

Friend Class AU3x4509
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager


    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Holds the folder locations used by every phase. SourceFilePath is where exercise files come
    ''' from, indexing with Resources gives the working folder, and FullTemplatePath gives the
    ''' template folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the user settings saved in PreInit before the exercise changes anything. Init passes
    ''' them to SaveParamDocument, and TestComplete restores document and application settings from
    ''' them. The field stays Nothing when PreInit returns early after a failed application check.
    ''' </summary>
    Private pioUserParameters As UserParameters


#Region "ExceptionNumber"
    ''' <summary>
    ''' Gives each phase its own error number, set on wrapped exceptions so that a logged failure
    ''' shows which step raised it. The values run consecutively from 2021665.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4509_PreInit_Error = 2021665
        AU3x4509_Init_Error = 2021666
        AU3x4509_InitComplete_Error = 2021667
        AU3x4509_PreTest_Error = 2021668
        AU3x4509_Test_Error = 2021669
        AU3x4509_TestComplete_Error = 2021670
        AU3x4509_isTableOk509_Error = 2021671
    End Enum
#End Region

    ''' <summary>
    ''' Prepares the environment before any file is copied: checks the application, clears the
    ''' template folder, runs the shared setup and captures the user's settings.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim ReadyStateMy As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Returns the check's own state when it is not Ok, so nothing is deleted or saved
            ' while the application is unavailable.
            ReadyStateMy = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If ReadyStateMy.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyStateMy
            End If

            'Suppression des fichiers dans Template
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))

            ' Runs the shared preparation for the application's process after the template folder
            ' has been emptied.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Must complete before Init and TestComplete, which both read pioUserParameters.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), _
                  ex)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw VarNewEx
        End Try
        'On trace la méthode
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' The base result is reached only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise document into the working folder and the template folder, opens and
    ''' maximizes it, then applies the saved document settings.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim VarDocument As Microsoft.Office.Interop.Word.Document = Nothing

        Dim VarFileInfosOne As Client.Plugin.Base.Component.FileInfos
        Dim VarFolderInfosOne, VarFolderInfosTwo As Client.Plugin.Base.Component.FolderInfos
        Try
            'Copie des fichiers
            VarFolderInfosOne = New Client.Plugin.Base.Component.FolderInfos()
            VarFolderInfosOne.SourceFolder = Me.Paths.SourceFilePath
            ' Copies into the same folder where PreTest and TestComplete later look for the
            ' document.
            VarFolderInfosOne.DestinationFolder = Me.Paths(Me.Resources)

            ' Pairs the source name with the destination name, so the copy can be renamed; Init
            ' and PreTest both rebuild the path from File_DestinationName_1.
            VarFileInfosOne = New Client.Plugin.Base.Component.FileInfos( _
                   Me.Resources.GetStringValue("File_SourceName_1"), _
                   Me.Resources.GetStringValue("File_DestinationName_1"))

            VarFolderInfosOne.FileInfosList.Add(VarFileInfosOne)

            Client.Plugin.Base.Component.FileSystem.FileCopy(VarFolderInfosOne)

            'Template
            VarFolderInfosTwo = New Client.Plugin.Base.Component.FolderInfos()
            VarFolderInfosTwo.SourceFolder = Me.Paths.SourceFilePath
            VarFolderInfosTwo.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(VarFolderInfosTwo)

            'Ouverture des fichiers
            With My.Component.ApplicationManager.Application.Documents

                ' Builds the path from the destination folder and name used for the copy, so the
                ' opened document is the fresh copy and not the source file.
                VarDocument = .Open(System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                        VarFolderInfosOne.DestinationFolder, _
                                        Me.Resources.GetStringValue("File_DestinationName_1"))))
                VarDocument.Activate()
            End With


            ' Maximizes the window only when a document was obtained, because the window state
            ' applies to the active window of that document.
            If Not VarDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' The typed Nothing only lets the With block reach the type's members; no instance is
            ' created. The saved user parameters are applied before the final tasks run.
            With CType(Nothing, My.Component.Init)

                .SaveParamDocument(pioUserParameters)
                .FinalTasks(Me.Resources, Me.Paths)

            End With

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oEx As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                  oEx)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw VarNewEx
        Finally
            VarFolderInfosOne = Nothing
            VarFileInfosOne = Nothing
            VarFolderInfosTwo = Nothing
            VarDocument = Nothing
        End Try
        'On trace la méthode
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Puts the opened document into print view and saves it, once Init has finished.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'On trace la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' The view change and save need an open document, so both are skipped when the
            ' Documents collection is empty.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView

                ' Saves the active document, which is the copy Init opened and activated.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                     "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw VarNewEx
        End Try
        'On trace la méthode
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Gates grading through a chain of checks. The first check that is not Ok is returned as it
    ''' stands, so later checks never see a document that failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace la méthode

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Dim VarDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim VarBookmarkName() As String


        Dim poReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Runs the shared pre-test checks first; the application is activated only when they
            ' pass.
            poReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            My.Component.ApplicationManager.Activate()

            'Recupere le nom de fichier.
            poReadyState = My.Component.PreTest.GetDocument(Me.Resources, VarDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                        Me.Paths(Me.Resources), _
                        Me.Resources.GetStringValue("File_DestinationName_1"))))


            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If


            ' Requires that document to be the active one, since Test reads ActiveDocument rather
            ' than VarDocument.
            poReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, VarDocument)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            'Verification que les bookmark e01 existent
            ReDim VarBookmarkName(0)
            VarBookmarkName(0) = "e01"


            poReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, VarDocument, VarBookmarkName)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' Verfication présence tableau OK
            poReadyState = isTableOk509(Me.Resources, VarDocument)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                     "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw VarNewEx
        Finally
            ' Drops the reference whatever the outcome; PreTest returns its own state and does not
            ' pass the document on.
            VarDocument = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the document's first table as 100 or 0 and always returns Ok when grading completes.
    ''' The reason for a zero score travels in result.Message, not in the returned state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A new Result is made on every call, so no score from an earlier run survives.
        result = New AssignedUnit.Result()

        ' Uses the active document that PreTest required. If it had no table, Tables(1) would
        ' throw, and the outer handler would report a Test error instead of a score.
        Dim VarDocument As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument

        Try

            ' Word collections are indexed from 1, so Tables(1) is the first table. The grid must
            ' be 3 rows by 3 columns; Or evaluates both counts even when the first already fails.
            If VarDocument.Tables(1).Rows.Count <> 3 Or VarDocument.Tables(1).Columns.Count <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                  Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                Try
                    ' The first column must be one cell, meaning its three rows have been merged
                    ' vertically.
                    If VarDocument.Tables(1).Columns(1).Cells.Count <> 1 Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_A")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                              Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If

                    ' A 3 by 3 grid has 9 cells. Merging the first column's 3 cells into 1 leaves
                    ' 1 + 3 rows × 2 cells = 7, so any other total means a different layout.
                    If VarDocument.Tables(1).Range.Cells.Count <> 7 Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                              Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    End If
                Catch ex As Exception
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                          Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End Try

            End If

            ' Reached only when the size, the first column and the cell total all match.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                     "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw VarNewEx
        Finally
            VarDocument = Nothing
        End Try

        'On trace la méthode
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes the exercise. It restores the user's document and application settings, closes the
    ''' working file and other files, and finally closes anything still open in the working and
    ''' template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace la méthode

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            Dim poReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            poReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When the shared tasks report None, it still tries to close files in both
                ' folders. A failure there is returned in place of the original state.
                If poReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closed As Client.Plugin.Base.AssignedUnit.ReadyState
                    closed = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If closed.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closed
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return poReadyState
            End If

            ' Reaches the type's members through a typed Nothing, as in Init. Document settings
            ' are restored before the working file closes.
            With CType(Nothing, My.Component.TestComplete)

                'on restaure les config du user
                .RestoreParamDocument(pioUserParameters)
                ' Closes working file number 1, the one document this exercise opens.
                .CloseWorkingFile(Me.Resources, 1)

                ' A failure closing other files stops here, before the application settings are
                ' restored.
                poReadyState = .CloseOtherFiles(Me.Resources)
                If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                    Return poReadyState
                End If

                ' Restores application-level settings last, after the documents they were saved
                ' around have closed.
                .RestoreParamApplication(pioUserParameters)

            End With

            ' Sweeps both folders once the normal closing is done, so files Init copied are not
            ' left open.
            poReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return poReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                     "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw VarNewEx
        End Try
        'On trace la méthode
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Requires the document to hold exactly one table. On any other count, zero included, it
    ''' returns ShowDialogAndStartAgain with a warning box built from resource strings.
    ''' </summary>
    Private Function isTableOk509(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim varReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isTableOk509")
        Try

            ' Test reads only Tables(1), so this exact count of one keeps a second table from
            ' going ungraded.
            If oDocument.Tables.Count() <> 1 Then
                oMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
                With oMessageBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation

                End With
                TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509", "ShowDialogAndStartAgain")
                varReadyState = New Client.Plugin.Base.AssignedUnit.ReadyState( _
                      Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                      oMessageBoxContent)
                ' Exit Try skips the Ok assignment below, and the warning state is returned at the
                ' end of the method.
                Exit Try

            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509", "Ok")

            varReadyState = New Client.Plugin.Base.AssignedUnit.ReadyState( _
                  Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch oEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509")
            Throw
        Catch oEx As Exception
            Dim VarNewEx As Common.Exceptions.WindowsApplicationException
            VarNewEx = New Common.Exceptions.WindowsApplicationException( _
                  "Une erreur est survenue durant la vérification de la fonction isTableOk509 du point : " & Me.GetType.ToString(), _
                  oEx)
            VarNewEx.ErrorNumber = enuExceptionNumber.AU3x4509_isTableOk509_Error
            System.Diagnostics.Trace.TraceError("Error : " & VarNewEx.ToString)
            'On trace la méthode
            TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk509")
            Throw VarNewEx
        End Try

        ' Holds either the warning state or Ok; every exception path leaves by throwing before
        ' this line.
        Return varReadyState

    End Function

End Class
