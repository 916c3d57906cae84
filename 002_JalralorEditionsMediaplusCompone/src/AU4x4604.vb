' Grades an Excel exercise in which the learner must set a list filter on the second column of a
' worksheet. The class runs as an assigned-unit manager through six overridden stages. PreInit
' validates the application and saves the user's settings into pioUserParameters, which
' TestComplete later passes to RestoreParamUser, so PreInit must have run before TestComplete.
' Init copies the source workbook into the destination folder and opens that copy, PreTest checks
' the Excel state and the shape of the workbook, Test inspects the AutoFilter and fills in the
' Result score and message, and TestComplete closes files and restores settings. Every stage pairs
' DebutTrace with a FinTrace on each exit, rethrows WindowsApplicationException as it is, and
' wraps any other exception with a stage-specific error number.
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO

''' <summary>
''' Each stage returns the first non-Ok ReadyState it gets from a helper check, and returns the base
''' class result when it finishes normally; Test instead returns its own Ok state.
''' </summary>
Friend Class AU4x4604
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds the settings captured by SaveParamUser in PreInit. It stays Nothing until PreInit
    ''' reaches that call, and only TestComplete reads it, through RestoreParamUser.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

    '************************************************************************************************************
    '************************************** ERRORS ***************************************************
    '************************************************************************************************************

    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each stage has its own number, set on the WindowsApplicationException that the stage
        ''' builds when it wraps a non-application exception. 2005446 does not appear in this list.
        ''' </summary>
        AU4x4604_PreInit_Error = 2005444
        AU4x4604_Init_Error = 2005445
        AU4x4604_InitComplete_Error = 2005447
        AU4x4604_PreTest_Error = 2005448
        AU4x4604_Test_Error = 2005449
        AU4x4604_TestComplete_Error = 2005450
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Excel component's Paths type and is backed by pioPaths,
    ''' which is not declared in this class. SourceFilePath, Item, PersonalFolder and
    ''' TemplateFolder, which the stages read, all come through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    '--------------------------------------------------------------------
    '   PreInit
    '--------------------------------------------------------------------
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit below calls FinTrace first, including the early returns and both catch paths,
        ' so each DebutTrace has a matching end in the trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Test de l'application
            Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state ends PreInit at once, before the common tasks run and before the user
            ' settings are saved, which leaves pioUserParameters unset.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            'Taches Communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegarde les paramètres utilisateur de l'application
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch Exp As WindowsApplicationException
            ' Application exceptions pass through unchanged so that their own error number
            ' survives; this path only closes the trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Exp As Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged
            ' with Trace.TraceError, and thrown in place of the original, which stays as the inner
            ' exception.
            Dim Exp_V2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Exp)
            Exp_V2.ErrorNumber = enuExceptionNumber.AU4x4604_PreInit_Error
            Trace.TraceError("Error : " & Exp_V2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exp_V2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when validation passed and the settings were saved.
        Return MyBase.PreInit

    End Function

    '--------------------------------------------------------------------
    '   Init
    '--------------------------------------------------------------------
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Init prepares the working copy that every later stage reads.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Declaration des objets utilisés dans le pod
        Dim oFifo As FolderInfos = Nothing
        Dim oFilo As FileInfos = Nothing
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' Builds a copy job for one file. The source folder is SourceFilePath, the destination
            ' is Paths.Item for these resources, and the single pair of file names is read from
            ' File_SourceName_1 and File_DestinationName_1.
            oFifo = New FolderInfos
            'Variables utilisées pour le renseignement des dossier dans lesquels on doit trouver les fichiers 
            oFifo.SourceFolder = Paths.SourceFilePath
            oFifo.DestinationFolder = Me.Paths.Item(Me.Resources)

            oFilo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFifo.FileInfosList.Add(oFilo)

            ' The copy must finish before the Open below, because Open reads the file from the
            ' destination folder, not from the source folder.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFifo)

            'le classeur est ouvert depuis le dossier des exercices Jalralor
            oWorkBook = ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(System.IO.Path.Combine(oFifo.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activate makes this copy the ActiveWorkbook, and that is the workbook InitComplete
            ' saves and Test reads its first sheet from.
            oWorkBook.Activate()


            'on désactive l'affichage des commentaires dans le classeur
            ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'on maximise la fenetre Excel
            If Not oWorkBook Is Nothing Then
                ' Window state is set through ActiveWindow, which after the Activate above is the
                ' window of the copied workbook.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Taches Communes
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch Exp_Jalralor As WindowsApplicationException
            ' Application exceptions are rethrown untouched. The Finally block below still clears
            ' the local references on this path.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Exp As Exception
            ' Any other failure, such as a failed copy or Open, is wrapped with the Init error
            ' number and logged before it is thrown.
            Dim Exp_V2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exp)
            Exp_V2.ErrorNumber = enuExceptionNumber.AU4x4604_Init_Error
            Trace.TraceError("Error : " & Exp_V2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exp_V2
        Finally
            'libération mémoire
            oWorkBook = Nothing
            ' Only the local references are dropped here. The workbook stays open in Excel for
            ' InitComplete, PreTest and Test.
            oFilo = Nothing
            oFifo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'retourne un code OK
        Return MyBase.Init

    End Function

    '--------------------------------------------------------------------
    '   InitComplete
    '--------------------------------------------------------------------
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' InitComplete only saves; it makes no checks of its own.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Sauvegarde du workbook
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ' When no workbook is open the save is skipped and the stage still returns the
                ' base result. Otherwise the workbook that is active at this point is saved, which
                ' is normally the copy opened in Init.
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch Exp_Jalralor As WindowsApplicationException
            ' Application exceptions are rethrown as they are, after the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Exp As Exception
            ' The wrapping message is the same as in Init, so the error number is what tells the
            ' two stages apart.
            Dim Exp_V2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Exp)
            Exp_V2.ErrorNumber = enuExceptionNumber.AU4x4604_InitComplete_Error
            Trace.TraceError("Error : " & Exp_V2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Exp_V2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'retourne un code OK
        Return MyBase.InitComplete

    End Function

    '--------------------------------------------------------------------
    '   PreTest
    '--------------------------------------------------------------------
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' This reference is handed to GetWorkBook below, and the later checks use whatever it
        ' holds after that call. Finally clears it.
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Traitements réalisés pour une application classique sous MS OFFICE
            Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every check in PreTest follows the same pattern: the first non-Ok state becomes the
            ' stage result, so a later check runs only when all earlier ones have passed.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Excel is activated before the edit-mode check and the workbook lookup that follow.
            ApplicationManager.Activate()
            'Le mode édition de Excel est actif ?
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'Recupere le classeur 
            ioReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook looks up the destination folder path joined with File_DestinationName_1
            ' and made absolute, which is the same file Init opened.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'verifie que le classeur passé en parametre ne possede pas de fenetre masquees
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' IsWorkBookHide is given only the file name, not the full path used for GetWorkBook.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'verifie que la workbook passé en argument est bien celle qui est saisie dans excel
            ioReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            ' A non-Ok state here means the workbook found by GetWorkBook is not the one Excel has
            ' active.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'vérifie que le classeur ne possède pas plus de feuille de calcul qu'il ne doit
            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            ' The sheet count is checked before the sheet names and the ListObject count, so a
            ' workbook with extra sheets fails here first.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'vérifie que les feuilles à modifier du classeur ont le bon nom
            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            'vérifie le nombre de ListObject de la feuille active
            ioReadyState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch Exp_Jalralor As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Exp As Exception
            Dim Exp_V2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Exp)
            Exp_V2.ErrorNumber = enuExceptionNumber.AU4x4604_PreTest_Error
            Trace.TraceError("Error : " & Exp_V2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Exp_V2
        Finally
            ' Only the local reference is cleared here; the workbook itself is not closed.
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all seven checks returned Ok.
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Returns Ok on every normal path. The verdict travels in result.Score, which is 0 or 100, and
    ''' in result.Message, which holds one Html_Response string or HtmlWellDone. The ByRef result is
    ''' replaced by a new Result before anything else runs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oWorkSheet_Name As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Holds the address of the cell that was active on entry. Each failing path selects it
        ' again before it returns.
        Dim sCellAddress As String = ""
        ' Counts how many entries of an array Criteria1 match Var_Filter1 or Var_Filter2.
        Dim iCriteriaNumber As Integer = 0
        ' sCriteria1 and sCriteria2 are only filled in the branch where Operator equals 2.
        Dim sCriteria1 As String = ""
        Dim sCriteria2 As String = ""

        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            oWorkBook = ApplicationManager.Application.ActiveWorkbook 'worbook
            ' FilterMode and all the cell selections use this first sheet, while the AutoFilter
            ' checks below read ActiveSheet instead.
            oWorkSheet_Name = CType(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet) 'Premiere worksheet
            sCellAddress = ApplicationManager.Application.ActiveCell.Address
            oWorkSheet_Name.Range("A1").Select()

            'la feuille du document a un Filtre ? 
            If oWorkSheet_Name.FilterMode = False Then
                ' FilterMode is False when the first sheet has no filtered rows, so the answer
                ' fails with response A.
                oWorkSheet_Name.Range(sCellAddress).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' From this point every filter is read from ActiveSheet.AutoFilter, whose Filters
            ' collection is indexed by column within the filtered range.
            oWorkSheet = CType(ApplicationManager.Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            'un filtre par listes a été ajouté au deuxieme colonne de la feuille ?
            If oWorkSheet.AutoFilter.Filters(2).On = False Then
                ' If the second column of the AutoFilter range has no active filter, the answer
                ' fails with response A again.
                oWorkSheet_Name.Range(sCellAddress).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A1 is selected again here. The failing paths below restore the entry cell, but the
            ' success path leaves this selection in place.
            oWorkSheet_Name.Range("A1").Select()

            'test si le filtre a été ajoute dans la colonne B = 2 
            If oWorkSheet.AutoFilter.Filters(1).On = True Or oWorkSheet.AutoFilter.Filters(3).On = True Or oWorkSheet.AutoFilter.Filters(4).On = True Then
                ' A filter on column 1, 3 or 4 gives response D even when column 2 is correct.
                ' Every Or operand is evaluated, so Filters(4) is always read and the AutoFilter
                ' range is taken to span at least four columns.
                oWorkSheet_Name.Range(sCellAddress).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérifie que le critère soit <> 
            If oWorkSheet.AutoFilter.Filters(2).Operator < 2 Then
                ' An Operator value below 2 fails with response E. A value of 2 goes on to the
                ' two-criteria check in the Else branch, and a value above 2 goes to the array
                ' check.
                oWorkSheet_Name.Range(sCellAddress).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'verifie que les parametres contenus dans Critere 1 et Critere 2 sont bien ceux attendus.
            If Not IsArray(oWorkSheet.AutoFilter.Filters(2).Criteria1) Then
                'le critere 1 contient t-il des valeurs ?
                If oWorkSheet.AutoFilter.Filters(2).Criteria1 Is Nothing Or getCriteria2(oWorkSheet.AutoFilter.Filters(2)) = "" Then
                    ' This applies when Criteria1 is a single value. A missing Criteria1, or a
                    ' Criteria2 that getCriteria2 cannot read or that converts to an empty string,
                    ' gives response E. Or evaluates both sides, so getCriteria2 runs even when
                    ' Criteria1 is Nothing.
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'le critère 2 contient t-il des valeurs ?
                If oWorkSheet.AutoFilter.Filters(2).Criteria1.ToString = "" Or oWorkSheet.AutoFilter.Filters(2).Criteria2.ToString = "" Then
                    ' As a second guard, either criterion converting to an empty string also gives
                    ' response E.
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' on teste le type d'operateur 
            If oWorkSheet.AutoFilter.Filters(2).Operator > 2 Then

                'si le critere a ete coche , dans le cas ou il y a un seul critere 
                'le critere peut etre un tableau 
                If IsArray(oWorkSheet.AutoFilter.Filters(2).Criteria1) Then
                    ' This is the array case, for operator values above 2. Entries are read from
                    ' index 1 to UBound, and each entry equal, ignoring case, to "=" plus
                    ' Var_Filter1 or Var_Filter2 adds one. For example, with Var_Filter1 "x" and
                    ' Var_Filter2 "y", {"=x","=y"} counts 2 and {"=x","=z"} counts 1.
                    iCriteriaNumber = 0
                    For i As Integer = 1 To UBound(oWorkSheet.AutoFilter.Filters(2).Criteria1)
                        If CType(CType(oWorkSheet.AutoFilter.Filters(2).Criteria1, Array).GetValue(i).ToString.ToLower, String) = "=" & Me.Resources.GetStringValue("Var_Filter1").ToLower Or CType(oWorkSheet.AutoFilter.Filters(2).Criteria1, Array).GetValue(i).ToString.ToLower = "=" & Me.Resources.GetStringValue("Var_Filter2").ToLower Then
                            iCriteriaNumber += 1
                        End If
                    Next i
                    ' Exactly two matches gives response C with score 0, and any other count, such
                    ' as 0, 1 or 3, gives response E. The same value listed twice also counts as
                    ' 2.
                    If iCriteriaNumber = 2 Then
                        oWorkSheet_Name.Range(sCellAddress).Select()
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        ' Every other count ends here with response E, after the entry cell is
                        ' selected again.
                        oWorkSheet_Name.Range(sCellAddress).Select()
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")

                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    'ce n'est pas un tableau 
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    ' A Criteria1 that is not an array, combined with an operator value above 2,
                    ' gives response E.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Else
                'le critere 1 et critère 2 contiennent t-ils les bonnes valeurs ?
                sCriteria1 = oWorkSheet.AutoFilter.Filters(2).Criteria1.ToString
                ' This branch is reached only when Operator equals 2, because lower values
                ' returned earlier. Both criteria are read as text and compared in lower case.
                sCriteria2 = oWorkSheet.AutoFilter.Filters(2).Criteria2.ToString

                'le critere 1 contient t-il une des valeurs attendues ?
                If Not sCriteria1.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter1").ToLower) And Not sCriteria1.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter2").ToLower) Then
                    ' Criteria1 must contain one of the two filter values as a substring. With "x"
                    ' and "y", "=x" or "*y*" passes, while "=z" gives response E.
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'le critère 2 contient t'il une des valeurs attendues ?
                If Not sCriteria2.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter1").ToLower) And Not sCriteria2.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter2").ToLower) Then
                    ' Criteria2 goes through the same substring test, independently of Criteria1,
                    ' so "=x" in both criteria passes this stage.
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Si le critere1 contient VAR_FILTER1 ON verifie que le critere2 ne contient pas VAR_FILTER2, et inversement 
                If sCriteria1.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter1").ToLower) AndAlso Not sCriteria2.ToLower = "=" & Me.Resources.GetStringValue("Var_Filter2").ToLower And Not sCriteria2.ToLower = "*" & Me.Resources.GetStringValue("Var_Filter2").ToLower And Not sCriteria2.ToLower = Me.Resources.GetStringValue("Var_Filter2").ToLower & "*" And Not sCriteria2.ToLower = "*" & Me.Resources.GetStringValue("Var_Filter2").ToLower & "*" Then
                    ' This is the cross check. When Criteria1 contains Var_Filter1, Criteria2 must
                    ' exactly equal "=y", "*y", "y*" or "*y*" for Var_Filter2 "y". The pair "=x"
                    ' and "=x" passes both substring tests above but fails here with response E.
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                If sCriteria1.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter2").ToLower) AndAlso Not sCriteria2.ToLower = "=" & Me.Resources.GetStringValue("Var_Filter1").ToLower And Not sCriteria2.ToLower = "*" & Me.Resources.GetStringValue("Var_Filter1").ToLower And Not sCriteria2.ToLower = Me.Resources.GetStringValue("Var_Filter1").ToLower & "*" And Not sCriteria2.ToLower = "*" & Me.Resources.GetStringValue("Var_Filter1").ToLower & "*" Then
                    ' This is the mirror case: when Criteria1 contains Var_Filter2, Criteria2 must
                    ' be one of the same four forms built from Var_Filter1. For example, "=y" with
                    ' "x*" passes and "=y" with "=y" fails.
                    oWorkSheet_Name.Range(sCellAddress).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Reached only after every check above has passed, which is the single path that
            ' scores 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch Exp_Jalralor As WindowsApplicationException
            ' Application exceptions from the Excel calls or resource lookups are rethrown
            ' unchanged after the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Exp As Exception
            ' Any other exception is wrapped with the Test number. This includes a COM error from
            ' reading a Filters index or a criterion.
            Dim Exp_V2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Exp)
            Exp_V2.ErrorNumber = enuExceptionNumber.AU4x4604_Test_Error
            Trace.TraceError("Error : " & Exp_V2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Exp_V2
        Finally
            ' Only the local references are dropped; no workbook or sheet is closed here.
            oWorkBook = Nothing
            oWorkSheet_Name = Nothing
            oWorkSheet = Nothing
        End Try

        ' The trace detail "Ok" marks the scoring path, while the failing paths log the name of
        ' the response they chose.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '--------------------------------------------------------------------
    '   TestComplete
    '--------------------------------------------------------------------
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' TestComplete tears the exercise down in a fixed order: common tasks, edit-mode check,
        ' working file, other files, user settings, and a final scan for open files.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Taches Communes
            Dim ioReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            'on ferme les fichiers Template
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'si KO
                If ioReadyState.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When CommonTasks reports None, a cleanup pass closes files in the
                    ' destination and template folders. A failing cleanup state is returned
                    ' instead; otherwise the state from CommonTasks is returned.
                    Dim ioReadyState_V2 As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ioReadyState_V2.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyState_V2
                    End If
                End If

                ' Any other non-Ok state from CommonTasks is returned without a cleanup pass.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Le mode édition de Excel est actif ?
            ioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The edit-mode check runs before any file is closed, so a non-Ok state here returns
            ' with the files still open and the settings not restored.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, enuSaveWorkingFiles.Automatic)

            'Ferme les autres fichiers des Jalralor_Dossiers Medias
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The result of CloseWorkingFile is not checked, but the result of CloseOtherFiles is,
            ' and its failure stops the stage before the user settings are restored.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            'Restaure les paramètres Utilisateurs de l'application
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, Me.pioUserParameters)

            'Verification que tous les fichiers ont été correctement fermés
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Restoring uses the settings saved in PreInit. The final scan of the destination and
            ' template folders returns its state when any file there is still open.
            If ioReadyState.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch Exp_Jalralor As WindowsApplicationException
            ' Application exceptions are rethrown unchanged after the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Exp As Exception
            ' Any other exception is wrapped with the TestComplete number and logged before it is
            ' thrown.
            Dim Exp_V2 As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Exp)
            Exp_V2.ErrorNumber = enuExceptionNumber.AU4x4604_TestComplete_Error
            Trace.TraceError("Error : " & Exp_V2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exp_V2
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every close and check above returned Ok.
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Reads Filter.Criteria2 inside a Try, so a failing read becomes an empty string instead of an
    ''' exception. Test treats that empty string the same as a missing or empty second criterion.
    ''' </summary>
    Private Function getCriteria2(ByVal oFilter As Microsoft.Office.Interop.Excel.Filter) As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "getCriteria2")
        Dim criteria2 As Object

        Try
            criteria2 = oFilter.Criteria2
        Catch ex As Exception
            ' The failure path still closes the trace, with an empty detail string.
            TraceHelp.FinTrace(Me.GetType.ToString, "getCriteria2", "")
            Return ""
        End Try

        ' The detail logged here is the same text that is returned to the caller.
        TraceHelp.FinTrace(Me.GetType.ToString, "getCriteria2", "oCriteria" & criteria2.ToString)
        Return criteria2.ToString

    End Function

End Class
