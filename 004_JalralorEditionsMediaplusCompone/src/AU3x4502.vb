' Runs one Word exercise through the host's phase lifecycle. PreInit checks the application and
' saves user parameters. Init copies the exercise file and opens it. PreTest validates the
' document's structure, Test grades six cells of its first table, and TestComplete restores
' settings and closes files. The field pioUserParameters is filled in PreInit and read by Init,
' PreTest and TestComplete, so PreInit must run first on the same instance. Each phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with a phase-specific number
' from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools.TraceHelp

''' <summary>
''' Each override has the same shape: trace entry, do the phase work inside Try, trace exit before
''' returning or throwing, then delegate to the base implementation on success. Test is the one
''' phase that returns its own state instead. A non-Ok ReadyState from a helper is returned at once,
''' so the base call is skipped.
''' </summary>
Friend Class AU3x4502
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Attributes"
    ''' <summary>
    ''' Settings captured by SaveParamApplication in PreInit. Init passes them to SaveParamDocument,
    ''' PreTest passes them to IsNumberparagraphOK, and TestComplete hands them back to both Restore
    ''' calls, so they must survive between phases.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member and stores the value in pioPaths. Paths(Resources) is the folder the
    ''' exercise file is copied to and opened from, and Paths.FullTemplatePath(Resources) is the
    ''' template folder.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region
#Region "Methods"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The installation check comes first. If it is not Ok, the template folder is left
            ' untouched and no user parameters are saved, so pioUserParameters stays Nothing.
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            Else
                ' Emptying the template folder here means Init's template copy lands in an empty
                ' folder.
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))
                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
                ' Kept in the field so TestComplete's RestoreParamApplication gets back what was
                ' saved here.
                pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
            End If
        Catch ioWindowsApplicationException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the French phase message and the class name,
            ' keeping the original as the inner exception. Its number is 2021550.
            Dim ioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ioNewException.ErrorNumber = enuExceptionNumber.AU3x4502_PreInit_Error
