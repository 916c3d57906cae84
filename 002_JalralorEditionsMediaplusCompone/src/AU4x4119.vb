' Checks a learner's Excel exercise: a workbook is copied into a working folder, opened,
' validated, and graded on how its title row is filled. The host calls PreInit, Init,
' InitComplete, PreTest, Test and TestComplete in that order. PreInit saves the user's settings in
' pioUserParameters, and TestComplete hands them back to RestoreParamUser. Each phase pairs
' DebutTrace with a FinTrace on every exit path. A WindowsApplicationException is rethrown
' unchanged; any other exception is wrapped in one that carries the phase's number from
' enuExceptionNumber. A phase that returns a non-Ok ReadyState stops early, and the base class's
' phase method is then never called.
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Interfacebase = Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports System.IO

Friend Class AU4x4119 : Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Private variables "

    ''' <summary>
    ''' Set by PreInit and read only by TestComplete; if PreInit fails or is skipped, Nothing is
    ''' passed to RestoreParamUser.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Only the first member is given a value, so the rest count up by one from it: Init_Error is
    ''' 2004933 and TestComplete_Error is 2004937.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4119_PreInit_Error = 2004932

        AU4x4119_Init_Error

        AU4x4119_InitComplete_Error

        AU4x4119_PreTest_Error

        AU4x4119_Test_Error

        AU4x4119_TestComplete_Error

    End Enum

