' Runs one Word exercise as a plugin unit through six lifecycle phases, each overriding the base
' Manager: PreInit checks that the application is installed, empties the template folder and saves
' the user's settings; Init copies the exercise file into the working folder, opens it maximized
' and stores document settings; InitComplete deletes any earlier theme file and applies a theme to
' the open document. PreTest checks that the working document is found, active and has bookmark
' "e01"; Test scores the theme file the user saved; TestComplete restores the saved settings and
' closes files. The settings object saved in PreInit is reused in Init and TestComplete, so
' PreInit must run first. Each phase traces its entry and exit, passes WindowsApplicationException
' through unchanged, and wraps any other exception in one that carries that phase's own error
' number.
Option Strict On
Option Explicit On
Imports Jalralor.Editions.Common.Exceptions
Imports Tools = Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
''' <summary>
''' Handles one assigned unit; the base Manager supplies Resources and the pioPaths field that the
''' Paths property below exposes.
''' </summary>
Class AU3x4401
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ' +------------------+
    ' | AU No.3x4401      |
    ' +------------------+
    ' +------------------+
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' One error number per lifecycle phase, set on the WindowsApplicationException that the
        ''' matching phase's generic catch throws, so a logged number identifies the failing phase.
        ''' </summary>
        AU3x4401_PreInit_Error = 2021115
        AU3x4401_Init_Error = 2021116
        AU3x4401_InitComplete_Error = 2021117
        AU3x4401_PreTest_Error = 2021118
        AU3x4401_Test_Error = 2021119
        AU3x4401_TestComplete_Error = 2021120

    End Enum
    ' +------------------+
    ' | AU No.3x4401      |
    ' +------------------+

    Private pioUserParameters As Components.Office.V2007.Word.AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field under its concrete type; the getter casts and the
    ''' setter writes the same field, so the base class and this class see one shared value.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "PreInit"
    ''' <summary>
    ''' Stops at the first failed check and returns its state; only when every step succeeds does
    ''' control reach the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' +------------------+
        ' | AU No.3x4401      |
        ' +------------------+
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            Dim r As AssignedUnit.ReadyState

            ' A non-Ok state here means the application is not ready, and it is returned before
            ' any folder is emptied or any setting is saved.
            r = My.Component.PreInit.isApplicationInstalled(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If

            ' Clears the template folder so that Init copies into an empty folder and files from
            ' an earlier run cannot remain.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' These saved user settings are needed later: Init passes them to SaveParamDocument
            ' and TestComplete uses them to restore the document and application.
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception

            Dim myWindowsAppEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4401_PreInit_Error)
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw myWindowsAppEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        ' +------------------+
        ' | END AU No.3x4401 |
        ' +------------------+ 

        Return MyBase.PreInit()
    End Function
#End Region


