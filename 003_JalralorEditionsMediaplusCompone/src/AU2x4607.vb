' Runs one assessed PowerPoint exercise through the plugin lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, which must run in that order because later phases
' read what earlier ones stored. PreInit checks the application and saves user settings into
' pioUserParameters. Init and TestComplete use those settings to apply them and later restore
' them. Init copies a source presentation into the working folder and opens it, PreTest checks
' that same copy, and Test scores the answer read from a built-in document property. Each phase
' returns any non-Ok helper state at once. Unexpected exceptions are wrapped with a per-method
' number from enuExceptionNumber.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools

Friend Class AU2x4607
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Attributs "
    ''' <summary>
    ''' Filled only at the end of a successful PreInit and later passed to Init's
    ''' SaveParamPresentation and FinalTasks and to TestComplete's restore calls. If PreInit returns
    ''' early or throws, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Propriétés "


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code in this class sees the
    ''' PowerPoint-specific Paths type. Calls made through a base-typed reference still reach the
    ''' base member. Paths(Resources) elsewhere calls this object's default member to get the
    ''' working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

    ''' <summary>
    ''' The steps run in a fixed order: installation check, emptying the template folder, the dialog
    ''' check, common tasks, then saving the parameters. A failed installation check therefore
    ''' leaves the template folder untouched.
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState

            'PreInit - Check if Product is Installed
            oReturn = My.Component.PreInit.isApplicationInstalled(Resources)

            ' A non-Ok state from a helper is returned as is, with the trace closed first. This is
            ' a normal early exit, not an exception.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReturn
            End If

            'PreInit - Empty Templates folders
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.FullTemplatePath(Resources))

            'PreInit - Check if initial dialog box are closed
            oReturn = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' By this point the template folder has already been emptied, so a dialog-box failure
            ' still leaves it empty.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReturn
            End If

            'PreInit - Common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'PreInit - Save parameters
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'PreInit - End

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            ' An exception that is already a WindowsApplicationException is rethrown unchanged. It
            ' keeps its own ErrorNumber and is not logged a second time here.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped, given the PreInit error number, logged through
            ' Trace.TraceError and thrown. The original exception is kept as the inner exception.
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_PreInit_Error
            Trace.TraceError("Error : " & ewae.ToString())

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw ewae

        End Try

        'TraceHelp - 
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every check was Ok and pioUserParameters has been saved. The base
        ' class's state then becomes the phase result.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Only references are held here. The Finally block clears them but does not close the
        ' opened presentation, which stays open for InitComplete and PreTest.
        Dim fdFolders As Client.Plugin.Base.Component.FolderInfos
        Dim fiFiles As Client.Plugin.Base.Component.FileInfos
        Dim fdNewPaths As Client.Plugin.Base.Component.FolderInfos
        Dim oFichier As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            'Init - Files
            fdFolders = New Client.Plugin.Base.Component.FolderInfos
            ' One file pair is copied from the source folder into the working folder given by
            ' Paths(Resources). The source and destination names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1.
            fdFolders.SourceFolder = Paths.SourceFilePath
            fdFolders.DestinationFolder = Paths(Resources)
            fiFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fdFolders.FileInfosList.Add(fiFiles)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fdFolders)

            'Init - Open file
            My.Component.ApplicationManager.Application.Activate()
            ' The path is rebuilt from the same destination folder and name that PreTest later
            ' combines, so both must change together. Open is called with ReadOnly and Untitled
            ' set to false and WithWindow set to true. The copy therefore opens editable, under
            ' its own file name, in a visible window.
            oFichier = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(fdFolders.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation.
            If oFichier Is Nothing = False Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            'Init - Final tasks
            My.Component.Init.SaveParamPresentation(pioUserParameters)
            ' FinalTasks receives the parameters captured in PreInit, after SaveParamPresentation
            ' has recorded the presentation settings.
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

        Catch ex As Exception
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_Init_Error
            Trace.TraceError("Error : " & ewae.ToString())

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw ewae

        Finally
            'Close Object
            fdFolders = Nothing
            ' Clearing these variables only drops local references. The presentation itself
            ' remains open in PowerPoint.
            fiFiles = Nothing
            fdNewPaths = Nothing
            oFichier = Nothing

        End Try

        'TraceHelp - 
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Dim oFichier As Microsoft.Office.Interop.PowerPoint.Presentation

        Try
            'Open and select the first shape
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then

                ' Works on whichever presentation is active, with no path check. The check that
                ' the expected file is the one open happens later, in PreTest. When no
                ' presentation is open, all of this is skipped and the base result is still
                ' returned.
                oFichier = My.Component.ApplicationManager.Application.ActivePresentation()

                'InitComplete - Common tasks
                My.Component.InitComplete.CommonTasks(oFichier)

                ' When the FileProperties control reports itself pressed, executing it once
                ' toggles it back. FileSave then writes the active presentation to disk after
                ' CommonTasks has run.
                If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties") Then
                    My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
                End If

                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw

        Catch ex As Exception
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_InitComplete_Error
            Trace.TraceError("Error : " & ewae.ToString())

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw ewae

        End Try

        'TraceHelp - 
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Starts as Nothing and is handed to GetPresentation. IsPresentationActive, TagOk and
        ' SlidesOk then read it in turn.
        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try

            'PreTest - Common tasks
            Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState
            oReturn = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order: common tasks, presentation lookup, active-window
            ' check, tag check and slide check. The first non-Ok state is returned and the
            ' remaining checks are skipped.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'PreTest - Open and select the first shape
            My.Component.ApplicationManager.Activate()
            ' This path must match the file Init copied and opened, namely Paths(Resources)
            ' combined with File_DestinationName_1 and made absolute.
            oReturn = My.Component.PreTest.GetPresentation(Resources, oPresentation, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'PreTest - Check if the correct presentation is visible
            oReturn = My.Component.PreTest.IsPresentationActive(Resources, oPresentation)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'PreTest - Check 
            oReturn = My.Component.PreTest.TagOk(Resources, oPresentation)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

            'PreTest - Check 
            oReturn = My.Component.PreTest.SlidesOk(Resources, oPresentation, 4)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oReturn
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw

        Catch ex As Exception
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_PreTest_Error
            Trace.TraceError("Error : " & ewae.ToString())

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw ewae

        Finally

            'Close Object
            oPresentation = Nothing

        End Try

        'TraceHelp - 
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        ' The caller's result reference is replaced with a fresh object before any scoring. Every
        ' return path therefore leaves a new Score and Message.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' This read happens before the Try. An exception raised here propagates as is, without the
        ' Test_Error wrapping or the closing trace.
        oPresentation = My.Component.ApplicationManager.Application.ActivePresentation

        Try
            'Test - Get useful values
            Dim propertyValue As String = Me.GetPropertyContentState(oPresentation)

            ' Nothing comes back when the property's Value converts to Nothing. That case scores 0
            ' with the Html_Response_A message.
            If propertyValue Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf propertyValue.ToLower <> Resources.GetStringValue("Var_TextToInsert").ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when the property equals the expected text from
            ' Var_TextToInsert, ignoring case.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw

        Catch ex As Exception
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_Test_Error
            Trace.TraceError("Error : " & ewae.ToString())

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw ewae

        Finally

            'Close Object
            oPresentation = Nothing

        End Try

        'TraceHelp - 
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Unlike the other phases, this one returns its own Ok state and does not call the base
        ' Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            'TestComplete - Common tasks
            Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The common tasks decide whether the cleanup sequence below runs at all.
            oReturn = My.Component.TestComplete.CommonTasks(Resources)
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Cleanup of the working folders is attempted only for a None state. If that cleanup
                ' fails, its own state is returned in place of the None. Any other non-Ok state is
                ' returned with no cleanup.
                If oReturn.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' This runs the same folder cleanup that the normal path performs near the
                    ' end, covering both the working folder and the template folder.
                    Dim rTest As Client.Plugin.Base.AssignedUnit.ReadyState
                    rTest = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If rTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'TraceHelp - 
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return rTest
                    End If
                End If

                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

            'TestComplete - Restore Param Presentation
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)

            'TestComplete - Close File if it's opened and verbose an Error Message if the file was modified by the user
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'TestComplete - Close all presentations
            oReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The state from CloseWorkingFile is not inspected. Only CloseOtherFiles can stop the
            ' sequence at this point.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

            'TestComplete - Restore Param Application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            'TestComplete - Close all presentations on jalralor folders
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' The application settings are restored before this cleanup, so they are back in place
            ' even if this step returns a non-Ok state.
            If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'TraceHelp - 
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oReturn
            End If

            'TestComplete - Power Point is automatically closed
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            ' Already-wrapped exceptions pass through untouched, as in the other phases.
            Throw

        Catch ex As Exception
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_TestComplete_Error
            Trace.TraceError("Error : " & ewae.ToString())

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw ewae

        End Try

        'TraceHelp - 
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only after QuitAppForHiddenPresentation, with every checked step Ok.
        Return MyBase.TestComplete()

    End Function

#End Region


#Region " Fonctions private "

    ''' <summary>
    ''' Reads a built-in document property through late binding. It uses InvokeMember for
    ''' BuiltInDocumentProperties, then Item, then Value, so no typed Office property interfaces are
    ''' needed. The property is chosen by the fixed index 32 passed to Item, so reading a different
    ''' property means changing that argument.
    ''' </summary>
    Private Function GetPropertyContentState(ByVal oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As String
        'TraceHelp - 
        TraceHelp.DebutTrace(Me.GetType.ToString(), "GetPropertyContentState")

        Dim objWorkBook As Object
        Dim objDocProperty As Object

        Try
            Dim strValue As String
            objWorkBook = oPresentation.GetType.InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, oPresentation, New Object() {})
            objDocProperty = objWorkBook.GetType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, objWorkBook, New Object() {32})
            ' CStr turns a Value of Nothing into Nothing, which Test handles in its first branch.
            strValue = CStr(objDocProperty.GetType.InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, objDocProperty, New Object() {}))
            Trace.TraceInformation("Retour : " & strValue)
            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetPropertyContentState", "oValue")
            Return strValue

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetPropertyContentState")

            ' WindowsApplicationException is rethrown. Any other failure is logged and turned into
            ' a returned value below.
            Throw
        Catch ex As Exception
            Dim ewae As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ewae = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du GetPropertyContentState de la classe : " & Me.GetType().ToString(), ex)
            ewae.ErrorNumber = enuExceptionNumber.AU2x4607_GetPropertyContentState_Error
            Trace.TraceError("Error : " & ewae.ToString())
            'TraceHelp - 
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetPropertyContentState", "chaîne vide")
            ' A failed read is returned to Test as a value to compare, not as an exception. Test
            ' never sees the GetPropertyContentState error number except in the trace log.
            Return ""

        Finally

            'Close Object
            objWorkBook = Nothing
            objDocProperty = Nothing

        End Try


    End Function


#End Region

    ''' <summary>
    ''' Each method has its own number, from 2032003 to 2032009. The number is written to
    ''' ErrorNumber on the exceptions this class wraps, so a logged error can be traced back to its
    ''' phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x4607_PreInit_Error = 2032003
        AU2x4607_Init_Error = 2032004
        AU2x4607_InitComplete_Error = 2032005
        AU2x4607_PreTest_Error = 2032006
        AU2x4607_Test_Error = 2032007
        AU2x4607_TestComplete_Error = 2032008
        AU2x4607_GetPropertyContentState_Error = 2032009
    End Enum

End Class
