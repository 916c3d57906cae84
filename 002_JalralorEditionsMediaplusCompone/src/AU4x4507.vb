' Runs one graded Excel exercise through a fixed series of phases. PreInit checks the host
' application and saves user parameters. Init copies a source workbook into the exercise folder,
' then opens and maximizes it. PreTest runs a chain of workbook checks. Test scores the answer
' from the active workbook's first sheet. TestComplete closes files and restores the saved
' parameters. State carries between phases through pioUserParameters, which PreInit fills and
' TestComplete reads, and through the resource name "File_DestinationName_1", which Init and
' PreTest both use to locate the same copied file.
Imports Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin

Friend Class AU4x4507
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Attributs"

    ''' <summary>
    ''' Set by PreInit from SaveParamUser and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early on a failed application check, or if PreInit never
    ''' ran.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region 'Attributs

#Region "Enumerations"

    ''' <summary>
    ''' One error number per phase, attached to any wrapped exception so a logged failure names its
    ''' phase; the values run consecutively from 2005401 for PreInit to 2005406 for TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4507_PreInit_Error = 2005401
        AU4x4507_Init_Error = 2005402
        AU4x4507_InitComplete_Error = 2005403
        AU4x4507_PreTest_Error = 2005404
        AU4x4507_Test_Error = 2005405
        AU4x4507_TestComplete_Error = 2005406
    End Enum

#End Region 'Enumerations

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member, so code that holds this object as the base type reaches the base
    ''' member and not this one; reads and writes pioPaths, and Paths(Resources) elsewhere gives the
    ''' exercise destination folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region 'Proprietés

#Region "Fonctions sous-fonctions"

#Region "PreInit"
    ''' <summary>
    ''' Vérifie que toutes les conditions sont respectées pour effectuer les actions de la phase : PreInit
    ''' </summary>
    ''' <returns>Etat du bon déroulement de la phase (Bloquant/Non Bloquant/Réussi)</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Every phase wraps its work in DebutTrace/FinTrace, and every exit path calls FinTrace
        ' (early returns, both catch blocks and the normal end), so the trace pairs stay balanced.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As Base.AssignedUnit.ReadyState

            ' A non-OK application state is returned at once, so the common tasks and the
            ' parameter save below are skipped and pioUserParameters stays unset.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' The snapshot is taken before any later phase touches the application; TestComplete
            ' restores exactly this object.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception; it is tagged with the PreInit
            ' number, logged, and then thrown.
            Dim oWindowsApplicationException As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4507_PreInit_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' When every step succeeds, the base class decides the final ready state.
        Return MyBase.PreInit
    End Function 'PreInit
#End Region 'PreInit

