' Runs one Excel exercise through a fixed sequence of plugin steps. PreInit checks the host
' application and saves the user's settings. Init copies a template workbook into the destination
' folder and opens the copy in Excel. PreTest runs a chain of guard checks on that workbook, and
' Test grades cell B1 of its first sheet against formula strings taken from the resources.
' TestComplete closes the files and hands the settings saved by PreInit back, so PreInit must run
' before TestComplete. Every step passes a WindowsApplicationException through unchanged and wraps
' any other error in one that carries a step-specific number from the enum.
Imports System.Runtime.InteropServices
Imports Jalralor.Editions.Mediaplus.Client
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions

Friend Class AU4x4301
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Declarations"

    ''' <summary>
    ''' Set only in PreInit and read only in TestComplete, where it is passed to RestoreParamUser.
    ''' It stays Nothing if PreInit fails before reaching SaveParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Returning Nothing from a property whose type is a Structure gives the default System.Guid
    ''' value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of the inherited pioPaths field. CType throws InvalidCastException if
    ''' that field holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>
    ''' Returns the validation state as soon as it is not Ok, so the common tasks and the
    ''' user-parameter snapshot run only for a valid application. The base PreInit is reached only
    ''' after every local step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = _
                    My.Component.PreInit.IsValidApplication(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReady
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Keeps the snapshot in the field so TestComplete can restore the same settings at the
            ' end of the exercise.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is, which
            ' keeps its own ErrorNumber. Only the trace is closed first.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original exception kept as the inner
            ' exception. It is tagged with this step's enum number and logged through
            ' Trace.TraceError before it is thrown.
            Dim nex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_PreInit_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw nex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileList As Client.Plugin.Base.Component.FileInfos
        Dim oFolderList As Client.Plugin.Base.Component.FolderInfos
        Dim oBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' The copy goes from Paths.SourceFilePath into the folder returned by
            ' Paths(Resources). The workbook is later opened from that same destination folder.
            oFolderList = New Client.Plugin.Base.Component.FolderInfos
            oFolderList.SourceFolder = Paths.SourceFilePath
            oFolderList.DestinationFolder = Paths(Resources)

            ' Exactly one file pair is copied. Both the source and destination names are read from
            ' resource keys, and the destination name is read again below to build the path that
            ' is opened.
            oFileList = New Client.Plugin.Base.Component.FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))

            oFolderList.FileInfosList.Add(oFileList)

            ' The copy has to finish before Workbooks.Open, because Open reads the file from the
            ' destination folder, not from the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderList)

            ' Path.GetFullPath turns the combined folder and file name into an absolute path
            ' before Excel receives it.
            oBook = _
                My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))

            oBook.Activate()

            ' This Excel setting applies to the whole application, not just this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If oBook IsNot Nothing Then
                ' Activate has just run, so the active window being maximized is the one showing
                ' the copied workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path and the absolute path of the exercise folder
            ' under the personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                 ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_Init_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw nex
        Finally
            ' The Finally block only drops the local references, on success and on error alike.
            ' The workbook is not closed here, so it stays open in Excel.
            oBook = Nothing
            oFileList = Nothing
            oFolderList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Saves whatever workbook is active. When no workbook is open the count test skips Save, so
    ''' ActiveWorkbook is never used with nothing open.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException( _
         "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
          ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_InitComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw nex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' The checks run in a fixed order, and the first state that is not Ok is returned at once,
    ''' skipping the rest. The order matters: the checks that follow GetWorkBook work on the oBook
    ''' it was handed. The base PreTest runs only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            oReady = My.Component.PreTest.CommonTasks(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If
            'activate application (client)
            My.Component.ApplicationManager.Activate()

            oReady = My.Component.PreTest.IsInEditMode(Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' Builds the same absolute workbook path that Init opened: the destination folder
            ' combined with the destination file name.
            oReady = My.Component.PreTest.GetWorkBook(Resources, oBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.IsWorkBookActive(Resources, oBook)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'Verifie que le Document comporte bien toutes les feuilles attendues
            oReady = My.Component.PreTest.IsSheetNumberOK(Resources, oBook)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'Verifie qu'aucune des feuilles attendues n'a été renommée 
            'par défaut une seul feuille devrait exister
            oReady = My.Component.PreTest.IsSheetsNameOK(Resources, oBook, 0)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            ' The array has upper bounds (0, 1), so it is one row with two columns. For example,
            ' row 0 holds sheet 1 and address "B1", and IsValidCell receives exactly that one
            ' sheet-and-cell pair.
            Dim VarValues(,) As Object

            VarValues = New Object(0, 1) {}
            VarValues(0, 0) = 1
            VarValues(0, 1) = "B1"

            oReady = My.Component.PreTest.IsValidCell(Resources, oBook, VarValues)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

            'Verifie que l'Instruction est bien présente
            oReady = My.Component.PreTest.IsCommentOK(Resources, oBook, 1, "N22")
            ' Cell N22 on sheet 1 is the cell whose comment is checked.
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                  ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_PreTest_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw nex
        Finally
            ' Only the local reference is released; the workbook itself is left open.
            oBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region
#Region " Test "

    ''' <summary>
    ''' Grades B1 with three checks in order, and the first one that matches ends the method. All
    ''' outcomes return an Ok state, because the state reports that grading ran, while Score and
    ''' Message carry the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Uses the active workbook instead of looking it up by path. This depends on PreTest
        ' having already confirmed that the expected workbook is the active one.
        Dim oBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing 'cellule nommée B1

        ' Result is assigned before the Try block, so the ByRef argument already holds a new
        ' Result even if an exception escapes later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try


            ' Sheets is 1-based in the Excel object model, so index 1 is the first sheet.
            oSheet = oBook.Sheets(1)

            oCell = oSheet.Range("B1")

            'B1 : =AUJOURDHUI()
            If oCell.FormulaR1C1.ToString = Resources.GetStringValue("Var_FormulaB1False") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: an empty B1 has a Value of Nothing, so CellIsDate returns False and the
            ' cell gets response C. A plain number comes back as a Double and also gets C.
            If Not CellIsDate(oCell, Resources) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when B1 already holds a date. A typed-in date constant passes
            ' CellIsDate, but its FormulaR1C1 text differs from the expected formula, so it gets
            ' response B.
            If oCell.FormulaR1C1.ToString <> Resources.GetStringValue("Var_FormulaB1") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when the formula text is exactly the expected one and the value is a
            ' date.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _
                 ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_Test_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw nex
        Finally
            ' Clears the three COM references on every exit path, including the early returns from
            ' the grading checks.
            oBook = Nothing
            oSheet = Nothing
            oCell = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Runs the shared closing tasks first. If those return the None state, it still tries to close
    ''' every file in the exercise folders, and a failure there is returned in place of None. Any
    ''' other non-Ok state is returned directly.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Effectue les taches standard de la methode TestComplete
            Dim oReady As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReady.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            'Effectue les taches specifique a l'TU

            'Verifie si le document est toujours en mode modifc ou non
            oReady = My.Component.PreTest.IsInEditMode(Resources)
            ' The remaining closing steps run only when the edit-mode check returns Ok.
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            'Ferme le document de travail en sauvegardant le résultat
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme tous les autres documents thematique ouverts
            oReady = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

            'Remet l'utilisateur premier onglet dans le volet s'il avait un choix différent
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'effectue les taches standard
            oReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReady
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                 ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_TestComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw nex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

#Region " Méthodes Privées "

    ''' <summary>
    ''' Returns True only when B1 has a value whose runtime type name is exactly "DateTime". The
    ''' check goes by the type's short name, not by testing the value against the DateTime type.
    ''' </summary>
    Private Function CellIsDate(ByVal oCell As Microsoft.Office.Interop.Excel.Range, ByVal oResources As Client.Plugin.Base.V1.ResourceManager) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "CellIsDate")
        'B1 : =AUJOURDHUI()
        Try
            ' An empty cell gives Nothing, which counts as not a date.
            If oCell.Value Is Nothing Then
                Return False
            End If

            ' Excel returns a date-formatted cell's value as DateTime through interop. Numbers
            ' come back as Double and text as String, so both fail this check.
            If oCell.Value.GetType.Name <> "DateTime" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate", "False")
                Return False
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate")
            Throw
        Catch ex As Exception
            Dim nex As New WindowsApplicationException( _
                "Une erreur est survenue durant la vérification de la fonction CellIsDate du point : " & Me.GetType.ToString, _
                 ex)
            nex.ErrorNumber = enuExceptionNumber.AU4x4301_CellIsDate_Error
            Trace.TraceError("Error : " & nex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate")
            Throw nex

        End Try

        ' Only reached when both checks passed without an exception.
        TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate", "True")
        Return True

    End Function

#End Region


    ''' <summary>
    ''' One number per step, assigned to ErrorNumber on wrapped exceptions. The values run
    ''' consecutively from the PreInit value through the CellIsDate value, so a logged number
    ''' identifies which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Int32
        AU4x4301_PreInit_Error = 2005086
        AU4x4301_Init_Error = 2005087
        AU4x4301_InitComplete_Error = 2005088
        AU4x4301_PreTest_Error = 2005089
        AU4x4301_Test_Error = 2005090
        AU4x4301_TestComplete_Error = 2005091
        AU4x4301_CellIsDate_Error = 2005092
    End Enum

End Class
