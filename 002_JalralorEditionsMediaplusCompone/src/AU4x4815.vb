' Runs one Excel exercise through the plugin phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each overriding the base manager. PreInit saves the user's parameters in
' pioUserParameters, and TestComplete hands that same object back for restoring, so both phases
' must run on one instance. Init copies the exercise workbook to the destination folder and opens
' it in Excel. PreTest runs a chain of checks on that copy, and Test grades four cells on its
' second sheet. Every phase pairs DebutTrace with FinTrace on each exit, passes
' WindowsApplicationException through unchanged and wraps any other exception with that phase's
' error number.
Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Xl = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' On success each phase returns the base class's result for that phase, except Test, which builds
''' its own Ok state.
''' </summary>
Class AU4x4815
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Erreurs"
    ''' <summary>
    ''' One number per phase, each set on the wrapping WindowsApplicationException in that phase's
    ''' general Catch so callers can tell which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4815_PreInit_Error = 2005720
        AU4x4815_Init_Error = 2005721
        AU4x4815_InitComplete_Error = 2005722
        AU4x4815_PreTest_Error = 2005723
        AU4x4815_Test_Error = 2005724
        AU4x4815_TestComplete_Error = 2005725
    End Enum
#End Region

#Region "Déclaration des variables"
    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and read back by RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit returned early on a non-Ok state or threw before the save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Implémentation des variables"

#Region "Implémentation du Guid"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim guidReturn As System.Guid

            Return guidReturn
        End Get
    End Property
#End Region

#Region "Proprétés de résultat"
    ''' <summary>
    ''' Shadows the base Paths so that Me.Paths in this class reads and writes the base field
    ''' pioPaths through this typed property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region "Implémentation des méthodes"

