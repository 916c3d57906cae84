' Grades an Excel exercise in which the user must put one conditional format on cells K4:K18 of
' the first sheet of a copied workbook. The host calls the phases in order: PreInit checks the
' workstation and saves user parameters, Init copies and opens the workbook, InitComplete saves
' it, and PreTest checks its state. Test then runs the grading checks in a fixed order, and
' TestComplete closes files and restores the parameters kept in pioUserParameters. A phase that
' gets a non-Ok ReadyState from a shared helper returns it at once; otherwise it returns the base
' class result. Unexpected exceptions are wrapped in a WindowsApplicationException with that
' phase's error number, while WindowsApplicationException instances are rethrown as they are.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' One grading unit run by the host through the overridden lifecycle methods; the private checks
''' below are used only by Test.
''' </summary>
Friend Class AU4x4305
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumérations"
    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one for each public phase and one for each private
    ''' check, so a logged error shows which step failed; the values run consecutively from 2005124
    ''' to 2005138.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4305_PreInit_Error = 2005124
        AU4x4305_Init_Error = 2005125
        AU4x4305_InitComplete_Error = 2005126
        AU4x4305_PreTest_Error = 2005127
        AU4x4305_Test_Error = 2005128
        AU4x4305_TestComplete_Error = 2005129
        AU4x4305_CheckEmptyCell_Error = 2005130
        AU4x4305_NoFormatCondition_Error = 2005131
        AU4x4305_ManyFormatCondition_Error = 2005132
        AU4x4305_TypeFormatCondition_Error = 2005133
        AU4x4305_CorrectCondition_Error = 2005134
        AU4x4305_UniformFormatCondition_Error = 2005135
        AU4x4305_NoModification_Error = 2005136
        AU4x4305_FontColorModified_Error = 2005137
        AU4x4305_BackgroundColorModified_Error = 2005138
    End Enum
#End Region ' Enumérations

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property ' Guid

    ''' <summary>
    ''' Gives the folders used by every phase; Paths(MyBase.Resources) is used as the destination
    ''' folder in Init, as the folder of the workbook in PreTest and as the folder scanned in
    ''' TestComplete, so all three must resolve to the same place.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property ' Paths
#End Region ' Propriétés

#Region "Champs privés"
    ''' <summary>
    ''' Filled only by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete;
    ''' if PreInit returns early or throws before that call, it stays Nothing.
    ''' </summary>
    Private pioUserParameters As Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
#End Region ' Champs privés