#Region "Init"
    ''' <summary>
    ''' Copies files, opens the working document and stores document settings; it depends on
    ''' pioUserParameters, which PreInit fills.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' +------------------+
        ' | AU No.3x4401      |
        ' +------------------+
        Dim oMyFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oMyFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oMyTemplateFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objNewDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        Try

            ' Copy User file into 1-Userfile folder
            oMyFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The source file named by File_SourceName_1 is copied into the working folder under
            ' the name File_DestinationName_1, so a different name may be used there.
            oMyFolderInfos.SourceFolder = Paths.SourceFilePath
            oMyFolderInfos.DestinationFolder = Paths(Resources)

            oMyFileInfos = New Client.Plugin.Base.Component.FileInfos(CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oMyFolderInfos.FileInfosList.Add(oMyFileInfos)


            Client.Plugin.Base.Component.FileSystem.FileCopy(oMyFolderInfos)

            ' No FileInfos entries are added to this second folder set, unlike the first, so which
            ' files reach the template folder depends on how FileCopy treats an empty list.
            oMyTemplateFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oMyTemplateFolderInfos.SourceFolder = Paths.SourceFilePath
            oMyTemplateFolderInfos.DestinationFolder = Paths.FullTemplatePath(Resources)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oMyTemplateFolderInfos)


            ' The path is built from the same destination folder and File_DestinationName_1 used
            ' in the copy, so Word opens the copied file and never the source file.
            objNewDocument = My.Component.ApplicationManager.Application.Documents.Open(System.IO.Path.GetFullPath((System.IO.Path.Combine(oMyFolderInfos.DestinationFolder, CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1")))))
            objNewDocument.Activate()

            If Not objNewDocument Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If

            ' SaveParamDocument receives the settings captured in PreInit; if PreInit has not run,
            ' pioUserParameters is still Nothing at this point.
            My.Component.Init.SaveParamDocument(pioUserParameters)
            My.Component.Init.FinalTasks(Resources, Paths)


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception

            Dim myWindowsAppEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4401_Init_Error)
            Trace.TraceError("Error : " & myWindowsAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw myWindowsAppEx

        Finally
            ' Only the local references are cleared; the opened document stays open in Word for
            ' the later phases.
            oMyFolderInfos = Nothing
            oMyFileInfos = Nothing
            oMyTemplateFolderInfos = Nothing
            objNewDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        ' +------------------+
        ' | END AU No.3x4401 |
        ' +------------------+  

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the starting state for the test: it removes the theme file that Test later looks
    ''' for and applies a theme to the active document.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' +------------------+
        ' | AU No.3x4401      |
        ' +------------------+
        Dim strThemeFile As String = ""
        Dim strTemplatePath As String = ""
        Dim themeFilePath As String = ""
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)

        Try

            ' When Word has no open document, the whole step is skipped and control goes straight
            ' to the base InitComplete.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                ' This is the same path that Test checks, so deleting it here means that any file
                ' Test later finds there must have been created after this point.
                strThemeFile = Paths.FullThemesPath(Resources) & "\" & CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_ThemeFile")
                If System.IO.File.Exists(strThemeFile) Then
                    ' Force file not ReadOnly 
                    System.IO.File.SetAttributes(strThemeFile, IO.FileAttributes.Normal)
                    System.IO.File.Delete(strThemeFile)
                End If

                ' Word's program path gives the base location of the installed themes; the file
                ' path below is built from its parent folder.
                strTemplatePath = My.Component.ApplicationManager.Application.Options.DefaultFilePath(Microsoft.Office.Interop.Word.WdDefaultFilePath.wdProgramPath)

                ' Resulting path: the parent of the program path, then the ThemesWord_Folder
                ' folder, then the Var_VerveTheme name with ".thmx" added.
                themeFilePath = Paths.GetParentFolder(strTemplatePath) & "\" & CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetBaseStringValue("ThemesWord_Folder") & "\" & CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_VerveTheme") & ".thmx"

                ' The theme is applied to the active document and saved straight away, so the
                ' document on disk already carries it when the user starts.
                My.Component.ApplicationManager.Application.ActiveDocument.ApplyDocumentTheme(themeFilePath)
                My.Component.ApplicationManager.Application.ActiveDocument.Save()

            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception

            Dim myWindowsAppEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4401_InitComplete_Error)
            Trace.TraceError("Error : " & myWindowsAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw myWindowsAppEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        ' +------------------+
        ' | END AU No.3x4401 |
        ' +------------------+ 

        Return MyBase.InitComplete()
    End Function
#End Region


#Region "PreTest"
    ''' <summary>
    ''' Runs four checks in order and returns the first non-Ok state, so a later check never runs
    ''' when an earlier one fails.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' +------------------+
        ' | AU No.3x4401      |
        ' +------------------+
        Dim objCurDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        Dim r As AssignedUnit.ReadyState
        Dim arrstrBookMarks As String()
        Try

            r = My.Component.PreTest.CommonTasks(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If

            My.Component.ApplicationManager.Activate()


            ' The working document is looked up by the same path that Init opened, the working
            ' folder plus File_DestinationName_1, and the same objCurDocument variable is then
            ' passed to the next two checks.
            r = My.Component.PreTest.GetDocument(Resources, objCurDocument, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If

            r = My.Component.PreTest.IsDocumentActive(Resources, objCurDocument)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If


            ' A one-element list that names the single bookmark the insertion point must be in for
            ' this unit.
            arrstrBookMarks = New String(0) {}
            arrstrBookMarks(0) = "e01"

            'Assure que le point d'insertion du curseur dans le document est un bookmark
            r = My.Component.PreTest.IsBookmarkOK(Resources, objCurDocument, arrstrBookMarks)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception

            Dim myWindowsAppEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4401_PreTest_Error)
            Trace.TraceError("Error " & myWindowsAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw myWindowsAppEx

        Finally
            objCurDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        ' +------------------+
        ' | END AU No.3x4401 |
        ' +------------------+ 

        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Scores the theme file the user saved, without changing the user's document: the file is
    ''' loaded into a hidden throwaway document and examined there.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' +------------------+
        ' | AU No.3x4401      |
        ' +------------------+
        Dim objCurDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim objTheme As Tools.OfficeTheme = New Tools.OfficeTheme
        Dim strThemeFile As String = ""
        Dim objNewDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim bIsFontThemeCorrect As Boolean() = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)

        ' The result object is created before the Try, so the caller's ByRef argument is set even
        ' when a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        objCurDocument = My.Component.ApplicationManager.Application.ActiveDocument
        Try
            'Verve theme open
            strThemeFile = Paths.FullThemesPath(Resources) & "\" & CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Var_ThemeFile")
            ' A wrong answer still returns an Ok state; the verdict is carried only by
            ' result.Score and result.Message.
            If Not System.IO.File.Exists(strThemeFile) Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' The fourth argument of Documents.Add is Visible, so False makes a hidden document
            ' that receives the candidate theme.
            objNewDocument = My.Component.ApplicationManager.Application.Documents.Add(, , , False)
            Try
                objNewDocument.ApplyDocumentTheme(strThemeFile)
            Catch ex As Runtime.InteropServices.COMException
                objNewDocument.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End Try

            'Scheme is Opulent
            bIsFontThemeCorrect = objTheme.IsVerveThemeOpulentColorAspectFont(objNewDocument.DocumentTheme)

            ' The hidden document is closed before the flags are read; the flags are already held
            ' in the array.
            objNewDocument.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

            ' Example: flags {False, True, True} return response C; with {True, False, True} this
            ' check passes and the next one returns D.
            If bIsFontThemeCorrect(0) = False Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Or is not short-circuiting, so both flags are evaluated; either one being False
            ' gives response D.
            If bIsFontThemeCorrect(1) = False Or bIsFontThemeCorrect(2) = False Then
                result.Score = 0
                result.Message = CType(Resources, Client.Plugin.Base.V1.ResourceManager).GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name, "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' A score of 100 is reached only when the theme file exists, loads, and all three
            ' flags are True.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception

            Dim myWindowsAppEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4401_Test_Error)
            Trace.TraceError("Error : " & myWindowsAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw myWindowsAppEx

        Finally
            objCurDocument = Nothing
            objTheme = Nothing
            objNewDocument = Nothing

        End Try
        ' On success this phase returns Ok directly and never calls the base Test, unlike the
        ' other phases.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name, "Ok")
        ' +------------------+
        ' | END AU No.3x4401 |
        ' +------------------+ 

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region


#Region "TestComplete"
    ''' <summary>
    ''' Restores the user's environment in a fixed order: document settings, then working and other
    ''' files, then application settings, then files left in the unit's folders.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' +------------------+
        ' | AU No.3x4401      |
        ' +------------------+
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        Try
            Dim r As AssignedUnit.ReadyState

            r = My.Component.TestComplete.CommonTasks(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When CommonTasks reports None, files in the working and template folders are
                ' still closed; the original None state is returned unless that closing fails, in
                ' which case its state is returned instead.
                If r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rClose As AssignedUnit.ReadyState

                    rClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                        Return rClose

                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If


            ' Document settings are restored before the working file (number 1) and other files
            ' are closed, and application settings only after that closing.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            r = My.Component.TestComplete.CloseOtherFiles(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If

            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' This final pass closes anything still open from the working folder or the template
            ' folder; a non-Ok result stops before the base TestComplete.
            r = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
                Return r
            End If


        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception

            Dim myWindowsAppEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myWindowsAppEx.ErrorNumber = CInt(enuExceptionNumber.AU3x4401_TestComplete_Error)
            Trace.TraceError("Error : " & myWindowsAppEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
            Throw myWindowsAppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, Reflection.MethodInfo.GetCurrentMethod.Name)
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
