' Grades an Excel exercise in which the learner must fill the block B16:D18 on the third sheet
' with an array formula whose nine results match expected values. The phase methods share state
' that fixes their order: PreInit saves the user parameters that TestComplete restores, and
' InitComplete loads the expected values that Test reads and then clears. Init copies the exercise
' workbook and opens the copy. PreTest checks the workbook's structure, cells and comments before
' Test scores. Each phase rethrows a WindowsApplicationException as it is and wraps any other
' exception with the phase's own error number from enuExceptionNumber.
Imports System.IO
Imports Microsoft.Office.Core


Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Security
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Cette classe permet de verifier si l'utilisateur sait
''' qu'une cellule peut contenir une formule
''' </summary>
''' <remarks></remarks>
Friend Class AU4x4706
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    ' pour la sauvegarde des paramètres utilisateur avant l'ouverture du dossier et
    ' leur rétablissement après la fermeture du dossier
    Private pioUserParameters As Tools.UserParameters

    ' pour la récuperation des valeurs ressources
    Private piotValues As List(Of String)

    ''' <summary>
    ''' Exists only while InitComplete converts the expected values; that method's Finally sets it
    ''' back to Nothing.
    ''' </summary>
    Private pioCommonTools As Tools.Common

    ''' <summary>
    ''' Enumeration des fautes utiles
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase puts its own number on the WindowsApplicationException it builds from an
        ''' unexpected exception, so a logged error shows which phase failed.
        ''' </summary>
        AU4x4706_PreInit_Error = 2005562
        AU4x4706_Init_Error = 2005564
        AU4x4706_InitComplete_Error = 2005565
        AU4x4706_PreTest_Error = 2005566
        AU4x4706_Test_Error = 2005567
        AU4x4706_TestComplete_Error = 2005568
    End Enum

    ''' <summary>
    ''' Retourne le GUID correspondant au fichier lui-même.
    ''' Chaque fichier sous-traite son GUID.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Un GUID.</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Casts the base field pioPaths on every read, so the read throws InvalidCastException if that
    ''' field holds another type; the setter stores the value without any check.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' '    Verifier si une application Office valide est lancee,
    '''     Verifier que cette application supporte le type de document attendu
    '''     Sauvegarder les parametres utilisateur 
    '''     Recuperer les données persos
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState

        ' DebutTrace here is paired with a FinTrace call on each return and rethrow path below.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' If the host application check fails, its non-Ok state goes back to the caller
            ' unchanged and the user parameters are not saved.
            oState = My.Component.PreInit.IsValidApplication(Resources)

            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oState
            End If

            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)


            ' sauvegarde des paramètres
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch oJalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' The Catch clauses are tried in order, so an exception already of the project's type
            ' keeps its own error number instead of being wrapped again.
            Throw
        Catch oEx As Exception
            ' Any other exception is wrapped with the PreInit error number and the original kept
            ' as the inner exception.
            Dim oJalralorEx As New WindowsApplicationException _
          (String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4706_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oJalralorEx.ToString()))

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw (oJalralorEx)
        Finally
            ' The Finally runs on every exit, including the early return and both throws, so the
            ' indent and the closing trace line happen after the FinTrace call on those paths too.
            Trace.Unindent()

            Trace.WriteLine("FIN function " & Me.GetType.ToString() & ".PreInit")
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The derived checks decide the state; the base implementation is consulted only once all
        ' of them have passed.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Pré-affectations de propriétés
    '''     Créer les dossiers utiles
    '''     Copier les fichiers utiles
    '''     Effectuer les sauvegardes utiles
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFileInfo As FileInfos

        Dim oFolderInfos As FolderInfos
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' The source folder is the exercise's source path and the destination is
            ' Paths(Resources); PreTest and TestComplete later look for the working file in that
            ' same destination.
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The copy is renamed from File_SourceName_1 to File_DestinationName_1, and every
            ' later phase locates the workbook by the destination name.
            oFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                      Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The copy in the destination folder is opened, not the source file, so the learner's
            ' edits never touch the original.
            oWkb = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path. _
            GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder,  _
                                                Resources.GetStringValue("File_DestinationName_1"))))
            oWkb.Activate()
            ' il semble qu'on ne peut pas utiliser oWkb.Windows(1).WindowState, il faut passer par Application.ActiveWindow
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlCommentIndicatorOnly
            If Not oWkb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The exercise folder is placed under the user's personal folder and resolved to a
            ' full path before being handed to FinalTasks.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path. _
                            GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch oJalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException _
               (String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4706_Init_Error
            Trace.TraceError(String.Concat("Error : ", oJalralorEx.ToString()))
            Throw (oJalralorEx)
        Finally
            ' Clearing these locals in Finally drops the workbook reference on both the success
            ' and failure paths.
            oWkb = Nothing
            oFolderInfos = Nothing
            oFileInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Récuperer les valeurs attendues
    ''' Enregistrer le classeur actif
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' With no workbook open, no expected values are loaded and nothing is saved;
            ' piotValues then stays as it was.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                pioCommonTools = New Tools.Common ' pour convertDecimalSeparator

                piotValues = New List(Of String)
                ' Nine values come from Var_Value1 to Var_Value9 and are stored at indexes 0 to 8;
                ' Test compares cell number i of B16:D18 with index i - 1, so the order must
                ' follow the cell order of that range.
                For iIndex As Integer = 1 To 9
                    piotValues.Add(pioCommonTools.convertDecimalSeparator(Resources.GetStringValue _
                        ("Var_Value" & iIndex).ToString))
                Next
                ' Saves the opened copy as it stands at the end of initialisation.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch oJalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException _
               (String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4706_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", oJalralorEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw (oJalralorEx)
        Finally
            pioCommonTools = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    '''   Verifier que l'application est démarrée
    '''     Verifier que le fichier de travail est ouvert
    '''     Verifier que le contenu du fichier est correct
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' Each check returns its first non-Ok state at once, so later checks never run on an
            ' application or workbook that failed an earlier one.
            oState = My.Component.PreTest.CommonTasks(Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Brings the application forward before checking edit mode and reading workbooks.
            My.Component.ApplicationManager.Activate()

            oState = My.Component.PreTest.IsInEditMode(Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' The working file is located by the same full path Init opened, Paths(Resources)
            ' joined with File_DestinationName_1; oWkb goes in as Nothing and is then passed to
            ' each later check.
            oState = My.Component.PreTest.GetWorkBook(Resources, oWkb, _
                System.IO.Path.GetFullPath _
                (System.IO.Path.Combine _
                (Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Makes sure the working file is not hidden, which would otherwise prevent the learner
            ' from seeing it.
            oState = My.Component.PreTest.IsWorkBookHide(Resources, _
                Resources.GetStringValue("File_DestinationName_1"))
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Test reads ActiveWorkbook rather than a path, so this check is what ties Test to the
            ' working file.
            oState = My.Component.PreTest.IsWorkBookActive(Resources, oWkb)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' The sheet count and sheet names are checked before any sheet is reached by index,
            ' since later checks address sheets 1, 2 and 3.
            oState = My.Component.PreTest.IsSheetNumberOK(Resources, oWkb)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsSheetsNameOK(Resources, oWkb)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' on stocke le Sheet à verifier dans un tableau de type objet pour le paramètre pavCellRangeArray
            ' Sheet 3
            Dim oCellRangeArray(0, 1) As Object

            ' The array holds a single row: column 0 holds the sheet index 3 and column 1 holds
            ' the address B16:D18, the block that Test grades.
            oCellRangeArray(0, 0) = 3
            oCellRangeArray(0, 1) = "B16:D18"


            oState = My.Component.PreTest.IsValidCell(Resources, oWkb, oCellRangeArray)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            ' Checks the comment on D8 of sheet 1, then K84 of sheet 2 and G21 of sheet 3; any
            ' failure stops PreTest with that state.
            oState = My.Component.PreTest.IsCommentOK(Resources, oWkb, 1, "D8")
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsCommentOK(Resources, oWkb, 2, "K84")
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

            oState = My.Component.PreTest.IsCommentOK(Resources, oWkb, 3, "G21")
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oState
            End If

        Catch oJalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException _
               (String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4706_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oJalralorEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (oJalralorEx)
        Finally
            oWkb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Verifie si chaque cellule et si l'utilisateur sait 
    ''' qu'une cellule peut contenir une formule
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function [Test](ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim iIndex As Integer

        Dim oCellToTest As Microsoft.Office.Interop.Excel.Range
        Dim oCellRange As Microsoft.Office.Interop.Excel.Range
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim oWkb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        oSheet = Nothing
        oCellRange = Nothing
        oCellToTest = Nothing

        ' A new Result is assigned before anything else, so the caller receives a Result even when
        ' grading stops early.
        result = New Result
        ' These lines sit before the Try, so an exception here reaches the caller without the Test
        ' error number; they assume the active workbook is the one PreTest verified.
        oWkb = My.Component.ApplicationManager.Application.ActiveWorkbook
        oSheet = oWkb.Sheets(3)
        oSheet.Activate()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' on cible l'objet a tester
            oCellRange = oSheet.Range("B16:D18")
            ' Cells(i) on a multi-cell range walks row by row: index 1 is B16, 3 is D16, 4 is B17
            ' and 9 is D18.
            For iIndex = 1 To oCellRange.Cells.Count
                oCellToTest = oCellRange.Cells(iIndex)
                ' First stage: a single cell holding a constant instead of a formula stops grading
                ' with response B and a score of 0.
                If Not Convert.ToBoolean(oCellToTest.HasFormula) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")

                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If
            Next


            ' Second stage: the whole block must be an array formula; nine separate formulas pass
            ' the first stage but get response C here.
            If Convert.ToBoolean(oCellRange.HasArray) Then
                ' vérifie que l'utilisateur a rentrée les valeurs manquantes
                For iIndex = 1 To oCellRange.Cells.Count
                    oCellToTest = oCellRange.Cells(iIndex)
                    ' An empty cell counts as a wrong value and gets the same response D as a
                    ' mismatch.
                    If Not oCellToTest.Value() Is Nothing Then
                        ' The comparison is an exact string match of the cell value's ToString
                        ' against the converted expected value; for example a cell holding 2.5
                        ' matches only if the expected string is formatted the same way, so 2.50
                        ' would not match.
                        If oCellToTest.Value().ToString() <> piotValues.Item(iIndex - 1) Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_D")

                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    Else
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_D")

                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            
            ' Reached only after all nine cells passed all three stages; every failure path above
            ' sets the score to 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oJalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException _
               (String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4706_Test_Error
            Trace.TraceError(String.Concat("Error : ", oJalralorEx.ToString()))

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (oJalralorEx)
        Finally
            oWkb = Nothing
            oSheet = Nothing
            oCellRange = Nothing
            oCellToTest = Nothing
            ' The expected values are consumed here, so a second Test run needs InitComplete to
            ' build them again.
            piotValues = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok is returned for a pass and for every graded failure; the verdict travels in result,
        ' not in the state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Referme les fichiers non fermés
    ''' Restaure les paramètres utilisateur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' A non-Ok state from the common tasks skips the remaining close and restore steps
            ' below.
            oState = My.Component.TestComplete.CommonTasks(Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The extra close of every file in the destination and template folders runs only
                ' when the state is None; if that close fails, its own state is returned instead.
                If oState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders _
                    (Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseState
                    End If
                End If

                ' After a Warning whose close succeeds, the Warning is returned, which skips the
                ' steps below and MyBase.TestComplete. Any other non-Ok state from CommonTasks
                ' is returned unchanged.
                Return oState
            End If

            ' On teste si le document est toujours inactif
            oState = My.Component.PreTest.IsInEditMode(Resources)
            ' If the application is still in edit mode, the state is returned before any file is
            ' closed, so the user parameters are not restored on this path.
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If

            ' The result of closing the working file is discarded, so a failure here does not stop
            ' the steps that follow.
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Other open files are closed before the user parameters are restored.
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If

            ' Puts back the parameters PreInit saved in pioUserParameters; if PreInit returned
            ' early, nothing was saved for this call to restore.
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' A final sweep closes any file still open from the destination or template folders; a
            ' non-Ok result is returned without calling the base implementation.
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oState
            End If

        Catch oJalralorEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As Exception
            Dim oJalralorEx As New WindowsApplicationException _
               (String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), oEx)
            oJalralorEx.ErrorNumber = enuExceptionNumber.AU4x4706_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oJalralorEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw (oJalralorEx)
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every close and restore step succeeded.
        Return MyBase.TestComplete()
    End Function

End Class
