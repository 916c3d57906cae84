' Runs one Excel exercise as an assigned-unit manager, from setting it up to grading it and
' cleaning up afterwards. PreInit checks the application and saves the user's parameters, Init
' copies the exercise workbook into the working folder and opens it maximized, and InitComplete
' saves it. PreTest checks the workbook's state and structure, Test scores whether the first table
' on the first sheet shows its totals row, and TestComplete closes the files and restores the
' parameters saved in PreInit. The pioUserParameters field carries those parameters between the
' two phases, so PreInit has to run before TestComplete. In each phase, an exception that is
' already a WindowsApplicationException is rethrown unchanged, and any other exception is wrapped
' in one that carries that phase's error number.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x4603
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Private variables"

    ''' <summary>
    ''' Set by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returned early or threw before reaching that call.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Public enum"

    ''' <summary>
    ''' One error number per lifecycle phase, running consecutively from 2005438 to 2005443. Each is
    ''' converted with CUInt and stored in ErrorNumber when a phase wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4603_PreInit_Error = 2005438
        AU4x4603_Init_Error = 2005439
        AU4x4603_InitComplete_Error = 2005440
        AU4x4603_PreTest_Error = 2005441
        AU4x4603_Test_Error = 2005442
        AU4x4603_TestComplete_Error = 2005443
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' System.Guid is a structure, so returning Nothing gives its default value rather than a null
    ''' reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Reads the inherited pioPaths field as a Component.Paths, so the CType throws
    ''' InvalidCastException if the field holds some other type. Because the property is Shadows,
    ''' code that reaches the object through the base type does not see it. Paths(Me.Resources)
    ''' elsewhere calls the default indexed member of the returned object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return (CType(pioPaths, Component.Paths))
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public assigned unit's StdExcelorderd"

    ''' <summary>
    ''' Stops at the first step whose ReadyState is not Ok and returns that state. Otherwise it
    ''' returns whatever the base PreInit returns.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Dim oRetour As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

#Region " CUSTOMER CODE "
            ' ====================================================
            ' This region is dedicated to customer code
            ' ====================================================

            oRetour = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' An early return here skips CommonTasks and SaveParamUser, which leaves
            ' pioUserParameters Nothing for TestComplete.
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return (oRetour)
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' The same SourceFilePath is passed to RestoreParamUser in TestComplete, so both calls
            ' refer to one location.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

#End Region

        Catch oJalralorException As WindowsApplicationException
            ' Only closes the trace and rethrows with Throw, which keeps the original stack trace
            ' and error number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' tagged with the PreInit error number. It is logged through Trace.TraceError before
            ' being thrown.
            Dim oJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oException)
            oJalralorException.ErrorNumber = CUInt(enuExceptionNumber.AU4x4603_PreInit_Error)
            Trace.TraceError("Error : " & oJalralorException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oJalralorException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' for auto code generation, do not remove the following line.
        Return (MyBase.PreInit)
    End Function

    ''' <summary>
    ''' Copies the exercise file from the asset folder into the working directory, opens the copy in
    ''' Excel, hides comment indicators, maximizes the window and then runs FinalTasks. Any failure
    ''' is wrapped with the Init error number.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
#Region " AUTO GENERATE CODE "
            ' ====================================================
            ' This region is dedicated to auto generated code
            ' if you modify this region, your changes can be overwritten.
            ' ====================================================


            ' ' This AU can works in 2 modes:
            ' ' 1/ mode "with asset(s)"
            ' ' 2/ mode "no asset(s)"

            ' ' The 1st mode must be used if your folder is not empty (which is the case when spliting modules)
            ' '   Paths.SourceFilePath is the physical path to the "asset" folder
            ' '   Paths.DestinationFilePath = Paths.SourceFilePath

            ' ' The 2nd mode must be used if your folder is empty
            ' '   Paths(Me.Resources) is the physical path to the "working directory", the folder where you work.
            ' '   You can diteribute you asset(s) in this folder by several means:
            ' '     - By scripting in the next ' region
            ' '     - By copying a template in c:\Program Files\MediaplusData2000\
            ' '         and use Paths(Me.Resources) in the next ' region for the template fullname


            oFolderInfos = New FolderInfos
            ' The source is the asset folder and the destination is the working directory that
            ' Paths(Me.Resources) returns.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Me.Resources)

            ' Pairs the source and destination file names read from resources. The destination
            ' name must match the one PreTest and Init later combine with the working folder, or
            ' the opened workbook and the checked workbook will differ.
            oFileInfos = New FileInfos( _
                Me.Resources.GetStringValue("File_SourceName_1") _
                , Me.Resources.GetStringValue("File_DestinationName_1") _
                )

            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Workbooks.Open below, because the path opened there is
            ' the destination copy.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The path is built from the destination folder and the destination name, and
            ' GetFullPath turns it into an absolute path. For example, folder "Work" and name
            ' "Ex.xlsx" give "Work\Ex.xlsx", resolved against the current directory.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open( _
                System.IO.Path.GetFullPath( _
                System.IO.Path.Combine( _
                oFolderInfos.DestinationFolder, _
                Me.Resources.GetStringValue("File_DestinationName_1")) _
                ) _
                )


            ' Activating the workbook makes ActiveWindow below refer to its window. It also makes
            ' it the ActiveWorkbook that InitComplete saves.
            oWorkBook.Activate()

            ' Onglet personnaliser ordre suivant de lap ile : Mise en forme conditionnelle - Texte du commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator


            ' Affichage de la fenetre Maximisé
            If oWorkBook IsNot Nothing Then
                Dim wState As Microsoft.Office.Interop.Excel.XlWindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

                ' Applies the maximized state to the active window, which is the one belonging to
                ' the workbook activated above.
                CType(My.Component.ApplicationManager.Application.ActiveWindow, Microsoft.Office.Interop.Excel.Window).WindowState = wState
            End If

            ' The third argument is the full path of the exercise folder inside the personal
            ' folder, normalized by GetFullPath.
            My.Component.Init.FinalTasks(Me.Resources _
                                         , Paths.SourceFilePath _
                                         , IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)) _
                                         )