#Region "Méthodes"
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Every exit path calls FinTrace with the same method name so each DebutTrace has a
        ' matching end trace, including the early returns and the catch blocks.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Holds the state from the workstation check; only Ok lets PreInit go on to the common
            ' tasks and the saving of user parameters.
            Dim ioReturnResult As Base.AssignedUnit.ReadyState

            ' Vérification que l'on est sur un poste configuré de façon correcte
            ioReturnResult = My.Component.PreInit.IsValidApplication(MyBase.Resources)

            ' Vérification que l'on est sur un poste configuré de façon correcte
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' An invalid workstation ends PreInit here, so CommonTasks and SaveParamUser never
                ' run and pioUserParameters keeps its previous value.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReturnResult
            End If

            ' Execute la méthode classique
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName)

            ' Utilisateur : sauvegarde des paramètres
            pioUserParameters = My.Component.PreInit.SaveParamUser(MyBase.Resources, Paths.SourceFilePath)

        Catch ioEx As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with Throw, which keeps the original stack, rather than being wrapped
            ' again.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            ' Any other exception becomes a WindowsApplicationException with the PreInit number
            ' and the original as inner exception; it is logged with Trace.TraceError before being
            ' thrown.
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_PreInit_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after every local step has succeeded, and its state becomes
        ' the result of the phase.
        Return MyBase.PreInit()
    End Function ' PreInit

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' These locals are set to Nothing in Finally on every exit path, including when an
        ' exception is thrown.
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' Declaration des informations sur les fichiers
            oFolderInfos = New FolderInfos
            ' The file named File_SourceName_1 is copied from the source file path into the
            ' destination folder.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder comes from the same Paths(MyBase.Resources) call that PreTest
            ' uses to rebuild the workbook path, so the copy and the later lookup point to the
            ' same file.
            oFolderInfos.DestinationFolder = Paths(MyBase.Resources)

            ' Pairs the source and destination file names read from resources; the same
            ' File_DestinationName_1 value is used below to open the copy and later in PreTest to
            ' find and check it.
            oFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' FileCopy works from this list, so only the one pair added here is copied.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copie des fichiers
            FileSystem.FileCopy(oFolderInfos)

            ' Ouvre le classeur utilisateur  
            oWb = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the opened copy makes it the ActiveWorkbook that InitComplete saves and
            ' that Test reads without searching for it again.
            oWb.Activate()

            ' Positionnement de la visualisation des commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' Maximisation de la fenêtre Excel
            If Not (oWb Is Nothing) Then
                ' ActiveWindow here is the window of the workbook just activated, so this
                ' maximizes the user's copy.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tâches génériques de finalisation de l'initialisation
            My.Component.Init.FinalTasks(MyBase.Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, MyBase.Resources.JalralorExerciseFolder)))

        Catch ioEx As WindowsApplicationException
            ' The rethrow and the wrap below follow the same pattern as PreInit, with the Init
            ' error number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_Init_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ioEx
        Finally
            ' Only the local references are dropped here; the workbook itself stays open in Excel
            ' for the user.
            oWb = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when the copy, open and final tasks did not throw.
        Return MyBase.Init()
    End Function ' Init

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The count check means Save is only called when a workbook is open, so ActiveWorkbook
            ' exists; the one saved is whichever workbook is active at that moment.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            ' The message text matches Init's, so only the error number tells an InitComplete
            ' failure apart from an Init failure.
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_InitComplete_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ioEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function ' InitComplete

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Passed to GetWorkBook with the full path of the destination copy and then handed to the
        ' later checks that need the workbook.
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' Each check below runs only if the one before it returned Ok; the first non-Ok state
            ' is returned unchanged and the rest are skipped.
            Dim ioReturnResult As Base.AssignedUnit.ReadyState

            ' Tâches génériques de préparations du test
            ioReturnResult = My.Component.PreTest.CommonTasks(MyBase.Resources)
            ' A non-Ok state from the common tasks ends PreTest before Excel is activated.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Brings the Excel application managed by the component forward before the edit mode
            ' and workbook checks.
            My.Component.ApplicationManager.Activate()

            ' Tests si le mode édition est actif ou non
            ioReturnResult = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            ' Edit mode is checked before any workbook lookup, so a cell still being edited ends
            ' PreTest at this point.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Recherche le classeur utilisateur (d'après le nom du fichier original)
            ioReturnResult = My.Component.PreTest.GetWorkBook(MyBase.Resources, oWb, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(MyBase.Resources), MyBase.Resources.GetStringValue("File_DestinationName_1"))))
            ' The path is built from the same destination folder and file name used when Init
            ' copied and opened the file.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Contrôle que le classeur utilisateur n'a pas été masqué
            ioReturnResult = My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' The hidden check works from the file name alone, while the active and sheet checks
            ' below use the workbook found above.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Contrôle que le classeur utilisateur soit le classeur actif
            ioReturnResult = My.Component.PreTest.IsWorkBookActive(MyBase.Resources, oWb)
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Contrôler le bon nombre de feuilles
            ioReturnResult = My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, oWb)
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Contrôler le nom de l'ensemble des feuilles
            ioReturnResult = My.Component.PreTest.IsSheetsNameOK(MyBase.Resources, oWb, 0)
            ' Only an Ok result from the sheet name check lets PreTest go on to the cell checks.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Test si les cellules à mettre en format conditionnel sont valides
            Dim oCells(0, 1) As Object

            ' Row 0 of the table names sheet 1 and the range K4:K18, which is the same sheet and
            ' range that Test reads through Sheets(1) and Range("K4:K18").
            oCells(0, 0) = 1
            oCells(0, 1) = "K4:K18"

            ' The cell table built above is passed with the workbook, so only sheet 1, range
            ' K4:K18, is checked here.
            ioReturnResult = My.Component.PreTest.IsValidCell(MyBase.Resources, oWb, oCells)
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

            ' Tests si le commentaire existe et s'il est correct
            ioReturnResult = My.Component.PreTest.IsCommentOK(MyBase.Resources, oWb, 1, "N22")
            ' Checks the comment on cell N22 of sheet 1; this is the last pre-test check before
            ' the base PreTest runs.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReturnResult
            End If

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_PreTest_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ioEx
        Finally
            ' Drops only the local reference to the workbook; the workbook stays open for Test.
            oWb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function ' PreTest

    ''' <summary>
    ''' The result passed in is replaced by a new Result, so the caller always gets a fresh score
    ''' and message; the returned ReadyState is Ok for both passing and failing answers.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Base.AssignedUnit.ReadyState

        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' Création du résultat
        result = New Result
        ' Affectation du classeur utilisateur
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' The Result and the ActiveWorkbook read above sit outside the Try, so an exception there
        ' is neither traced nor wrapped with the Test error number.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The order of the checks matters: NoFormatCondition and ManyFormatCondition together
        ' ensure each cell has exactly one condition before the later checks read
        ' FormatConditions.Item(1) on every cell.
        Try
            ' Charge la feuille à contrôler
            oWs = oWb.Sheets(1)
            ' Charge les cellules à contrôler
            oRange = oWs.Range("K4:K18")

            ' Test la présence d'une valeur dans au moins une cellule
            If CheckEmptyCell(oRange) = True Then
                ' A failing answer gives score 0 with the matching resource message and still
                ' returns Ok, because the grade is carried in result and not in the state.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test l'absence de format conditionnel
            If NoFormatCondition(oRange) = True Then
                ' Reached only when every cell is filled; any cell without a condition gives
                ' Html_Response_B.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test si plusieurs formats conditionnels sont utilisés
            If ManyFormatCondition(oRange) = True Then
                ' After this, each cell in K4:K18 has exactly one format condition.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test le type de format conditionnel utilisé
            If TypeFormatCondition(oRange) = False Then
                ' The type check and the operator and formula check both give the message
                ' Html_Response_D.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test la valeur de la condition
            If CorrectCondition(oRange) = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test la similitude des formats conditionnels
            If UniformFormatCondition(oRange) = False Then
                ' Passing means every cell's condition has the same font and interior colors as
                ' the condition on K4.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test l'absence de modification des propritétés des polices
            If NoModification(oRange) = True Then
                ' True when a cell's condition still has font color 393372, interior color 0 and
                ' no pattern; because the colors are uniform by now, that describes every cell.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test la modification de la couleur des polices du format conditionnel
            If FontColorModified(oRange) = False Then
                ' Because the font colors were found uniform above, FontColorModified gives the
                ' same answer as if it checked every cell.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test la modification des attributs de la couleur de fond
            If BackgroundColorModified(oRange) = False Then
                ' Last check: the interior of the conditions must differ from color 0 with no
                ' pattern.
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_H")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example of a passing answer: all 15 cells filled, each with one cell-value rule
            ' using xlGreater and "=130", the same colors as K4, a font color other than 393372
            ' and a nonzero interior color, so every check passes and the score is 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_Test_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ioEx
        Finally
            ' Drops only the local COM references; the workbook stays open for TestComplete to
            ' close.
            oWb = Nothing
            oWs = Nothing
            oRange = Nothing
        End Try

        ' Marks the passing path in the trace; the failing paths trace the name of their response
        ' key instead.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function ' Test

    ''' <summary>
    ''' Closes the files and restores the user's settings after grading; it needs pioUserParameters
    ''' from PreInit.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Execute la méthode classique des clients
            Dim ioReturnResult As Base.AssignedUnit.ReadyState

            ' Tâches génériques de post-test
            ioReturnResult = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            ' On a non-Ok state from the common tasks, the state None first triggers closing of
            ' all files in the folders; if that close fails, its state is returned instead of the
            ' common tasks' state.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Si l'état envoyé est IsWarning, les fichiers sont fermés avant de retourner l'état
                If ioReturnResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' The folders passed are the destination folder and the template folder, the
                    ' same pair used by the final close below.
                    Dim ioCloseResult As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If ioCloseResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioCloseResult
                    End If

                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReturnResult
            End If

            ' Test si le mode édition est actif ou non
            ioReturnResult = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            ' A cell still in edit mode stops the phase here, so the working file is not closed
            ' and the parameters are not restored.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReturnResult
            End If

            ' Sauvegarde et fermeture du fichier de travail (le classeur utilisateur)
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ' Fermeture des autres fichiers (classeur source et autres fichiers déclarés)
            ioReturnResult = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' The user parameters are restored only if closing the other files returns Ok.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReturnResult
            End If

            ' Utilisateur : restauration des paramètres
            My.Component.TestComplete.RestoreParamUser(MyBase.Resources, Paths.SourceFilePath, pioUserParameters)

            ' Recherche les autres fichiers à fermer
            ioReturnResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            ' This final sweep of the folders runs after the parameters are restored, and a non-Ok
            ' result from it is returned directly.
            If ioReturnResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReturnResult
            End If

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_TestComplete_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and the restore went through.
        Return MyBase.TestComplete()
    End Function ' TestComplete
