' Runs one assessment unit in Word through the base Manager's phases. PreInit checks that the
' application is installed, empties the template folder and saves application settings. Init
' copies two files named in the resources, copies the source folder into the template folder and
' opens the first copy. Test scores the active document 0 or 100 by the authors and formatting of
' its tracked revisions, and TestComplete restores settings, quits Word and closes leftover files.
' pioUserParameters is filled in PreInit and read in Init and TestComplete, so PreInit must run
' first.
Imports Jalralor.Editions.Common
Friend Class AU3x4906
Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declarations "
''' <summary>
''' Settings snapshot shared across phases. PreInit assigns it, Init passes it to SaveParamDocument,
''' and TestComplete hands it to both Restore calls.
''' </summary>
Private pioUserParameters As Tools.UserParameters

#Region " Propriétés "
Overrides ReadOnly Property Guid() As System.Guid
      Get
      End Get
End Property
#End Region

''' <summary>
''' Returns the base class's pioPaths typed as Component.Paths. CType throws InvalidCastException if
''' the stored object is of another type, and the setter stores any value without a check.
''' </summary>
Protected Property Paths() As Component.Paths
      Get
            Return CType(Me.pioPaths, Component.Paths)
      End Get
      Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
      End Set
End Property

#End Region

#Region " Méthodes et fonctions publiques "
#Region " PreInit "
''' <summary>
''' Clears the template path, runs the shared start-up tasks and snapshots the application settings.
''' It ends with the base PreInit result only when the installation check reports Ok.
''' </summary>
Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Try
            Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Any state other than Ok is returned as is, so the base PreInit is not reached and no
            ' folder is emptied; pioUserParameters also keeps its earlier value.
            objReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                  Return objReadyState
            End If

            '------------------------------------------------------------------
            'Suppression des anciens fichiers dans les dossiers Jalralor
            '------------------------------------------------------------------
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            ' Shared start-up work runs after the template folder has been emptied and is given
            ' the application process name read from the resources.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Resources)

            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

      Catch ex As Exceptions.WindowsApplicationException
            ' Errors that are already WindowsApplicationException are rethrown unchanged, which
            ' keeps their ErrorNumber instead of wrapping them twice. FinTrace is called before
            ' every exit so each DebutTrace has a matching end.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
      Catch ex As Exception
            ' Any other exception becomes a WindowsApplicationException with the original as inner
            ' exception, tagged PreInit_Error and logged through Trace before it is thrown.
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_PreInit_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw LocalEx
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Return MyBase.PreInit()
End Function
#End Region