#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' Wraps the pioPaths field as Component.Paths. Every phase reads SourceFilePath, Item or
    ''' TemplateFolder through it, so if the stored object is not that type, CType throws and the
    ''' phase's catch block wraps the error.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    '' <summary>
    '' Permet d'effectuer une pré-initialisation
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        '' Debut de trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        ' The application check runs first; a non-Ok state goes straight back to the host before
        ' any common tasks run or any parameters are saved.
        Try

            Dim loReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return loReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des parametres
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' The bare Throw rethrows the original exception with its stack, so an error already
            ' numbered elsewhere keeps that number.
            Throw
        Catch Ex As Exception
            '' Levée de l'exception "Erreur lors de l'execution de AU4x4119PreInit"
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x4119_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded, so the base class's PreInit decides the final
        ' state.
        Return MyBase.PreInit()

    End Function

    '' <summary>
    '' Permet d'effectuer une initialisation
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Dim loFileInfos As FileInfos
        Dim loFolderInfos As FolderInfos
        Dim loExcel As Microsoft.Office.Interop.Excel.Workbook = Nothing
        '' Debut de trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try


            ' One source/destination pair is built: the common source folder is copied into the
            ' folder that Paths.Item resolves from Resources.
            loFolderInfos = New FolderInfos
            loFolderInfos.SourceFolder = Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Paths.Item(Resources)

            '' Copie du fichier en sens COMMON->EDITION
            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)
            ' The copy has to finish before the open below, because the workbook is opened from
            ' the destination folder, not the source.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            ' Ouverture du fichier Excel
            loExcel = ApplicationManager.Application.Workbooks.Open _
            (Path.GetFullPath(Path.Combine(loFolderInfos.DestinationFolder, _
            Resources.GetStringValue("File_DestinationName_1"))))
            ' The comment indicator is turned off after activation; this setting applies to the
            ' whole Excel application, not only this workbook.
            loExcel.Activate()
            ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator


            ' Maximiser la fenetre
            If loExcel IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'taches finales
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(CType(Paths, Interfacebase.Component.Paths).PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch Ex As Exception
            '' Levée de l'exception "Erreur lors de l'execution de AU4x4119Init"
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x4119_Init_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oException
        Finally
            ' Only the local references are cleared; the opened workbook stays open in Excel for
            ' the learner.
            loExcel = Nothing
            loFileInfos = Nothing
            loFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    '' <summary>
    '' Permet d'effectuer une initialisation après le lancement d'un test
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        '' Debut de trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' The Count guard means nothing is saved when no workbook is open, since
            ' ActiveWorkbook would then have nothing to return.
            If ApplicationManager.Application.Workbooks.Count > 0 Then ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch Ex As Exception
            '' Levée de l'exception "Erreur lors de l'execution de AU4x4119InitComplete"
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x4119_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        '' Appel de la fonction de la class mere 
        Return MyBase.InitComplete()
    End Function

    '' <summary>
    '' Permet d'effectuer un pré-test
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Dim loReadystate As ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        '' Debut de trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Checks run one after another and the first non-Ok state is returned. Edit mode is
        ' confirmed before the workbook is touched, and the workbook must be found before its
        ' sheets, comments and theme are read.
        Try
            'Taches communes et verification avant test
            loReadystate = My.Component.PreTest.CommonTasks(Resources)
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            'Activation de la fenetre
            ApplicationManager.Activate()

            'Verification de la disponibilite des fichiers
            loReadystate = My.Component.PreTest.IsInEditMode(Resources)
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            ' oWorkbook enters as Nothing; every later check reads it, so they all depend on this
            ' call having set it.
            loReadystate = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Path.GetFullPath(Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            loReadystate = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            loReadystate = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            ''nombre de feuilles identiques
            loReadystate = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            '''nom des feuilles identiques
            loReadystate = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If


            ' Cell D11 is checked on sheets 1 and 2 separately; each sheet can stop the pre-test
            ' on its own.
            loReadystate = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "D11")
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            loReadystate = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "D11")
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

            ' If oWorkbook were still Nothing here, reading Theme would throw, and the error would
            ' be wrapped as a PreTest error.
            loReadystate = My.Component.PreTest.isMedianTheme(Resources, oWorkbook.Theme)
            If loReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return loReadystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch Ex As Exception
            '' Levée de l'exception "Erreur lors de l'execution de AU4x4119PreTest"
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x4119_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oException
        Finally
            ' Only the local reference is dropped; the workbook itself stays open for Test.
            oWorkbook = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        '' Appel de la fonction de la class mere 
        Return MyBase.PreTest()

    End Function

    '' <summary>
    '' Permet d'effectuer un test
    '' </summary>
    '' <param name="result"></param>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim bContinue As Boolean
        Dim ioSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim ioBk As Microsoft.Office.Interop.Excel.Workbook
        Dim i As Int32
        Dim ioRange As Microsoft.Office.Interop.Excel.Range
        Dim oStartRowRangeAddress As Microsoft.Office.Interop.Excel.Range
        Dim oEndRowRangeAddress As Microsoft.Office.Interop.Excel.Range
        Dim oSelectedRange As Microsoft.Office.Interop.Excel.Range
        Dim iTitleColumnWidth As Int32
        Dim iRowNumber As Int32
        Dim iColumnNumber As Int32
        Dim bisNotColor As Boolean
        Dim oCell As Microsoft.Office.Interop.Excel.Range

        ioBk = Nothing
        ioSheet = Nothing
        i = 0
        oSelectedRange = Nothing
        ioRange = Nothing
        oStartRowRangeAddress = Nothing
        oEndRowRangeAddress = Nothing
        iTitleColumnWidth = 0
        iRowNumber = 1
        iColumnNumber = 1
        bisNotColor = False

        '' Creation du resultat
        result = New Result
        ' Read outside the Try. If no workbook is active, ioBk is Nothing, and the first use
        ' inside the Try throws and is wrapped as a Test error.
        ioBk = ApplicationManager.Application.ActiveWorkbook

        '' Debut de trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            '' Validation du fichier excel
            ioSheet = CType(ioBk.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' A non-numeric value makes CInt throw. A width of 0 or less gives an end column
            ' before column 1, which Cells rejects. Either way the error is wrapped as a Test
            ' error.
            iTitleColumnWidth = CInt(Resources.GetStringValue("Var_TitleColumnWidth")) 'Épaisseur de la ligne de titre (nb de colonne)


            ' il ne s’agit pas d’une ligne complète de cellules, mais partielle.

            '' Obtenir la cellule de départ
            oStartRowRangeAddress = CType(ioSheet.Cells(iRowNumber, iColumnNumber), Microsoft.Office.Interop.Excel.Range)

            '' Obtenir la cellule de fin
            oEndRowRangeAddress = CType(ioSheet.Cells(iRowNumber, iColumnNumber + iTitleColumnWidth - 1), Microsoft.Office.Interop.Excel.Range)

            '' Obtenir la selection du l'utilisateur
            oSelectedRange = ioSheet.Range(oStartRowRangeAddress, oEndRowRangeAddress)

            ' Checks come in a fixed order: an unfilled title cell (A) wins over overflow (B),
            ' overflow wins over font (B), and font wins over the accent count (C). Each failure
            ' returns Ok with score 0, so the verdict lives in result, not in the ReadyState.
            For Each oCell In oSelectedRange
                ' The first title cell with no fill ends the test at once. Cells that are filled
                ' but do not have theme colour 5 are neither counted nor rejected here; only the
                ' count check further down catches them.
                If CInt(oCell.Interior.ColorIndex) = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                    ' pas de fond 
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ElseIf CInt(oCell.Interior.ThemeColor) = 5 Then
                    'fond en couleur thème "Accentuation 1"
                    i += 1
                End If
            Next

            ' Offset moves the whole block one row down. With a width of 4, A1:D1 becomes A2:D2,
            ' and only those cells are checked for fill below the title.
            oSelectedRange = oSelectedRange.Offset(1, 0)

            ' bisNotColor is set by any filled cell in the row below; Exit For stops at the first
            ' one, since one is enough.
            For Each oCell In oSelectedRange
                If CInt(oCell.Interior.ColorIndex) <> Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                    bisNotColor = True
                    Exit For
                End If
            Next

            ' The cell just right of the title range is checked as well. With a width of 4 that is
            ' E1, so fill running past D1 counts as overflow.
            If CInt(CType(ioSheet.Cells(oEndRowRangeAddress.Row, oEndRowRangeAddress.Column + 1), Microsoft.Office.Interop.Excel.Range).Interior.ColorIndex) <> Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                bisNotColor = True
            End If

            If bisNotColor Then
                ' Le fond couleur déborde sur des cellules qui comportaient déjà des données
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Only the first title cell's font is compared with the expected name; the other title
            ' cells are not font-checked.
            If oStartRowRangeAddress.Font.Name.ToString() <> Resources.GetStringValue("Var_FontA1") Then
                'Test de mise en forme
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' i counts title cells with theme colour 5. With a width of 4, all four must match:
            ' three matches gives i = 3, which is not 4, so response C is returned.
            If i <> iTitleColumnWidth Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all title cells are filled with theme colour 5, nothing spills
            ' over, and the first cell's font matches.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch Ex As Exception
            '' Levée de l'exception "Erreur lors de l'execution de AU4x4119Test"
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), Ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x4119_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oException

        Finally
            ' Only the workbook and sheet references are cleared; the range locals are left as
            ' they are.
            ioBk = Nothing
            ioSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Test never calls the base Test; a completed grading always returns Ok, with the score
        ' held in result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    '' <summary>
    '' Permet d'effectuer un post-test
    '' </summary>
    '' <returns></returns>
    '' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        '' Debut de trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        ' Steps run in order: common tasks, edit-mode check, close the working file, close the
        ' other files, restore parameters, then close everything in the Jalralor folders. A non-Ok
        ' state at any checked step returns at once.
        Try
            Dim loReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On AskAgain a second close of the Jalralor folders is tried. If that close
                ' returns Ok, the original AskAgain state is still returned, so the caller
                ' asks again.
                If loReadyState.ReadyState = ReadyState.EnuReadyState.None Then 'Pas de classeur "Travail" fermé. On retente pour le classeur "Travail"
                    ' This branch is taken only when the state is EnuReadyState.None. A failed
                    ' retry returns the retry's state; a successful retry still falls through to
                    ' return the first non-Ok state. Any other non-Ok state is returned without a
                    ' retry.
                    Dim loCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (loCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return loCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loReadyState
            End If

            ' The same edit-mode check as in PreTest runs here, so files are not closed while
            ' Excel is still editing.
            loReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loReadyState
            End If

            '' 1 - Fermer le classeur "Travail" et enregistrer les modifications
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            '' 2 - Demander la fermeture de tous les autres fichiers
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loReadyState
            End If

            ' Restauration des paramétres 
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '' 3 - Fermer tous les fichiers dans les dossiers Jalralor
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)

            If loReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return loReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch Ex As Exception
            '' Levée de l'exception "Erreur lors de l'execution de AU4x4119PostTest"
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Ex)
            oException.ErrorNumber = enuExceptionNumber.AU4x4119_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every close step returned Ok; the base class's TestComplete then
        ' decides the final state.
        Return MyBase.TestComplete()
    End Function


#End Region

End Class