#Region "PreInit"
    ''' <summary>
    ''' Methode de la PreInit
    ''' </summary>
    ''' <returns>le state</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every way out of the method, including early returns and both Catch blocks, calls
        ' FinTrace so each DebutTrace is closed exactly once.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'On vérifie si on a bien tous ce qu'il faut pour effectuer la PréInit
            Dim ioreadystate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid application state is returned at once: the common tasks and the parameter
            ' save are skipped and the base PreInit is not called.
            If ioreadystate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ioreadystate
            End If

            'On effectue toutes les tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            'On sauvegarde les paramétres de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4815_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when validation, common tasks and the save all succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Methode de la Init
    ''' </summary>
    ''' <returns>le state</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pifile As FileInfos
        Dim pifolder As FolderInfos
        Dim myWb As Xl.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            'On initialise l'objet "Dossier"
            pifolder = New FolderInfos
            ' The source folder is the same SourceFilePath that PreInit gave to SaveParamUser and
            ' that FinalTasks receives below.
            pifolder.SourceFolder = Me.Paths.SourceFilePath
            ' PreTest and TestComplete build the working-copy location from this same
            ' Paths(Resources) expression, so all three phases agree on the folder.
            pifolder.DestinationFolder = Me.Paths(Resources)

            'On initialise l'objet "Fichier"
            pifile = New FileInfos(CType(Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            ' The list holds a single entry whose source and destination names come from
            ' resources; the destination name is reused when opening the file here and when
            ' checking it in PreTest.
            pifolder.FileInfosList.Add(pifile)

            ' on effectue la copy
            Client.Plugin.Base.Component.FileSystem.FileCopy(pifolder)

            ' Path.Combine joins the destination folder and file name, and GetFullPath turns the
            ' result into an absolute path, so a folder D and name N open as the full path of D\N.
            myWb = CType(My.Component.ApplicationManager.Application, Xl._Application).Workbooks.Open(Path.GetFullPath(Path.Combine(pifolder.DestinationFolder, CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))

            CType(myWb, Xl._Workbook).Activate()
            ' The setting applies to the whole Excel application, so comment indicators are hidden
            ' in every open workbook, not only in this one.
            CType(My.Component.ApplicationManager.Application, Xl._Application).DisplayCommentIndicator = Xl.XlCommentDisplayMode.xlNoIndicator

            If myWb IsNot Nothing Then

                ' After Activate, the active window is the opened workbook's window, which is
                ' maximized.
                CType(My.Component.ApplicationManager.Application, Xl._Application).ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized

            End If

            ' On effectue toutes les tâches communes de fin.
            My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(CType(Me.Paths, Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4815_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            ' Only the local references are cleared; the workbook itself stays open in Excel for
            ' the user to work on.
            myWb = Nothing
            pifile = Nothing
            pifolder = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Methode de la InitComplete
    ''' </summary>
    ''' <returns>le state</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' The save happens only when at least one workbook is open, and it targets whatever
            ' workbook is active at that moment.
            If CType(My.Component.ApplicationManager.Application, Xl._Application).Workbooks.Count > 0 Then CType(CType(My.Component.ApplicationManager.Application, Xl._Application).ActiveWorkbook, Xl._Workbook).Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4815_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Methode de la PreTest
    ''' </summary>
    ''' <returns>le state</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWb As Xl.Workbook = Nothing


        ' The checks run in a fixed order; the first one that is not Ok is returned and the rest
        ' are skipped, and the base PreTest runs only when all pass.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'On vérifie si on a bien tous ce qu'il faut pour effectuer la PréTest
            pioReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

                Return pioReadyState
            End If

            'On active Excel
            My.Component.ApplicationManager.Activate()


            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            'Verification présence Fichier en mode édition
            pioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWb, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' This check receives only the destination file name, not the workbook object.
            pioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, CType(Resources, ResourceManager).GetStringValue("File_DestinationName_1"))

            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            'Verification Active WorkBook
            pioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWb)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            'Verification nombre de feuilles du classeur
            pioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWb)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWb, 0)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            ' The two comment checks read the cells L13 and J16, passing 1 and 2 respectively.
            pioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 1, "L13")
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            pioReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWb, 2, "J16")
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

            'Verification classeur partagé. 
            pioReadyState = My.Component.PreTest.IsShared(Me.Resources, oWb)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4815_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        Finally
            oWb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Methode de la Test
    ''' </summary>
    ''' <returns>le state</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim WorkSheet As Xl.Worksheet = Nothing
        Dim myWb As Xl.Workbook = Nothing

        ' The caller's Result is replaced before anything else, so the old object is dropped even
        ' if grading throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        myWb = CType(My.Component.ApplicationManager.Application, Xl._Application).ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Excel's Worksheets collection is one-based, so index 2 is the second sheet.
            WorkSheet = CType(CType(myWb, Xl._Workbook).Worksheets(2), Xl.Worksheet)

            ' Range.Text is the formatted text the cell displays, so a value showing "12,50" does
            ' not match an expected "12.5"; the Or operator evaluates all four comparisons, and
            ' any one mismatch fails the answer.
            If CType(WorkSheet.Range("D5").Text.ToString <> CType(Resources, ResourceManager).GetStringValue("Var_ValueD5") Or _
            WorkSheet.Range("D6").Text.ToString <> CType(Resources, ResourceManager).GetStringValue("Var_ValueD6") Or _
            WorkSheet.Range("D10").Text.ToString <> CType(Resources, ResourceManager).GetStringValue("Var_ValueD10") Or _
            WorkSheet.Range("D11").Text.ToString <> CType(Resources, ResourceManager).GetStringValue("Var_ValueD11"), Boolean) Then

                ' A wrong answer still returns Ok: the ready state reports that the test ran, and
                ' the score and message carry the outcome.
                result.Score = 0
                result.Message = CType(Resources, ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' All four cells matched; there is no partial score between 0 and 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4815_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        Finally
            myWb = Nothing
            WorkSheet = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' A new Ok state is returned instead of calling MyBase.Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Methode de la TestComplete
    ''' </summary>
    ''' <returns>le state</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' When the common tasks return None, every file in the destination and template
            ' folders is closed first; the None state is then returned unless that closing fails,
            ' in which case the closing state is returned.
            pioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim poSate As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If poSate.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return poSate
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If

            ' Reuses the PreTest edit-mode check, so a cell still being edited stops the cleanup
            ' before any file is closed.
            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If

            ' The return value of this close is not checked, so the flow continues to
            ' CloseOtherFiles either way.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'On ferme tous les autres fichiers ouvert
            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If

            'On restore les paramétres de l'utilisateur 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' The same folder-wide close as in the None branch runs as the final cleanup step.
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If pioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pioReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4815_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class