#Region " Init "
''' <summary>
''' Copies the exercise files, opens the first copy as the working document, then saves the document
''' settings and runs the final set-up tasks. The opened document is left open, because Test reads
''' it back through ActiveDocument.
''' </summary>
Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Dim oDocument As Microsoft.Office.Interop.Word.Document = Nothing
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
      Dim objFileInfosDoc1 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
      Dim objFileInfosDoc2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
      Dim objFolderInfosFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      Dim objFolderInfosFolder As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
      Try
            objFolderInfosFiles = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            objFolderInfosFiles.SourceFolder = Me.Paths.SourceFilePath
            ' The Open call below builds its path from this same DestinationFolder, so the
            ' document opened is the copy made here.
            objFolderInfosFiles.DestinationFolder = Me.Paths(Resources)
            ' Each FileInfos pairs a source name with the name its copy gets, both read from
            ' string resources. File_DestinationName_1 is read again when opening, so the copied
            ' and opened names match.
            objFileInfosDoc1 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            objFileInfosDoc2 = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_2"), CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))
            objFolderInfosFiles.FileInfosList.Add(objFileInfosDoc1)
            objFolderInfosFiles.FileInfosList.Add(objFileInfosDoc2)
            ' Both files are copied from SourceFilePath in one FileCopy call, through the
            ' FileInfosList of the same FolderInfos.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfosFiles)

            ' A second FolderInfos with an empty FileInfosList copies from the same source into
            ' the template path that PreInit emptied.
            objFolderInfosFolder = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            objFolderInfosFolder.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfosFolder.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfosFolder)

            ' GetFullPath normalises the combined destination folder and file name, so Word opens
            ' the copy rather than the file in the source folder.
            oDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfosFiles.DestinationFolder, CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            oDocument.Activate()

            If Not (oDocument Is Nothing) Then
                  ' The active window belongs to the document activated just above, so the working
                  ' file is shown maximised.
                  My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' Document-level settings are recorded in the PreInit snapshot, which TestComplete
            ' later passes to RestoreParamDocument.
            My.Component.Init.SaveParamDocument(pioUserParameters)

            ' FinalTasks runs after the document is open and its settings saved, and gets both the
            ' resources and the typed Paths.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_Init_Error
            Trace.TraceError("Error : " & LocalEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw LocalEx
      Finally
            ' Only the local references are cleared here; the Word document itself is not closed.
            objFolderInfosFiles = Nothing
            objFileInfosDoc1 = Nothing
            objFileInfosDoc2 = Nothing
            objFolderInfosFolder = Nothing
            oDocument = Nothing

      End Try

      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      ' Reached only when no exception escaped, so the base Init result becomes the phase result.
      Return MyBase.Init()
End Function
#End Region

#Region " InitComplete "
Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try
            ' Word's ActiveDocument raises an error when no document is open. The save therefore
            ' runs only when the Documents count is above zero; otherwise the phase just returns
            ' the base result.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                  My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_InitComplete_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw LocalEx
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete()
End Function
#End Region

#Region " Init Test "
''' <summary>
''' The Try block is empty, so this phase only traces and returns the base PreTest result.
''' </summary>
Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
      Try

      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_TestComplete_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw LocalEx
      End Try

      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

      Return MyBase.PreTest()
End Function

''' <summary>
''' Scores the active document all or nothing. Authors are checked first and formatting only when
''' they pass, so a document failing both gets the Html_Response_A message.
''' </summary>
Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
      Try
            ' The ByRef result is replaced by a fresh Result before any check, so no score or
            ' message from an earlier call survives.
            result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The working document is whatever Word reports as active, which is the file Init
            ' opened unless another document has been activated since.
            Dim oDocument As Microsoft.Office.Interop.Word.Document = My.Component.ApplicationManager.Application.ActiveDocument
            If Not IsAuthorValid(oDocument) Then
                  result.Score = 0
                  result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
            ElseIf Not IsFormattingValid(oDocument) Then
                  result.Score = 0
                  result.Message = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
            Else
                  ' A score of 100 with the shared HtmlWellDone message is given only when both
                  ' checks return True.
                  result.Score = 100
                  result.Message = Resources.HtmlWellDone
            End If
      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_TestComplete_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw LocalEx
      End Try

      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

      ' The caller reads the score through the ByRef parameter, while the return value is the base
      ' Test state.
      Return MyBase.Test(result)