#Region "Init"
    ''' <summary>
    ''' Vérifie que toutes les conditions sont respectées pour effectuer les actions de la phase : Init
    ''' </summary>
    ''' <returns>Etat du bon déroulement de la phase (Bloquant/Non Bloquant/Réussi)</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim objWorkbook As Workbook = Nothing
        Dim objFolderInfos As Base.Component.FolderInfos
        Dim objFilesInfoList As Base.Component.FileInfos

        Try

            ' A single copy job is built: one source/destination file-name pair from resources,
            ' copied from the source folder into the exercise destination folder.
            objFolderInfos = New Base.Component.FolderInfos

            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths(Resources)
            objFilesInfoList = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFilesInfoList)

            Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' The path is built from the same destination folder and file name used by the copy,
            ' so it opens the copy just made; GetFullPath normalizes the combined path.
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(objFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            objWorkbook.Activate()

            ' This setting applies to the whole Excel application, not only to this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = False

            If objWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source folder and the exercise folder resolved under the
            ' user's personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, _
                                         System.IO.Path.GetFullPath(System.IO.Path.Combine( _
                                            Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4507_Init_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsApplicationException
        Finally
            ' Only the local references are cleared; the workbook stays open in Excel for the user
            ' to work in.
            objWorkbook = Nothing
            objFilesInfoList = Nothing
            objFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function 'Init
#End Region 'Init

#Region "InitComplete"
    ''' <summary>
    ''' Vérifie que toutes les conditions sont respectées pour effectuer les actions de la phase : InitComplete
    ''' </summary>
    ''' <returns>Etat du bon déroulement de la phase (Bloquant/Non Bloquant/Réussi)</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no workbook open, ActiveWorkbook has nothing to save, so the phase just
            ' succeeds. Otherwise it saves whichever workbook is active, which after Init is the
            ' copied file unless the user switched to another.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4507_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function 'InitComplete
#End Region 'InitComplete

#Region "PreTest"
    ''' <summary>
    ''' Vérifie que toutes les conditions sont respectées pour effectuer les actions de la phase : PreTest
    ''' </summary>
    ''' <returns>Etat du bon déroulement de la phase (Bloquant/Non Bloquant/Réussi)</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim objWorkbook As Workbook = Nothing
        Dim oReadyState As Base.AssignedUnit.ReadyState

        Try

            ' The checks run in a fixed order and the first non-OK state is returned, so no later
            ' check runs; for example, a failed sheet-count check means the sheet-name check is
            ' never reached.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The application is brought forward before the edit-mode and workbook checks run
            ' against it.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' objWorkbook starts as Nothing; the active, sheet-count and sheet-name checks below
            ' all receive whatever this call leaves in it. The path matches the one Init opened.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The file is identified by its resource name alone, not by the full path used in the
            ' call above.
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, 0)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4507_PreTest_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsApplicationException
        Finally
            ' Only the local reference is dropped; the workbook itself is not closed here.
            objWorkbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function 'PreTest
#End Region 'PreTest

#Region "Test"
    ''' <summary>
    ''' Vérifie que toutes les conditions sont respectées pour effectuer les actions de la phase : Test
    ''' </summary>
    ''' <returns>Etat du bon déroulement de la phase (Bloquant/Non Bloquant/Réussi)</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' Grading reads ActiveWorkbook and not the path checked in PreTest, so the answer scored
        ' is the workbook that is active when Test runs. Sheets(1) is the first sheet by Excel's
        ' 1-based index.
        Dim obwb As Workbook = Nothing
        Dim objWorksheet As Worksheet = Nothing
        Dim objRange As Range = Nothing

        ' result is ByRef, so the caller always gets this new object, filled in below.
        result = New Interfaces.AssignedUnit.Result()

        obwb = My.Component.ApplicationManager.Application.ActiveWorkbook
        objWorksheet = obwb.Sheets(1)

        objRange = objWorksheet.Range("H4")

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Scoring is all-or-nothing and looks only at whether H4 has a comment, not at its
            ' text. With no comment the score is 0, the message is Html_Response_A, and the method
            ' returns at once. Any comment, even one holding "x", scores 100 with the well-done
            ' message.
            If objRange.Comment Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' The state is OK even for a wrong answer: it reports that the phase ran, while
                ' result.Score carries the verdict.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If


        Catch ex As Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4507_Test_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsApplicationException
        Finally
            obwb = Nothing
            objWorksheet = Nothing
            objRange = Nothing
        End Try

        ' Reached only on the passing branch, so the "Ok" trace marks a score of 100.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function 'Test
#End Region 'Test

#Region "TestComplete"
    ''' <summary>
    ''' Vérifie que toutes les conditions sont respectées pour effectuer les actions de la phase : TestComplete
    ''' </summary>
    ''' <returns>Etat du bon déroulement de la phase (Bloquant/Non Bloquant/Réussi)</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' CommonTasks gates the whole cleanup. A None state still closes the files in the
            ' exercise and template folders before None is returned, and if that close fails, its
            ' own state is returned instead. Any other non-OK state is returned with no files
            ' closed.
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Reuses the PreTest edit-mode check, so a non-OK state stops cleanup before any file
            ' is closed or any parameter is restored.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' No state is read from this call, so cleanup goes on to the other files whatever
            ' happens here.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The parameters are restored only after the working file and other files are closed.
            ' If PreInit returned before saving, pioUserParameters is still Nothing when passed
            ' here.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' A final sweep of the destination and template folders; its non-OK state is the last
            ' early exit before the base result.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As Editions.Common.Exceptions.WindowsApplicationException = New Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4507_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' When every cleanup step succeeds, the base class decides the final ready state.
        Return MyBase.TestComplete
    End Function 'TestComplete
#End Region

#End Region 'Fonctions sous-fonctions

End Class 'AU4x4507
