' Runs one Excel exercise through the plugin lifecycle. PreInit checks the application and saves
' the user's settings, and Init copies the exercise workbook to the destination folder and opens
' it. InitComplete saves it, PreTest checks its state, Test scores three option buttons, and
' TestComplete closes files and restores the saved settings. In each phase a non-Ok ReadyState
' from a helper check ends the phase early and is returned unchanged. Other exceptions are wrapped
' in WindowsApplicationException with a phase-specific number, logged and rethrown.
' pioUserParameters carries state from PreInit to TestComplete, so PreInit must run before
' TestComplete restores.
Imports System.Runtime.InteropServices.Marshal
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Microsoft.Office.Interop.Excel
Imports System.IO

'Type AU - Action commune  - 38038
Friend Class AU4x4712
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' One error number per lifecycle phase, running 2005602 to 2005607 in phase order. A phase
    ''' sets its number only when it wraps an exception that is not already a
    ''' WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4712_PreInit_Error = 2005602
        AU4x4712_Init_Error = 2005603
        AU4x4712_InitComplete_Error = 2005604
        AU4x4712_PreTest_Error = 2005605
        AU4x4712_Test_Error = 2005606
        AU4x4712_TestComplete_Error = 2005607
    End Enum

    'Contient les paramètres utilisateur
    Private pioUserParameters As Tools.UserParameters

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the pioPaths field, which is declared outside this class; every source,
    ''' destination, personal and template folder used by the phases below comes through this
    ''' property.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region "Methods"

    ''' <summary>
    ''' If the application check is not Ok, its state is returned at once, so common tasks never run
    ''' and pioUserParameters stays unset. Only after the check passes are the settings handled and
    ''' the user parameters stored for TestComplete. On success the result comes from the base
    ''' PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'Test si l'application est lancée et si elle est sur le bon fichier
            Dim io_ready As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return io_ready
            End If
            'Manage dialog, settings ...
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            'Save Parameters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Throw alone rethrows with the original stack, and the exception keeps the error
            ' number it already carries instead of being wrapped a second time.
            Throw
        Catch e As Exception
            ' The original exception becomes the inner exception, so its details survive in the
            ' logged ToString. The end trace is written before throwing so start and end traces
            ' stay paired on this path too.
            Dim WindowsApplicationException As New WindowsApplicationException( _
                               "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                               & Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4712_PreInit_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw WindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies exactly one file pair from the source folder to the destination folder, then opens
    ''' the copy rather than the source. The workbook is left open after this method for
    ''' InitComplete and PreTest to use.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim objFoldersInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objWorkbook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            objFoldersInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            objFoldersInfos.SourceFolder = Paths.SourceFilePath
            objFoldersInfos.DestinationFolder = Paths(Resources)
            ' The single FileInfos entry pairs the File_SourceName_1 resource with
            ' File_DestinationName_1, so FileCopy handles just that one file.
            objFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFoldersInfos.FileInfosList.Add(objFileInfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFoldersInfos)
            'ouverture du document
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                Path.GetFullPath(Path.Combine(objFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkbook.Activate()
            'Applqtion
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator
            If Not objWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            'Dernière action avant de quitter l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch e As Exception
            Dim WindowsApplicationException As New WindowsApplicationException( _
                   "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                   & Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4712_Init_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw WindowsApplicationException
        Finally
            ' Clears the local references on every exit, the rethrows included, without closing
            ' the workbook.
            objWorkbook = Nothing
            objFileInfos = Nothing
            objFoldersInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves in place whichever workbook is active; the Count check skips the save when no workbook
    ''' is open, since ActiveWorkbook has nothing to return then.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim WindowsApplicationException As New WindowsApplicationException( _
                  "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                  & Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4712_InitComplete_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw WindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order, and the first non-Ok state is returned with all later
    ''' checks skipped. The application is activated after the common tasks and before the edit-mode
    ''' check. When every check passes, the result comes from the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim io_ready As AssignedUnit.ReadyState
        Dim objWorkbook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Manage common settings 
            io_ready = My.Component.PreTest.CommonTasks(Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            My.Component.ApplicationManager.Activate()

            'Test in edit mode
            io_ready = My.Component.PreTest.IsInEditMode(Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Recupere classeur 
            io_ready = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Test if the hide structure is hide
            io_ready = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Test if the worbook is active
            io_ready = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Test Nombre de Feuille
            io_ready = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Test nom de feuille 1
            io_ready = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, 0)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Test des boutons d'option
            io_ready = My.Component.PreTest.IsOptionButtonOK(Resources, objWorkbook, 2, 3)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If
            'Test du commentaire-non
            io_ready = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, 1, "H12")
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return io_ready
            End If

        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim WindowsApplicationException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4712_PreTest_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw WindowsApplicationException
        Finally
            ' Drops only the local reference; the workbook itself stays open for Test.
            objWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced by a new Result before anything else, so whatever object the caller
    ''' passed is not reused. The active workbook is read before the Try and before the start trace,
    ''' so a failure there is not wrapped with AU4x4712_Test_Error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim intStatusOptionshider As Integer
        Dim intStatusOptionsAfficher As Integer
        Dim intStatusOptionsToutAfficher As Integer
        Dim objWorkSheet As Worksheet = Nothing
        Dim objWorkBook As Workbook = Nothing
        Dim objControlFormatHider As ControlFormat = Nothing
        Dim objControlFormatAfficher As ControlFormat = Nothing
        Dim objControlFormatToutAfficher As ControlFormat = Nothing
        'Initialisation des objets et variables.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Excel worksheet collections start at 1, so index 2 is the second sheet. The three
            ' buttons are found on it by name: the QCMOptionButton resource followed by 1, 2 or 3.
            objWorkSheet = objWorkBook.Worksheets(2)
            'Contrôle état bouton Hider
            objControlFormatHider = objWorkSheet.Shapes.Item(Resources.GetStringValue("QCMOptionButton") + "1").ControlFormat
            ' An option button's ControlFormat.Value holds an Excel check state such as xlOn (1)
            ' or xlOff (-4146), and it is kept as an Integer so it can be compared with
            ' XlCheckBoxState.
            intStatusOptionshider = objControlFormatHider.Value
            'Contrôle état bouton afficher
            objControlFormatAfficher = objWorkSheet.Shapes.Item(Resources.GetStringValue("QCMOptionButton") + "2").ControlFormat
            intStatusOptionsAfficher = objControlFormatAfficher.Value
            'Contrôle état bouton Tout afficher
            objControlFormatToutAfficher = objWorkSheet.Shapes.Item(Resources.GetStringValue("QCMOptionButton") + "3").ControlFormat
            intStatusOptionsToutAfficher = objControlFormatToutAfficher.Value
            ' The option values are Excel check states. If all three buttons are off, the
            ' learner gets response A with score 0. If only button 2 is on, the learner gets
            ' response B with score 0. Every other combination scores 100, for example button
            ' 1 or button 3 on.
            If intStatusOptionshider = XlCheckBoxState.xlOff And intStatusOptionsAfficher = XlCheckBoxState.xlOff And intStatusOptionsToutAfficher = XlCheckBoxState.xlOff Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Both zero-score branches return here and tag the end trace with their response
                ' key. Only the full-score branch falls through to the trace tagged Ok. The
                ' Finally block still runs on these early returns.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf intStatusOptionshider = XlCheckBoxState.xlOff And intStatusOptionsAfficher = XlCheckBoxState.xlOn And intStatusOptionsToutAfficher = XlCheckBoxState.xlOff Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                ' The full-score message comes from the HtmlWellDone property and not from a
                ' GetStringValue key.
                result.Message = Resources.HtmlWellDone
            End If
        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch e As Exception
            Dim WindowsApplicationException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4712_Test_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw WindowsApplicationException
        Finally

            objWorkBook = Nothing
            objWorkSheet = Nothing
            objControlFormatHider = Nothing
            objControlFormatAfficher = Nothing
            objControlFormatToutAfficher = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Test builds its own Ok state instead of calling the base Test. The ready state is Ok for
        ' every score, so the grade is carried only by result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Starts tracing with Trace.WriteLine and Trace.Indent instead of DebutTrace. On the Ok path
    ''' it checks edit mode, closes the working file and then other files, restores the settings
    ''' saved in PreInit, and sweeps the destination and template folders. Only after all of that
    ''' does it defer to the base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim io_ready As AssignedUnit.ReadyState
        Trace.WriteLine("DEBUT function " & Me.GetType.ToString() & ".TestComplete")
        Trace.Indent()
        Try
            'Saving State
            io_ready = My.Component.TestComplete.CommonTasks(Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, files in the destination and template folders
                ' are still closed. A failed close replaces None with its own state, and otherwise
                ' None is returned. Any other non-Ok state is returned without closing.
                If io_ready.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all other files in any folders
                    Dim io_close As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If io_close.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return io_close
                    End If
                End If
                Return io_ready
            End If
            'Contrôle en mode édition
            io_ready = My.Component.PreTest.IsInEditMode(Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return io_ready
            End If
            'Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Close others files
            io_ready = My.Component.TestComplete.CloseOtherFiles(Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return io_ready
            End If
            'Restore the environnement
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            'Close all other files in any folders
            io_ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If io_ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return io_ready
            End If

        Catch WAE As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim WindowsApplicationException As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4712_TestComplete_Error
            Trace.TraceError("Error : " + WindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw WindowsApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
