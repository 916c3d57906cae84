' Runs one Word exercise through the phases driven by the Manager base class: PreInit, Init,
' InitComplete, PreTest and TestComplete. PreInit checks that the application is installed,
' empties the full-template folder and saves the application settings into pioUserParameters. Init
' copies the source files, opens the working copy in Word and saves the document settings. PreTest
' runs a fixed chain of checks, and TestComplete restores both sets of settings and closes the
' files. pioUserParameters is filled in PreInit and read in Init and TestComplete, so PreInit must
' come first. In each phase a WindowsApplicationException is rethrown unchanged, and any other
' exception is wrapped with a phase-specific error number, logged and rethrown.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Interface
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Core
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' Each override returns the base class's own result only after every local step has passed; a
''' non-Ok state from any step is returned at once instead.
''' </summary>
Friend Class AU3x4604
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region "Variables"
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit. Init passes it to SaveParamDocument, and
    ''' TestComplete passes it to both restore calls, so it stays Nothing if PreInit stops before
    ''' saving it.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
    ''' <summary>
    ''' Only the first member has an explicit value, so each later member is one greater than the
    ''' one before it; inserting a member in the middle shifts every code after it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x4604_PreInit_Error = 2021637
        AU3x4604_Init_Error
        AU3x4604_InitComplete_Error
        AU3x4604_PreTest_Error
        AU3x4604_Test_Error
        AU3x4604_TestComplete_Error
        AU3x4604_isPreTest604Ok_Error
        AU3x4604_isStyleCorrect_Error
    End Enum
#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Used in two ways: as an object that exposes SourceFilePath and FullTemplatePath, and called
    ''' with Resources to give the working folder that the copies target and the documents are
    ''' opened from.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "PreInit"
    ''' <summary>
    ''' Each early return closes the trace before leaving, so every DebutTrace call is matched by a
    ''' FinTrace on every path.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the installation check is not Ok, its state goes straight back to the caller,
            ' and no folder is emptied and no settings are saved.
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' Empties the full-template folder before Init copies into it, so no files from an
            ' earlier run remain there.
            FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Resources))
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Takes the snapshot before Init changes anything; TestComplete restores the
            ' application from this same object.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit code, keeps the original as its inner
            ' exception, and is logged through Trace.TraceError before the rethrow.
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_PreInit_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            ' Finir la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (oWinAppEx)
        End Try
        ' Finir la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region