#Region "Debug"
            Trace.TraceError("Error : " & ioNewException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
#End Region
            Throw ioNewException
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Declared as Nothing up front so the Finally block can clear it whether or not Open was
        ' reached.
        Dim ioWordDoc As Microsoft.Office.Interop.Word.Document = Nothing

        DebutTrace(Me.GetType.ToString, "Init")
        Dim ioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim ioFolderInfosTemplates As Client.Plugin.Base.Component.FolderInfos
        Try
            Try
                ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
                ioFolderInfos.SourceFolder = Paths.SourceFilePath
                ioFolderInfos.DestinationFolder = Paths(Resources)

                ' Only the file named by File_SourceName_1 is listed. It arrives in
                ' Paths(Resources) under the File_DestinationName_1 name, the same name that Open
                ' and PreTest use later.
                ioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                ioFolderInfos.FileInfosList.Add(ioFileInfos)
                Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

                ' Same source folder, but no FileInfos are added, so what lands in the template
                ' folder is whatever FileCopy does for an empty file list.
                ioFolderInfosTemplates = New Client.Plugin.Base.Component.FolderInfos
                ioFolderInfosTemplates.SourceFolder = Paths.SourceFilePath
                ioFolderInfosTemplates.DestinationFolder = Paths.FullTemplatePath(Resources)

                Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfosTemplates)

                ' GetFullPath normalizes the combined destination folder and file name before Word
                ' opens it. PreTest builds the same path to find this document again.
                ioWordDoc = My.Component.ApplicationManager.Application.Documents.Open(FileName:=System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                ioWordDoc.Activate()
                If ioWordDoc IsNot Nothing Then
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
                End If
                ' Document-level settings are saved from the parameters obtained in PreInit,
                ' before FinalTasks runs.
                My.Component.Init.SaveParamDocument(pioUserParameters)
                My.Component.Init.FinalTasks(Resources, Paths)
            Catch ioWindowsApplicationException As WindowsApplicationException
                FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                ' Same wrapping as PreInit, numbered 2021551.
                Dim ioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                ioNewException.ErrorNumber = enuExceptionNumber.AU3x4502_Init_Error
#Region "Debug"
                Trace.TraceError("Error : " & ioNewException.ToString)
                FinTrace(Me.GetType.ToString, "Init")
#End Region
                Throw ioNewException
            End Try
        Finally
            ' Drops the local references on both success and failure. Nothing here closes the
            ' document, so it stays open in Word for the later phases.
            ioFolderInfos = Nothing
            ioFileInfos = Nothing
            ioFolderInfosTemplates = Nothing
            ioWordDoc = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no open documents there is no active window to change, so the view switch and
            ' save are skipped and the phase still succeeds.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
                ' Saves the active document after the switch to print layout.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ioWindowsApplicationException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, so only the number 2021552 tells the two phases
            ' apart.
            Dim ioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ioNewException.ErrorNumber = enuExceptionNumber.AU3x4502_InitComplete_Error
#Region "Debug"
            Trace.TraceError("Error : " & ioNewException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
#End Region
            Throw ioNewException
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioWordDoc As Microsoft.Office.Interop.Word.Document = Nothing

        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim strBookmarks() As String
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Six checks run in a fixed order and the first non-Ok state is returned as is. Later
            ' checks do not run, and the base PreTest is reached only when all six pass.
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            Else
                My.Component.ApplicationManager.Activate()
                ' Looks up the file at the same full path Init opened. ioWordDoc starts as Nothing
                ' and is the variable each later check receives.
                ioReadyState = My.Component.PreTest.GetDocument(Resources, ioWordDoc, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return ioReadyState
                Else
                    ioReadyState = My.Component.PreTest.IsDocumentActive(Resources, ioWordDoc)
                    If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "PreTest")
                        Return ioReadyState
                    Else
                        ' The numeric arguments are passed unchanged to isTableOk.
                        ioReadyState = My.Component.PreTest.isTableOk(Resources, ioWordDoc, 1, 1, 4, 2, 8)
                        If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            FinTrace(Me.GetType.ToString, "PreTest")
                            Return ioReadyState
                        Else
                            ioReadyState = My.Component.PreTest.IsNumberparagraphOK(Resources, ioWordDoc, pioUserParameters)
                            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                                FinTrace(Me.GetType.ToString, "PreTest")
                                Return ioReadyState
                            Else

                                ' The single bookmark name handed to IsBookmarkOK.
                                strBookmarks = {"e01"}
                                ioReadyState = My.Component.PreTest.IsBookmarkOK(Resources, ioWordDoc, strBookmarks)
                                If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                                    FinTrace(Me.GetType.ToString, "PreTest")
                                    Return ioReadyState
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ioWindowsApplicationException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Wrapped and numbered 2021553.
            Dim ioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ioNewException.ErrorNumber = enuExceptionNumber.AU3x4502_PreTest_Error
#Region "Debug"
            Trace.TraceError("Error : " & ioNewException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
#End Region
            Throw ioNewException
        Finally
            ioWordDoc = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ioWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim strTexte As String = ""

        DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before any reading. Score is set to 0 on the first mismatch and to
        ' 100 only when all six cells match.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Grades whichever document is active at this point, not the path PreTest looked up.
        ioWordDoc = My.Component.ApplicationManager.Application.ActiveDocument
        Try

            ' Columns(c).Cells(r) addresses column c, row r, so this reads row 1, column 1 and
            ' compares it with Var_Cell1-1.
            strTexte = ioWordDoc.Tables(1).Columns(1).Cells(1).Range.Text.ToString
            ' Word ends each cell's text with a two-character end-of-cell marker. Dropping the
            ' last two characters leaves the typed text: a 7-character raw value for "Total"
            ' becomes the 5 characters "Total", and an empty cell becomes "".
            strTexte = strTexte.Substring(0, strTexte.Length - 2)
            ' Case-insensitive because both sides are lowercased, so "TOTAL" matches a resource
            ' value of "Total". Extra spaces still cause a mismatch.
            If strTexte.ToLower <> Resources.GetStringValue("Var_Cell1-1").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns an Ok state. The grade travels in result, while the
                ' state reports only that the phase ran.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Row 1, column 2 against Var_Cell1-2. Because the checks run in order, the user sees
            ' only the message for the first failing cell.
            strTexte = ioWordDoc.Tables(1).Columns(2).Cells(1).Range.Text.ToString
            strTexte = strTexte.Substring(0, strTexte.Length - 2)
            If strTexte.ToLower <> Resources.GetStringValue("Var_Cell1-2").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Row 1, column 3 against Var_Cell1-3, answered with Html_Response_E if it differs.
            strTexte = ioWordDoc.Tables(1).Columns(3).Cells(1).Range.Text.ToString
            strTexte = strTexte.Substring(0, strTexte.Length - 2)
            If strTexte.ToLower <> Resources.GetStringValue("Var_Cell1-3").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Row 2, column 1 must be empty. Any text left there, even a single space, yields
            ' Html_Response_F.
            strTexte = ioWordDoc.Tables(1).Columns(1).Cells(2).Range.Text.ToString
            strTexte = strTexte.Substring(0, strTexte.Length - 2)
            If strTexte.ToLower <> "" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Row 2, column 2 against Var_Cell2-2.
            strTexte = ioWordDoc.Tables(1).Columns(2).Cells(2).Range.Text.ToString
            strTexte = strTexte.Substring(0, strTexte.Length - 2)
            If strTexte.ToLower <> Resources.GetStringValue("Var_Cell2-2").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Row 2, column 3 against Var_Cell2-3, the last of the six cells.
            strTexte = ioWordDoc.Tables(1).Columns(3).Cells(2).Range.Text.ToString
            strTexte = strTexte.Substring(0, strTexte.Length - 2)
            If strTexte.ToLower <> Resources.GetStringValue("Var_Cell2-3").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every earlier comparison matched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ioWindowsApplicationException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Wrapped and numbered 2021554.
            Dim ioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ioNewException.ErrorNumber = enuExceptionNumber.AU3x4502_Test_Error
#Region "Debug"
            Trace.TraceError("Error : " & ioNewException.ToString)
#End Region
            FinTrace(Me.GetType.ToString, "Test")
            Throw ioNewException
        Finally
            ioWordDoc = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, a completed test returns its own Ok state instead of calling
        ' the base Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' A None state from CommonTasks still triggers the folder cleanup before returning,
            ' and if that cleanup fails its state replaces None. Any other non-Ok state returns
            ' without cleanup.
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioReadyStateAbort As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioReadyStateAbort.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyStateAbort
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            Else
                ' On the Ok path, document settings are restored while the working file is still
                ' open, and only then is that file closed.
                My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)
                ' Application settings are restored only after CloseOtherFiles succeeds. If it
                ' fails, they are not restored and the folder cleanup is skipped.
                ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ioReadyState
                Else
                    My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
                    ' Last step closes files in both the working folder and the template folder. A
                    ' failure here is returned instead of the base result.
                    ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If ioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyState
                    End If
                End If
            End If
        Catch ioWindowsApplicationException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Wrapped and numbered 2021555.
            Dim ioNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ioNewException.ErrorNumber = enuExceptionNumber.AU3x4502_TestComplete_Error
#Region "Debug"
            Trace.TraceError("Error : " & ioNewException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
            Throw ioNewException
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#Region "EventHandler"

#End Region
#Region "Enums"
    ''' <summary>
    ''' Values count up from 2021550 in declaration order: PreInit 2021550, Init 2021551,
    ''' InitComplete 2021552, PreTest 2021553, Test 2021554, TestComplete 2021555. Inserting a
    ''' member shifts every later number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4502_PreInit_Error = 2021550
        AU3x4502_Init_Error
        AU3x4502_InitComplete_Error
        AU3x4502_PreTest_Error
        AU3x4502_Test_Error
        AU3x4502_TestComplete_Error
    End Enum
#End Region
End Class