End Function
#End Region
#Region " InitTestComplete "
''' <summary>
''' Tears the unit down. A non-Ok state from TestComplete.CommonTasks ends the phase early;
''' otherwise settings are restored, Word is quit and the files still held in the unit's folders are
''' closed.
''' </summary>
Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try
            Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                  ' For a None state the files in the destination and template folders are closed
                  ' first, and a failure there is returned in place of the original state.
                  If objReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                        Dim objReadyStateFiles As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                        objReadyStateFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                        If objReadyStateFiles.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                              Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                              Return objReadyStateFiles
                        End If
                  End If

                  Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  ' Any non-Ok state, None included, ends the phase here without restoring
                  ' settings or quitting Word.
                  Return objReadyState
            End If

            ' Settings saved in PreInit and Init are restored from pioUserParameters. Document
            ' settings come back before the working file is closed, and application settings
            ' before Word quits.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)
            My.Component.TestComplete.CloseNewFiles()
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            My.Component.ApplicationManager.QuitApplication()

            ' After Word has quit, files left in the destination and template folders are closed,
            ' and a non-Ok state is returned instead of the base result.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If objReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                  Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                  Return objReadyState
            End If

      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_TestComplete_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw LocalEx
      End Try
      Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

      Return MyBase.TestComplete()
End Function
#End Region
#End Region

#Region " Méthode et fonctions privées "
''' <summary>
''' Checks who made each tracked revision, comparing names case-insensitively with
''' Var_RevisionFile1Owner and Var_RevisionFile2Owner. Which revision positions must belong to which
''' owner depends on how the revision count compares with Var_RevisionCount.
''' </summary>
Private Function IsAuthorValid(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Boolean
      Dim Author1 As String = ""
      Dim Author2 As String = ""
      Dim RevisionCount As Integer

      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsAuthorValid")
      Try
            Author1 = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_RevisionFile1Owner")
            Author2 = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_RevisionFile2Owner")
            ' Var_RevisionCount is stored as text. CType throws for a non-numeric value, and that
            ' error is wrapped as IsAuthorValid_Error.
            RevisionCount = CType(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_RevisionCount"), Integer)

            ' Word's Revisions collection is 1-based. With a Var_RevisionCount of 6, counts 6 and
            ' 7 take this branch, where revisions 1 to 4 must be by owner 2 and revisions 5 and 6
            ' by owner 1; counts of 8 or more take the other branch.
            If oDocument.Revisions.Count >= RevisionCount And oDocument.Revisions.Count < RevisionCount + 2 Then
                  ' The Then branch is empty, so a match falls through to the True return and a
                  ' mismatch returns False. VB's And does not short-circuit: every indexed
                  ' revision is read, and an index past the count throws and is wrapped.
                  If oDocument.Revisions(1).Author.ToLower = Author2.ToLower And oDocument.Revisions(2).Author.ToLower = Author2.ToLower And oDocument.Revisions(3).Author.ToLower = Author2.ToLower And oDocument.Revisions(4).Author.ToLower = Author2.ToLower And oDocument.Revisions(5).Author.ToLower = Author1.ToLower And oDocument.Revisions(6).Author.ToLower = Author1.ToLower Then
                  Else
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid", "False")
                        Return False
                  End If
            Else
                  ' Here revisions 1 to 5 must be by owner 2 and revisions 7 and 8 by owner 1;
                  ' revision 6 is not compared.
                  If oDocument.Revisions.Count >= RevisionCount + 2 Then
                        If oDocument.Revisions(1).Author.ToLower = Author2.ToLower And oDocument.Revisions(2).Author.ToLower = Author2.ToLower And oDocument.Revisions(3).Author.ToLower = Author2.ToLower And oDocument.Revisions(4).Author.ToLower = Author2.ToLower And oDocument.Revisions(5).Author.ToLower = Author2.ToLower And oDocument.Revisions(7).Author.ToLower = Author1.ToLower And oDocument.Revisions(8).Author.ToLower = Author1.ToLower Then
                        Else
                              Trace.TraceInformation("Retour : False")
                              Return False
                        End If
                  End If
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid", "True")
            Return True
      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse des auteurs des révisions", ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_IsAuthorValid_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsAuthorValid")
            Throw LocalEx
      End Try
End Function

''' <summary>
''' Checks the text and formatting of the tracked revisions against string resources, with the same
''' two count ranges as IsAuthorValid. A text revision matches its resource value with or without a
''' leading Chr(160), a non-breaking space.
''' </summary>
Private Function IsFormattingValid(ByVal oDocument As Microsoft.Office.Interop.Word.Document) As Boolean
      Dim RevisionCount As Integer

      ' Tools.Common is used only for convertDecimalSeparator on the indent value, and the Finally
      ' block releases it.
      Dim objCommon As New Tools.Common
      Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormattingValid")
      Try
            ' The count is parsed from text exactly as in IsAuthorValid, so both methods choose
            ' the same branch for a given document.
            RevisionCount = CType(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_RevisionCount"), Integer)

            ' For counts from Var_RevisionCount to Var_RevisionCount + 1, revisions 1, 2, 5 and 6
            ' hold Var_Modification1 to Var_Modification4 in order. Revision 3 must be centred,
            ' revision 4 italic in Var_Revision4Color, and revision 7 must have the
            ' Var_Revision7Indent left indent.
            If oDocument.Revisions.Count >= RevisionCount And oDocument.Revisions.Count < RevisionCount + 2 Then
                  ' Font.Color is converted to Integer and compared with the resource value parsed
                  ' as Integer. The indent text passes through convertDecimalSeparator before its
                  ' conversion to Single and is compared exactly with LeftIndent.
                  If oDocument.Revisions(1).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification1") And (oDocument.Revisions(2).Range.Text = Chr(160) + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification2") Or oDocument.Revisions(2).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification2")) And oDocument.Revisions(3).Range.Paragraphs.Format.Alignment = Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter And oDocument.Revisions(4).Range.Font.Italic = True And CType(oDocument.Revisions(4).Range.Font.Color, Integer) = CType(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Revision4Color"), Integer) And oDocument.Revisions(5).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification3") And (oDocument.Revisions(6).Range.Text = Chr(160) + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification4") Or oDocument.Revisions(6).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification4")) And oDocument.Revisions(7).Range.Paragraphs.LeftIndent = CType(objCommon.convertDecimalSeparator(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Revision7Indent")), Single) Then
                  Else
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid", "False")
                        Return False
                  End If
            Else
                  ' With two or more extra revisions, revision 3 must repeat Var_Modification1.
                  ' The centring, italic and colour, and last two text checks move to revisions 4,
                  ' 5, 7 and 8, while revision 6 and the left indent are not checked.
                  If oDocument.Revisions.Count >= RevisionCount + 2 Then
                        If oDocument.Revisions(1).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification1") And (oDocument.Revisions(2).Range.Text = Chr(160) + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification2") Or oDocument.Revisions(2).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification2")) And oDocument.Revisions(3).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification1") And oDocument.Revisions(4).Range.Paragraphs.Format.Alignment = Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphCenter And oDocument.Revisions(5).Range.Font.Italic = True And CType(oDocument.Revisions(5).Range.Font.Color, Integer) = CType(CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Revision4Color"), Integer) And oDocument.Revisions(7).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification3") And (oDocument.Revisions(8).Range.Text = Chr(160) + CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification4") Or oDocument.Revisions(8).Range.Text = CType(Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_Modification4")) Then
                        Else
                              Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid", "False")
                              Return False
                        End If
                  End If
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid", "True")
            Return True
      Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid")
            Throw
      Catch ex As Exception
            Dim LocalEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse de la mise en forme des révisions", ex)
            LocalEx.ErrorNumber = enuExceptionNumber.AU3x4906_IsFormattingValid_Error
            Trace.TraceError("Error : " & LocalEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsFormattingValid")
            Throw LocalEx
      Finally
            ' objCommon is released on every exit path, including the ones that throw.
            objCommon = Nothing
      End Try
End Function

#End Region

#Region " GESTION DES ERREURS "
''' <summary>
''' Numbers set on WindowsApplicationException.ErrorNumber when a method wraps an unexpected error,
''' so a logged failure can be traced to the method that raised it.
''' </summary>
Friend Enum enuExceptionNumber
      AU3x4906_PreInit_Error = 2021883
      AU3x4906_Init_Error = 2021884
      AU3x4906_InitComplete_Error = 2021885
      AU3x4906_PreTest_Error = 2021886
      AU3x4906_Test_Error = 2021887
      AU3x4906_TestComplete_Error = 2021888
      AU3x4906_IsAuthorValid_Error = 2021889
      AU3x4906_IsFormattingValid_Error = 2021890
End Enum
#End Region

End Class