#Region "Init"
    ''' <summary>
    ''' The inner Try turns failures into WindowsApplicationException, and the outer Finally clears
    ''' the local references whether or not Init succeeded.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim oWordDocument As MsWord.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oFolderInfosFullTemplate As FolderInfos
        Try
            Dim oWordDocuments As MsWord.Documents

            Try
                ' The first copy lists exactly one file: File_SourceName_1 goes from the source
                ' folder into the working folder under the name File_DestinationName_1.
                oFolderInfos = New FolderInfos
                oFolderInfos.SourceFolder = Paths.SourceFilePath
                oFolderInfos.DestinationFolder = Paths(Resources)

                oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                oFolderInfos.FileInfosList.Add(oFileInfos)
                FileSystem.FileCopy(oFolderInfos)

                ' Unlike the first copy, this FolderInfos gets no FileInfos entry, and it targets
                ' the full-template folder that PreInit emptied.
                oFolderInfosFullTemplate = New FolderInfos
                oFolderInfosFullTemplate.SourceFolder = Paths.SourceFilePath
                oFolderInfosFullTemplate.DestinationFolder = Paths.FullTemplatePath(Resources)
                FileSystem.FileCopy(oFolderInfosFullTemplate)

                oWordDocuments = My.Component.ApplicationManager.Application.Documents
                ' Builds the absolute path from the same destination folder and file name used in
                ' the first copy, so Word opens the copy rather than the source file.
                oWordDocument = oWordDocuments.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
                oWordDocument.Activate()

                ' Modif forcer la fenetre à se maximiser
                If oWordDocument IsNot Nothing Then
                    ' After Activate, ActiveWindow is the window of the document just opened, so
                    ' that window is the one maximized.
                    My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsWord.WdWindowState.wdWindowStateMaximize
                End If

                ' Runs after the document is open, using the settings object saved in PreInit.
                My.Component.Init.SaveParamDocument(pioUserParameters)
                My.Component.Init.FinalTasks(Resources, Paths)
            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_Init_Error
                Trace.TraceError("Error : " & oWinAppEx.ToString)

                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw (oWinAppEx)
            End Try
        Finally
            ' Only the references are cleared here; the opened document stays open in Word for the
            ' later phases.
            oFolderInfos = Nothing
            oFileInfos = Nothing
            oFolderInfosFullTemplate = Nothing
            oWordDocument = Nothing
        End Try

        ' Finir la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region
#Region "InitComplete"
    ''' <summary>
    ''' When Word has at least one open document, switches the active window to print layout view
    ''' and saves the active document. With zero documents it does nothing before returning the base
    ''' state.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = MsWord.WdViewType.wdPrintView
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_InitComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            ' Finir la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (oWinAppEx)
        End Try
        ' Finir la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' The checks run in a fixed order, and the first non-Ok state stops the chain and is returned,
    ''' so later checks only ever see a document that passed the earlier ones.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oDocument As MsWord.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim aoBookmarkNames As String()
            Try
                ' The common pre-test tasks run before Word is brought to the front or any
                ' document is looked up.
                oReadyState = My.Component.PreTest.CommonTasks(Resources)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If
                My.Component.ApplicationManager.Activate()

                ' Looks up the document by the same absolute path that Init opened. Every check
                ' below works on oDocument, so this lookup has to come before them.
                oReadyState = My.Component.PreTest.GetDocument(Resources, oDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                oReadyState = My.Component.PreTest.IsDocumentActive(Resources, oDocument)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' New String(1) has an upper bound of 1, so the array holds exactly the two names
                ' e01 and s01.
                aoBookmarkNames = New String(1) {"e01", "s01"}
                oReadyState = My.Component.PreTest.IsBookmarkOK(Resources, oDocument, aoBookmarkNames)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                oReadyState = My.Component.PreTest.isShapesOk(Resources, oDocument)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' The check specific to this exercise runs only after the generic shape check has
                ' passed.
                oReadyState = isPreTest604Ok(oDocument)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' Reads oDocument.DocumentTheme, so this check depends on the document found
                ' earlier in the chain.
                oReadyState = My.Component.PreTest.isOfficeTheme(Resources, oDocument.DocumentTheme)
                If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    ' Finir la trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If
            Catch ex As Common.Exceptions.WindowsApplicationException
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_PreTest_Error
                Trace.TraceError("Error : " & oWinAppEx.ToString)
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw (oWinAppEx)
            End Try
        Finally
            ' Only the local reference is dropped here; the document itself stays open.
            oDocument = Nothing
        End Try
        ' Finir la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Passes only when the document holds exactly one shape. For example, 0 or 2 shapes give
    ''' ShowDialogAndStartAgain together with a warning built from resource strings, and 1 shape
    ''' gives Ok. The message content is filled only on the failing path.
    ''' </summary>
    Private Function isPreTest604Ok(ByVal oDocument As MsWord.Document) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "isPreTest604Ok")
        Try
            If oDocument.Shapes.Count <> 1 Then
                With oMessageBoxContent
                    .Message = Resources.GetStringValue("General_Message_D")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest604Ok", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            ' Finir la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest604Ok", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest604Ok")
            Throw
        Catch ex As Exception
            ' Wraps unexpected errors, such as a failure reading Shapes, with the isPreTest604Ok
            ' code before rethrowing.
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException(String.Concat(New String(0) {"Une erreur est survenue durant la vérification du nombre de shape"}), ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_isPreTest604Ok_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            ' Finir la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "isPreTest604Ok")
            Throw (oWinAppEx)
        End Try
    End Function

    ''' <summary>
    ''' Checks the fill, line and shadow of the shape against the Accent1 theme color and against
    ''' numbers read from resources. A mismatch clears the flag but does not stop the checks, so all
    ''' 17 comparisons always run and True means every one of them matched.
    ''' </summary>
    Private Function isStyleCorrect(ByVal oShape As MsWord.Shape) As Boolean
        Dim bStyleCorrect As Boolean = True
        ' The helper is used only to prepare the resource strings for CSng, and it is released in
        ' Finally.
        Dim oCommon As New Tools.Common()
        TraceHelp.DebutTrace(Me.GetType.ToString, "isStyleCorrect")
        Try
            With oShape.Fill
                If .ForeColor.ObjectThemeColor <> MsWord.WdThemeColorIndex.wdThemeColorAccent1 Then bStyleCorrect = False
                ' The resource text passes through convertDecimalSeparator before CSng, which
                ' parses using the current culture. The comparison is exact Single equality, so
                ' the shape's value must equal the parsed number exactly, with no tolerance.
                If .ForeColor.TintAndShade <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_FillForeColorTintAndShade"))) Then bStyleCorrect = False
                If .BackColor.ObjectThemeColor <> MsWord.WdThemeColorIndex.wdThemeColorAccent1 Then bStyleCorrect = False
                If .BackColor.TintAndShade <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_FillBackColorTintAndShade"))) Then bStyleCorrect = False
                ' Fill.Visible must be msoTrue; a hidden fill fails the check even when its colors
                ' match.
                If .Visible <> MsoTriState.msoTrue Then bStyleCorrect = False
            End With
            With oShape.Line
                If .ForeColor.ObjectThemeColor <> MsWord.WdThemeColorIndex.wdThemeColorAccent1 Then bStyleCorrect = False
                If .ForeColor.TintAndShade <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LineForeColorTintAndShade"))) Then bStyleCorrect = False
                ' The line weight is compared as an exact Single, like the tint values above.
                If .Weight <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_LineWeight"))) Then bStyleCorrect = False
                If .Style <> MsoLineStyle.msoLineSingle Then bStyleCorrect = False
                If .Visible <> MsoTriState.msoTrue Then bStyleCorrect = False
            End With
            With oShape.Shadow
                ' The shadow type must be msoShadowMixed for the shape to pass.
                If .Type <> MsoShadowType.msoShadowMixed Then bStyleCorrect = False
                If .ForeColor.ObjectThemeColor <> MsWord.WdThemeColorIndex.wdThemeColorAccent1 Then bStyleCorrect = False
                If .ForeColor.TintAndShade <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowForeColorTintAndShade"))) Then bStyleCorrect = False
                ' Transparency and both offsets are read from their own resource keys and compared
                ' exactly.
                If .Transparency <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowTransparency"))) Then bStyleCorrect = False
                If .OffsetX <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowOffsetX"))) Then bStyleCorrect = False
                If .OffsetY <> CSng(oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_ShadowOffsetY"))) Then bStyleCorrect = False
                If .Visible <> MsoTriState.msoTrue Then bStyleCorrect = False
            End With
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isStyleCorrect")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException(String.Concat(New String(0) {"Une erreur est survenue durant la vérification du style appliqué à la shape"}), ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_isStyleCorrect_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            ' Finir la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "isStyleCorrect")
            bStyleCorrect = False
        Finally
            oCommon = Nothing
        End Try
        ' This trace closing runs on both the success path and the swallowed-error path.
        TraceHelp.FinTrace(Me.GetType.ToString, "isStyleCorrect", "bStyleCorrect")
        Return bStyleCorrect
    End Function

#End Region
#Region "TestComplete"
    ''' <summary>
    ''' Runs CommonTasks first, and only an Ok result leads on to restoring the settings and closing
    ''' the files.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers closing every file in the working and template
                ' folders; any other non-Ok state is returned at once with nothing closed. If
                ' closing fails, the close state is returned in place of None.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oCloseReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Finir la trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration des paramètres
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            '  Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' A failure here returns before the application settings are restored and before the
            ' folders are cleared.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Restauration des paramètres
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Closes anything still open in the working and full-template folders. A non-Ok state
            ' here stops the method before the base TestComplete runs.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Finir la trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = enuExceptionNumber.AU3x4604_TestComplete_Error
            Trace.TraceError("Error : " & oWinAppEx.ToString)
            ' Finir la trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (oWinAppEx)
        End Try
        ' Finir la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when restoring the settings and every close step have succeeded.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