#End Region

        Catch JalralorException As WindowsApplicationException
            ' Rethrows the existing exception unchanged after closing the trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Unexpected errors are wrapped with the Init error number and logged before being
            ' thrown.
            Dim Eniex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Eniex.ErrorNumber = CUInt(enuExceptionNumber.AU4x4603_Init_Error)
            Trace.TraceError("Error : " & Eniex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Eniex
        Finally
            ' Release COM objects
            oWorkBook = Nothing

            ' Clearing these locals only drops the references. The workbook stays open in Excel
            ' for the later phases.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' for auto code generation, do not remove the following line.
        Return (MyBase.Init)
    End Function

    ''' <summary>
    ''' Saves the active workbook when at least one workbook is open, then returns the base
    ''' InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Guards the Save call, since ActiveWorkbook has nothing to save when the Workbooks
            ' count is zero.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch JalralorException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text repeats the Init wording, so only the InitComplete error number
            ' tells the two phases apart.
            Dim Eniex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Eniex.ErrorNumber = CUInt(enuExceptionNumber.AU4x4603_InitComplete_Error)
            Trace.TraceError("Error : " & Eniex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Eniex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return (MyBase.InitComplete)
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first ReadyState that is not Ok. The order matters
    ''' because GetWorkBook fills oWorkBook by reference, and every check after it reads that
    ''' variable.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oRetour As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oRetourCommentaire1 As ReadyState
        Dim oRetourCommentaire2 As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

#Region " CUSTOMER CODE "
            ' ====================================================
            ' This region is dedicated to customer code
            ' ====================================================
            oRetour = My.Component.PreTest.CommonTasks(Me.Resources)
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If
            ' Brings the application forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            oRetour = My.Component.PreTest.IsInEditMode(Me.Resources)

            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If

            '
            '   Recherche du Classeur et affectation de la variable 
            '
            oRetour = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))

            ' If the workbook lookup failed, oWorkBook may still be Nothing, so returning here
            ' keeps the later checks from using it.
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If

            ' This visibility check is given only the file name, unlike the lookup above, which
            ' uses the full path.
            oRetour = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If

            '
            '   Vérification que le Classeur est bien présent et activé
            '
            oRetour = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)

            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If

            '
            '   Vérification que la feuille 1 est bien présente
            '
            oRetour = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)

            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If

            '
            '   Vérification du nom de la feuille 1
            '
            oRetour = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)

            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If

            '
            '   Vérification du nombre de commentaire
            '
            oRetourCommentaire1 = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "D90")
            oRetourCommentaire2 = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "D91")

            '----------------------------------------------------------------------------------------------------------------
            '   Si on a pas de code retour = ok pour un des commentaires, on en tire les conclusions
            If oRetourCommentaire1.ReadyState <> ReadyState.EnuReadyState.Ok And oRetourCommentaire2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetourCommentaire1)
            End If

            ' ---------------------------------------------------------------------------------------------------------------
            '
            '   Vérification du nombre de liste
            '
            oRetour = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))

            ' Excel collections are 1-based, so Sheets(1) is the first sheet, the same sheet Test
            ' grades.
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oRetour)
            End If


#End Region

        Catch oJalralorException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oJalralorException.ErrorNumber = CUInt(enuExceptionNumber.AU4x4603_PreTest_Error)
            Trace.TraceError("Error : " & oJalralorException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oJalralorException
        Finally
            ' Drops the local reference whether the checks passed, returned early or threw.
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' for auto code generation, do not remove the following line.
        Return (MyBase.PreTest)
    End Function

    ''' <summary>
    ''' Scores the exercise on whether the first table of the first sheet shows its totals row.
    ''' Totals shown gives a score of 100 with the well-done message, and totals hidden gives 0 with
    ''' Html_Response_A. Both outcomes return Ok, so the score, not the ReadyState, carries the
    ''' result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oListObject As Microsoft.Office.Interop.Excel.ListObject = Nothing

        ' Replaces whatever the caller passed in, because the parameter is ByRef.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' These lookups come before the Try and before DebutTrace. Any exception from them, such
        ' as a missing workbook, a non-worksheet first sheet or a missing table, reaches the
        ' caller unwrapped and without the Test error number.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        oWorkSheet = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
        oListObject = oWorkSheet.ListObjects(1)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

#Region " CUSTOMER CODE "
            ' ====================================================
            ' This region is dedicated to customer code
            ' ====================================================

            If Not oListObject.ShowTotals Then
                ' The early return traces the response key instead of "Ok", so the trace log shows
                ' which message was given.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New ReadyState(ReadyState.EnuReadyState.Ok))
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

#End Region

        Catch oJalralorException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oJalralorException.ErrorNumber = CUInt(enuExceptionNumber.AU4x4603_Test_Error)
            Trace.TraceError("Error : " & oJalralorException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oJalralorException

        Finally

            oWorkBook = Nothing
            oWorkSheet = Nothing
            oListObject = Nothing
        End Try
        ' Reached only on the totals-shown path, because the other path has already returned.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return (New ReadyState(ReadyState.EnuReadyState.Ok))
    End Function

    ''' <summary>
    ''' Runs the closing steps in order: common tasks, edit-mode check, closing the working file,
    ''' closing other files, restoring the user parameters and closing every file in the working and
    ''' template folders. Each checked step returns its first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim oRetour As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

#Region " CUSTOMER CODE "
            ' ====================================================
            ' This region is dedicated to customer code
            ' ====================================================

            '
            '   TestComplete de Base
            '
            oRetour = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' A non-Ok result always ends the phase. Only the None state first closes every file
            ' in the working and template folders, and if that closing fails, its own state is
            ' returned instead of the CommonTasks state.
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oRetour.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oRetourFermeture As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If oRetourFermeture.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return (oRetourFermeture)
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oRetour)
            End If

            ' Reuses the PreTest edit-mode check, so a non-Ok result stops the phase before any
            ' file is closed.
            oRetour = My.Component.PreTest.IsInEditMode(Me.Resources)

            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oRetour)
            End If

            '
            '   Fermer le classeur actif sans Sauvegarder
            '
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Close the other files
            '-----------------------------------------------------------------------------------------────
            oRetour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The result of CloseWorkingFile above is ignored, but a non-Ok result from
            ' CloseOtherFiles ends the phase before the user parameters are restored.
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oRetour)
            End If

            ' Restore parameterers
            '-----------------------------------------------------------------------------------------────
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, pioUserParameters)

            '
            '   Fermeture de tous les fichiers du repertoire 
            '
            oRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

            ' By this point the parameters have already been restored, so a failure here returns
            ' after restoration has happened.
            If oRetour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oRetour)
            End If

#End Region

        Catch oJalralorException As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oJalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' Unexpected errors get the TestComplete error number and are logged before being
            ' thrown.
            oJalralorException.ErrorNumber = CUInt(enuExceptionNumber.AU4x4603_TestComplete_Error)
            Trace.TraceError("Error : " & oJalralorException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oJalralorException
        End Try
        ' Reached only when every checked step returned Ok, and the base TestComplete result is
        ' returned afterwards.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' for auto code generation, do not remove the following line.
        Return (MyBase.TestComplete)
    End Function

#End Region

End Class