#End Region ' Méthodes

#Region "Méthodes privées"
    ' Point de contrôle spécifique au point 43.05
    ' Vérifie que l'utilisateur a bien saisi des valeurs dans les cellules K4 à K18
    Private Function CheckEmptyCell(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        ' Returns True as soon as any cell in the range has a Value of Nothing, so one empty cell
        ' is enough to fail; for example, if K4 to K17 are filled and K18 is empty, Test answers
        ' Html_Response_A.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckEmptyCell")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            ' For Each over a single-column range visits the cells from top to bottom, from K4 to
            ' K18.
            For Each oCell In oRange

                If oCell.Value Is Nothing Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell", "True")
                    Return True
                End If
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckEmptyCell du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_CheckEmptyCell_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell")
            Throw ioEx
        Finally
            oCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell", "False")
        ' False means no cell in the range has a Value of Nothing.
        Return False

    End Function ' CheckEmptyCell


    ''' <summary>
    ''' Returns True for the first cell whose FormatConditions collection is empty, so every cell in
    ''' K4:K18 needs its own condition.
    ''' </summary>
    Private Function NoFormatCondition(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "NoFormatCondition")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oFormCond As Microsoft.Office.Interop.Excel.FormatConditions = Nothing

        Try
            For Each oCell In oRange
                ' FormatConditions is read for each cell separately, so a condition set on only
                ' part of the range still leaves the other cells at a count of 0.
                oFormCond = oCell.FormatConditions
                ' Teste l'existence d'un format conditionnel
                If oFormCond.Count = 0 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition", "True")
                    Return True
                End If
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NoFormatCondition du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_NoFormatCondition_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition")
            Throw ioEx
        Finally
            oCell = Nothing
            oFormCond = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition", "False")
        ' False means every cell has at least one condition, which ManyFormatCondition and the
        ' later Item(1) reads depend on.
        Return False


    End Function ' NoFormatCondition


    ''' <summary>
    ''' Returns True for the first cell with more than one condition; combined with the check before
    ''' it, a False result means each cell has exactly one.
    ''' </summary>
    Private Function ManyFormatCondition(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ManyFormatCondition")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oFormCond As Microsoft.Office.Interop.Excel.FormatConditions = Nothing

        Try
            For Each oCell In oRange
                ' Estime le nombre d'objets format conditionnel
                oFormCond = oCell.FormatConditions
                If oFormCond.Count > 1 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition", "True")
                    Return True
                End If
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ManyFormatCondition du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_ManyFormatCondition_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition")
            Throw ioEx
        Finally
            oCell = Nothing
            oFormCond = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition", "False")
        Return False

    End Function ' ManyFormatCondition


    ''' <summary>
    ''' Reads the first condition of each cell and returns False as soon as one is not of type
    ''' xlCellValue; True only when all 15 cells pass.
    ''' </summary>
    Private Function TypeFormatCondition(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TypeFormatCondition")
        Dim ioType As Microsoft.Office.Interop.Excel.XlFormatConditionType
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim oFormCond As Microsoft.Office.Interop.Excel.FormatConditions = Nothing
        Dim oCondition As Object = Nothing

        Try
            For Each oCell In oRange
                ' Lit le format conditionnel
                oFormCond = oCell.FormatConditions
                ' The Item(1) lookup and the Type read are made late-bound through reflection,
                ' with Item given the index 1 as its argument.
                oCondition = oFormCond.GetType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oFormCond, New Object() {1})
                ioType = oCondition.GetType.InvokeMember("Type", Reflection.BindingFlags.GetProperty, Nothing, oCondition, New Object() {})
                ' Any other condition type, such as a formula-based rule, fails the check.
                If ioType <> Microsoft.Office.Interop.Excel.XlFormatConditionType.xlCellValue Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition", "False")
                    Return False
                End If
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TypeFormatCondition du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_TypeFormatCondition_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition")
            Throw ioEx
        Finally
            oCell = Nothing
            oFormCond = Nothing
            oCondition = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition", "True")
        Return True

    End Function ' TypeFormatCondition


    ''' <summary>
    ''' Each cell's single condition must use the xlGreater operator and have Formula1 exactly equal
    ''' to the string "=130"; for example, xlGreaterEqual with "=130", or xlGreater with "=131",
    ''' returns False.
    ''' </summary>
    Private Function CorrectCondition(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CorrectCondition")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            For Each oCell In oRange

                ' Item(1) is safe to read here only because Test calls this after the checks that
                ' confirm each cell has one condition.
                Dim oFormCond As Microsoft.Office.Interop.Excel.FormatCondition = oCell.FormatConditions.Item(1)

                ' Or evaluates both sides, so Formula1 is read even when the operator already
                ' fails.
                If oFormCond.Operator <> Microsoft.Office.Interop.Excel.XlFormatConditionOperator.xlGreater _
                        Or oFormCond.Formula1 <> "=130" Then

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition", "False")
                    Return False
                End If

                oFormCond = Nothing

            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectCondition du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_CorrectCondition_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition")
            Throw ioEx
        Finally
            oCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition", "True")
        Return True

    End Function ' CorrectCondition


    ''' <summary>
    ''' Takes the font and interior colors of K4's condition as the reference and returns False at
    ''' the first other cell whose colors differ; this works because For Each reaches K4 before the
    ''' other cells.
    ''' </summary>
    Private Function UniformFormatCondition(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "UniformFormatCondition")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim sAddress As String = ""
        Dim iFontColor As Integer
        Dim iInteriorColor As Integer

        Try
            For Each oCell In oRange

                Dim oFormCond As Microsoft.Office.Interop.Excel.FormatCondition = oCell.FormatConditions.Item(1)

                ' Enregistre la couleur des polices du premier format conditionnel (cellule K4)
                Try
                    ' Address with its default arguments gives the absolute form, so K4 is matched
                    ' as "$K$4".
                    If oCell.Address(, , Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1) = "$K$4" Then
                        iFontColor = oFormCond.Font.Color
                        iInteriorColor = oFormCond.Interior.Color

                    ElseIf oFormCond.Font.Color <> iFontColor Or oFormCond.Interior.Color <> iInteriorColor Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition", "False")
                        Return False
                    End If

                Catch ex As Exception

                    ' Ignore l'erreur éventuelle
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition", "False")
                    ' Any error while reading the address or the colors of one cell counts as a
                    ' failed check rather than being wrapped as an exception.
                    Return False
                End Try

                oFormCond = Nothing

            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction UniformFormatCondition du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_UniformFormatCondition_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition")
            Throw ioEx
        Finally
            oCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition", "True")
        ' True means every cell from K5 to K18 matched K4's font and interior colors.
        Return True

    End Function ' UniformFormatCondition


    ''' <summary>
    ''' Returns True at the first cell whose condition has font color 393372, interior color 0 and a
    ''' DBNull pattern all at once.
    ''' </summary>
    Private Function NoModification(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "NoModification")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            For Each oCell In oRange
                Dim oFormCond As Microsoft.Office.Interop.Excel.FormatCondition = oCell.FormatConditions.Item(1)

                ' And evaluates all three parts, so every property is read on each cell even when
                ' the first comparison already fails.
                If oFormCond.Font.Color = 393372 And oFormCond.Interior.Color = 0 And IsDBNull(oFormCond.Interior.Pattern) = True Then

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoModification", "True")
                    Return True
                End If
                oFormCond = Nothing
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoModification")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NoModification du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_NoModification_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoModification")
            Throw ioEx
        Finally
            oCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NoModification", "False")
        Return False

    End Function ' NoModification


    ''' <summary>
    ''' Returns True at the first cell whose condition font color is not 393372, and False only if
    ''' all 15 cells have exactly that value.
    ''' </summary>
    Private Function FontColorModified(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "FontColorModified")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            For Each oCell In oRange
                Dim oFormCond As Microsoft.Office.Interop.Excel.FormatCondition = oCell.FormatConditions.Item(1)
                If oFormCond.Font.Color <> 393372 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FontColorModified", "True")
                    Return True
                End If
                oFormCond = Nothing
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FontColorModified")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FontColorModified du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_FontColorModified_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FontColorModified")
            Throw ioEx
        Finally
            oCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FontColorModified", "False")
        Return False

    End Function ' FontColorModified


    ''' <summary>
    ''' Returns True at the first cell whose condition has an interior color other than 0, or else a
    ''' pattern that is not DBNull; False only when every cell has both color 0 and a DBNull
    ''' pattern.
    ''' </summary>
    Private Function BackgroundColorModified(ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "BackgroundColorModified")
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing

        Try
            For Each oCell In oRange
                Dim oFormCond As Microsoft.Office.Interop.Excel.FormatCondition = oCell.FormatConditions.Item(1)
                If oFormCond.Interior.Color <> 0 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BackgroundColorModified", "True")
                    Return True
                ElseIf Not IsDBNull(oFormCond.Interior.Pattern) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BackgroundColorModified", "True")
                    Return True
                End If
                oFormCond = Nothing
            Next

        Catch ioEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BackgroundColorModified")
            Throw
        Catch ex As Exception
            ' Erreur inatendue
            Dim ioEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction BackgroundColorModified du point : " & Me.GetType().ToString, ex)
            ioEx.ErrorNumber = enuExceptionNumber.AU4x4305_BackgroundColorModified_Error
            Trace.TraceError("Error : " & ioEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BackgroundColorModified")
            Throw ioEx
        Finally
            oCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BackgroundColorModified", "False")
        Return False

    End Function ' BackgroundColorModified
#End Region ' Méthodes privées

End Class ' AU4x4305
