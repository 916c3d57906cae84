' Runs one Excel exercise through the lifecycle that its base manager drives. PreInit checks the
' application and saves the user's settings. Init copies two exercise files and opens the first,
' and InitComplete swaps in a custom proofing dictionary under the current user's registry.
' PreTest checks that the workbook is ready, Test grades three cells, and TestComplete closes
' files, restores the settings and puts the registry back. The registry state lives in two lists
' that InitComplete fills and ResetRegistry reads, so InitComplete must run before any reset if
' the earlier dictionaries are to come back.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports Xl = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp

Imports Microsoft.Win32

''' <summary>
''' The public steps share one error pattern: a WindowsApplicationException raised further down is
''' rethrown unchanged, while any other exception is wrapped with this class's name and the matching
''' enuExceptionNumber, logged with Trace.TraceError and rethrown. DebutTrace and FinTrace bracket
''' each step and its exits in the trace.
''' </summary>
Friend Class AU4x4802 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumération"
    ''' <summary>
    ''' Error numbers set on the wrapped exception by the method each member is named after, so a
    ''' logged failure points back to the step that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4802_PreInit_Error = 2005624
        AU4x4802_Init_Error = 2005625
        AU4x4802_InitComplete_Error = 2005626
        AU4x4802_PreTest_Error = 2005627
        AU4x4802_Test_Error = 2005628
        AU4x4802_TestComplete_Error = 2005629
        AU4x4802_ResetRegistry_Error = 2005845
        AU4x4802_GetDicRegistryValues_Error = 2005630
        AU4x4802_ClearDicRegistryValues_Error = 2005631
        AU4x4802_SetNewDicRegistryValues_Error = 2005632
        AU4x4802_RestoreDicRegistryValues_Error = 2005633
        AU4x4802_KeyProofingExist_Error = 2005842
    End Enum
#End Region

#Region "Private"
    ''' <summary>
    ''' User settings captured by PreInit and passed back to RestoreParamUser in TestComplete; it
    ''' stays Nothing if PreInit failed before saving them.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Snapshot of one value under the custom dictionaries key: its name, its RegistryValueKind and
    ''' its data, so RegistryKey.SetValue can write it back later with the same kind.
    ''' </summary>
    Private Class RegistryValue
        Public Sub New(ByVal name As String, ByVal type As RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Private pieType As RegistryValueKind
        Public Property Type() As RegistryValueKind
            Get
                Return pieType
            End Get
            Set(ByVal value As RegistryValueKind)
                pieType = value
            End Set
        End Property

        Private pisName As String
        Public Property Name() As String
            Get
                Return pisName
            End Get
            Set(ByVal value As String)
                pisName = value
            End Set
        End Property

        Private pioValue As Object
        Public Property Value() As Object
            Get
                Return pioValue
            End Get
            Set(ByVal value As Object)
                pioValue = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Two separate snapshots of the same registry values. The old list keeps the original names
    ''' for RestoreDicRegistryValues, while SetNewDicRegistryValues renames entries of the new list
    ''' in place; that is why GetDicRegistryValues builds distinct objects for each list. Both stay
    ''' Nothing until InitComplete finds the key.
    ''' </summary>
    Private pioRegistryOldDictionnaries As List(Of RegistryValue)
    Private pioRegistryNewDictionnaries As List(Of RegistryValue)

#End Region

#Region "Manager"

#Region "Property"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'Pas de guid pour une Assigned Unit
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Excel component's Paths type by casting the shared pioPaths
    ''' field. This gives access to SourceFilePath, PersonalFolder, TemplateFolder and the folder
    ''' read through Paths(Resources).
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Public"

    ''' <summary>
    ''' Stops with the validation result if the application is not Ok. Otherwise it runs the Excel
    ''' common tasks, keeps the user parameters for TestComplete and returns the base PreInit
    ''' result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim Result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not Result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreInit") : Return Result : End If

            'Information specific of Product Excel
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '----------------------------------------------
            'Save of the Parameters (PRIVATE FOLDER)
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' An exception already wrapped and numbered deeper down is passed on unchanged once
            ' the trace is closed.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_PreInit_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw objWindowsAppEx
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the two source/destination file pairs named in Resources from SourceFilePath into the
    ''' folder given by Paths(Resources). It then opens the first destination file in the managed
    ''' Excel instance and sets up its display before FinalTasks runs.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFileInfos As FileInfos
        Dim pioFolderInfos As FolderInfos
        Dim oWb As Xl.Workbook = Nothing

        Try
            pioFolderInfos = New FolderInfos
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            ' PreTest and TestComplete use the same Paths(Resources) folder, so the workbook they
            ' check and close is the copy made here.
            pioFolderInfos.DestinationFolder = Paths(Resources)

            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' The second pair is copied alongside the first but is not opened; only
            ' File_DestinationName_1 becomes the working workbook.
            pioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            'Copy des fichiers Source et Destination
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

            ' GetFullPath normalizes the combined path before Excel opens it; PreTest rebuilds the
            ' same path to locate this workbook.
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(pioFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating it makes it the ActiveWindow that the maximize step below acts on, and
            ' the ActiveWorkbook that Test later grades.
            oWb.Activate()

            '----------------------------------------------
            ' Hide All comments
            '----------------------------------------------
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Xl.XlCommentDisplayMode.xlNoIndicator

            '----------------------------------------------
            ' Maximize Window
            '----------------------------------------------
            If Not oWb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized
            End If

            '----------------------------------------------
            'Information specific of Product Excel
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_Init_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw objWindowsAppEx
        Finally
            ' Only the local references are dropped here; the workbook itself stays open in Excel.
            oWb = Nothing
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Saves the active workbook, then replaces the user's custom proofing dictionaries so that
    ''' JALRALOR.DIC is listed first, keeping a copy of the previous entries for ResetRegistry.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim objKey As RegistryKey = Nothing

        Try

            ' ActiveWorkbook is read only when at least one workbook is open.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            'Enregistrement des dictionnaires existants
            objKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
            ' When the key is missing, nothing is changed and the lists keep their previous value,
            ' which is Nothing on a first run.
            If Not objKey Is Nothing Then

                ' Fresh lists on each call, so a repeated InitComplete does not append to an
                ' earlier snapshot.
                pioRegistryOldDictionnaries = New List(Of RegistryValue)
                pioRegistryNewDictionnaries = New List(Of RegistryValue)

                ' Order matters. The values must be read before ClearDicRegistryValues deletes
                ' them all, and the key must be empty before SetNewDicRegistryValues writes the
                ' shifted names, so old and new names cannot mix.
                GetDicRegistryValues(objKey)
                ClearDicRegistryValues(objKey)
                SetNewDicRegistryValues(objKey)
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_InitComplete_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objWindowsAppEx
        Finally
            ' The key was opened writable and is closed here whether the steps above succeeded or
            ' threw.
            If Not objKey Is Nothing Then
                objKey.Close()
            End If
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the readiness checks in sequence and returns the first non-Ok state, so each later
    ''' check can assume the earlier ones passed; the activity and sheet checks use the workbook
    ''' located by GetWorkBook.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        Dim oResultat As AssignedUnit.ReadyState
        Dim oWb As Xl.Workbook = Nothing

        Try
            '----------------------------------------------
            'Parametres communs
            oResultat = My.Component.PreTest.CommonTasks(Resources)
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            My.Component.ApplicationManager.Activate()

            '----------------------------------------------
            ' L'application doit être dans état EditMode
            oResultat = My.Component.PreTest.IsInEditMode(Resources)
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' The WorkBook must exists
            oResultat = My.Component.PreTest.GetWorkBook(Resources, oWb, IO.Path.GetFullPath(IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' The WorkBook must be hide
            oResultat = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' The WorkBook must be active
            oResultat = My.Component.PreTest.IsWorkBookActive(Resources, oWb)
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' Verify the number of Sheets
            oResultat = My.Component.PreTest.IsSheetNumberOK(Resources, oWb)
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' Verify the name of Sheets
            oResultat = My.Component.PreTest.IsSheetsNameOK(Resources, oWb, 0)
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' Is the cell active of the Sheet ?
            Dim oCell(,) As Object = New Object(2, 1) {{1, "D11"}, {1, "D13"}, {1, "C31"}}
            oResultat = My.Component.PreTest.IsValidCell(Resources, oWb, oCell)
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If

            '----------------------------------------------
            ' Verify the Comment is missing
            oResultat = My.Component.PreTest.IsCommentOK(Resources, oWb, 1, "K50")
            If Not oResultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "PreTest") : Return oResultat : End If


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_PreTest_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw objWindowsAppEx
        Finally
            oWb = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the first sheet of the active workbook. Each of D11, D13 and C31 must contain its
    ''' Var_Correction text and must not contain its Var_Error text. The first cell that fails gives
    ''' score 0 with Html_Response_A; only when all three pass is the score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWb As Xl.Workbook = Nothing
        Dim oWsh As Xl.Worksheet = Nothing
        Dim oRange As Xl.Range = Nothing
        ' The ByRef result is replaced before any check runs, so the caller holds a new Result
        ' even if grading throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' Reads whichever workbook is active; PreTest is where the code checks that it is the
        ' exercise workbook.
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Sheets is 1-based in the Excel object model, so this is the first sheet.
            oWsh = oWb.Sheets(1)
            ' An empty cell makes Value2 Nothing. It is then read as an empty string, which
            ' gives a score of 0.
            oRange = oWsh.Range("D11")
            ' Example: if D11 contains Var_Correction1 and not Var_Error1, both tests are false
            ' and grading moves on to D13. If it also contains Var_Error1, the second test is true
            ' and the score is 0. Or evaluates both sides, so the cell is converted twice.
            If Convert.ToString(oRange.Value2).IndexOf(Resources.GetStringValue("Var_Correction1")) = -1 Or Convert.ToString(oRange.Value2).IndexOf(Resources.GetStringValue("Var_Error1")) <> -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' The ready state is Ok even for a wrong answer: it reports that grading ran, and
                ' the score carries the outcome.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oRange = oWsh.Range("D13")
            ' Same rule for D13, with the second correction and error pair.
            If Convert.ToString(oRange.Value2).IndexOf(Resources.GetStringValue("Var_Correction2")) = -1 Or Convert.ToString(oRange.Value2).IndexOf(Resources.GetStringValue("Var_Error2")) <> -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oRange = oWsh.Range("C31")
            ' Same rule for C31, with the third pair.
            If Convert.ToString(oRange.Value2).IndexOf(Resources.GetStringValue("Var_Correction3")) = -1 Or Convert.ToString(oRange.Value2).IndexOf(Resources.GetStringValue("Var_Error3")) <> -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '----------------------------------------------
            ' Assignation du Score
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_Test_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw objWindowsAppEx
        Finally
            oWb = Nothing
            oWsh = Nothing
            oRange = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears the exercise down in order. It checks the common state, closes the working and other
    ''' workbooks, restores user parameters, clears the exercise and template folders and finally
    ''' restores the dictionary registry values.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim pioResult As AssignedUnit.ReadyState
        Dim pieAppState As My.Component.ApplicationManager.EnuApplicationSate
        Dim objKey As RegistryKey = Nothing

        Try

            '----------------------------------------------
            'Parametres communs au produit
            pioResult = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks fail, the normal cleanup below is skipped. This branch does
            ' what it still can and returns that failing state.
            If Not pioResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state triggers a forced close of the files in the exercise and template
                ' folders; if that fails, its result is returned instead of the original state.
                If pioResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On force la fermeture des fichiers ouverts dans le dossier Jalralor
                    'Et vérifiant que le fichier n'est pas déjà ouvert
                    Dim oResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "TestComplete") : Return oResult : End If
                End If
                ' The registry is reset here only when Excel is hidden or has exited. While Excel
                ' is still running and visible, the swapped dictionaries stay in place and the
                ' non-Ok state is returned.
                pieAppState = My.Component.ApplicationManager.IsApplicationAlive
                If pieAppState = My.Component.ApplicationManager.EnuApplicationSate.NotVisible Or pieAppState = My.Component.ApplicationManager.EnuApplicationSate.HasExited Then
                    ResetRegistry()
                End If
                FinTrace(Me.GetType.ToString, "TestComplete") : Return pioResult
            End If

            '----------------------------------------------
            ' L'application doit être dans état EditMode
            pioResult = My.Component.PreTest.IsInEditMode(Resources)
            If Not pioResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "TestComplete") : Return pioResult : End If

            '----------------------------------------------
            'Fermeture du WorkBook de Travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '----------------------------------------------
            'Fermeture des autres Workbooks
            pioResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not pioResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "TestComplete") : Return pioResult : End If

            '----------------------------------------------
            'Restore des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '----------------------------------------------
            'Suppression de l'ensemble des fichiers des
            'dossiers template et exercice de l'utilisateur
            pioResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not pioResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then : FinTrace(Me.GetType.ToString, "TestComplete") : Return pioResult : End If

            '----------------------------------------------
            ' Rétablissement de la base de registre
            ResetRegistry()

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_TestComplete_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objWindowsAppEx
        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Deletes every value under the custom dictionaries key, including the JALRALOR.DIC entry
    ''' added by InitComplete. It then writes back the snapshot in pioRegistryOldDictionnaries with
    ''' the original names and kinds.
    ''' </summary>
    Private Sub ResetRegistry()
        DebutTrace(Me.GetType.ToString, "ResetRegistry")
        Dim objKey As RegistryKey = Nothing

        Try

            '----------------------------------------------
            'Suppression des dictionnaires créés et rétablissement
            'des dictionnaires existants
            objKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", True)
            ' A missing key leaves nothing to clear or restore, and the snapshot lists are left as
            ' they are.
            If Not objKey Is Nothing Then
                ClearDicRegistryValues(objKey)
                RestoreDicRegistryValues(objKey)
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "ResetRegistry")
            Throw
        Catch ex As Exception
            Dim oWindowsAppEx As New WindowsApplicationException("Une erreur est survenue dans la fonction ResetRegistry du point : " & Me.GetType.ToString, ex)
            oWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_ResetRegistry_Error
            Trace.TraceError("Error : " & oWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "ResetRegistry")
            Throw oWindowsAppEx
        Finally
            If Not objKey Is Nothing Then
                objKey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Records each value under the key twice, as two distinct RegistryValue objects, so renaming
    ''' the new copy never alters the old one. An empty key leaves both lists empty.
    ''' </summary>
    Private Sub GetDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")

        Try
            ' Both lists must already exist; InitComplete creates them just before calling this.
            For Each sName As String In regKey.GetValueNames
                pioRegistryOldDictionnaries.Add(New RegistryValue(sName, regKey.GetValueKind(sName), regKey.GetValue(sName)))
                pioRegistryNewDictionnaries.Add(New RegistryValue(sName, regKey.GetValueKind(sName), regKey.GetValue(sName)))
            Next

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw
        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_GetDicRegistryValues_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            Throw objWindowsAppEx
        End Try

    End Sub

    ''' <summary>
    ''' Removes all values under the key. A failing deletion is wrapped with the
    ''' ClearDicRegistryValues error number, and values already deleted are not put back.
    ''' </summary>
    Private Sub ClearDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        DebutTrace(Me.GetType.ToString, "ClearDicRegistryValues")

        Try
            ' GetValueNames returns an array taken before the loop, so deleting values while
            ' iterating does not disturb it.
            For Each sName As String In regKey.GetValueNames
                regKey.DeleteValue(sName)
            Next sName

        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ClearDicRegistryValues du point : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_ClearDicRegistryValues_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "ClearDicRegistryValues")
            Throw objWindowsAppEx
        End Try

    End Sub

    ''' <summary>
    ''' Puts JALRALOR.DIC under the name 1 and shifts each earlier entry up by one language
    ''' position, so the new entry does not overwrite it.
    ''' </summary>
    Private Sub SetNewDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        DebutTrace(Me.GetType.ToString, "SetNewDicRegistryValues")

        Try
            'Ajout du dictionnaire dans le 1er code de langue
            '--------------------------------------------------
            regKey.SetValue("1", "JALRALOR.DIC", RegistryValueKind.String)
            For Each oCurrent As RegistryValue In pioRegistryNewDictionnaries
                Select Case oCurrent.Type
                    Case RegistryValueKind.String
                        ' Example: an existing String value named 1 becomes 2, and one named 2
                        ' becomes 3. A name that is not an integer makes CType throw, and the
                        ' error is wrapped below.
                        oCurrent.Name = (CType(oCurrent.Name, Integer) + 1).ToString
                    Case RegistryValueKind.Binary
                        'Structure du Name
                        'Code langue_mot d'exception
                        'Exemple : 1_CREER
                        Dim sTab As String() = Split(oCurrent.Name, "_")
                        If IsNumeric(sTab(0)) = True Then
                            sTab(0) = (CType(sTab(0), Integer) + 1).ToString
                            oCurrent.Name = sTab(0) & "_" & sTab(1)
                        End If
                End Select

                ' Values of other kinds keep their names, and each entry is written back with its
                ' saved data and kind. The rename happens on the object itself, so
                ' pioRegistryNewDictionnaries ends up holding the shifted names.
                regKey.SetValue(oCurrent.Name, oCurrent.Value, oCurrent.Type)
            Next oCurrent

        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction SetNewDicRegistryValues du point : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_SetNewDicRegistryValues_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "SetNewDicRegistryValues")
            Throw objWindowsAppEx
        End Try
    End Sub

    ''' <summary>
    ''' Writes back each saved value with its original name, kind and data. It expects
    ''' ClearDicRegistryValues to have emptied the key first, as ResetRegistry does.
    ''' </summary>
    Private Sub RestoreDicRegistryValues(ByVal regKey As Microsoft.Win32.RegistryKey)
        DebutTrace(Me.GetType.ToString, "RestoreDicRegistryValues")

        Try
            ' Nothing when InitComplete never found the key, in which case there is nothing to
            ' restore.
            If Not pioRegistryOldDictionnaries Is Nothing Then
                For Each oCurrent As RegistryValue In pioRegistryOldDictionnaries
                    regKey.SetValue(oCurrent.Name, oCurrent.Value, oCurrent.Type)
                Next
            End If

        Catch ex As Exception
            Dim objWindowsAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction RestoreDicRegistryValues du point : " & Me.GetType.ToString, ex)
            objWindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4802_RestoreDicRegistryValues_Error
            Trace.TraceError("Error : " & objWindowsAppEx.ToString)
            FinTrace(Me.GetType.ToString, "RestoreDicRegistryValues")
            Throw objWindowsAppEx
        End Try
    End Sub

End Class
