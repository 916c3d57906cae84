' Runs one graded Excel exercise through the assigned-unit lifecycle of the base manager: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit checks that Excel is usable and
' stores the user's Excel settings in pioUserParameters, which TestComplete hands back to
' RestoreParamUser, so PreInit must run before TestComplete. Init copies the exercise workbook
' into the working folder and opens the copy. PreTest locates that same copy and checks its
' structure before Test grades cells C3, A11, E4 and B10 of the first sheet through the private
' Check helpers. Unexpected exceptions in each method are wrapped in a WindowsApplicationException
' carrying a method-specific number from enuExceptionNumber.
#Region " Options & Imports "

Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports FixCOM = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports V1 = Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports System.IO


#End Region

''' <summary>Unité assignée du cours</summary>
Friend Class AU4x4105
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Déclarations "
    ''' <summary>Paramètres utilisateur à mémoriser</summary>
    Dim pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase or helper. Only the first member
    ''' has an explicit value and each later member is one more than the one before, so Init_Error
    ''' is 2004829 and CheckNumberFormat_Error is 2004836.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4105_PreInit_Error = 2004828
        AU4x4105_Init_Error
        AU4x4105_InitComplete_Error
        AU4x4105_PreTest_Error
        AU4x4105_Test_Error
        AU4x4105_TestComplete_Error
        AU4x4105_CheckC3Content_Error
        AU4x4105_CheckCellContent_Error
        AU4x4105_CheckNumberFormat_Error
    End Enum
#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Guid du composant
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Propriété permettant d'accéder à l'objet de gestion des chemins.
    ''' </summary>
    Protected Property Paths() As FixCOM.Paths
        Get
            ' Exposes the inherited pioPaths field as the component's FixCOM.Paths type; CType
            ' throws InvalidCastException if the field holds an object of another type, and the
            ' setter writes back to the same field.
            Return CType(pioPaths, FixCOM.Paths)
        End Get
        Set(ByVal Value As FixCOM.Paths)
            'nécessaire à la mécanique
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " PreInit "
    ''' <summary>
    ''' Pre-Initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The early return and both catch branches below call FinTrace before leaving, so each
        ' DebutTrace here is matched by one FinTrace with the same method name.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Each check returns a ReadyState; anything other than Ok is handed straight back to
            ' the caller and ends the pre-initialisation.
            Dim VioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'test en vu de la pré - init, l'application Excel existe t-elle bien
            '===================================================================
            VioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning early here means neither CommonTasks nor SaveParamUser runs, so
            ' pioUserParameters stays unset for this run.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return VioReadyState
            End If

            'Ajout de l'application dans la liste 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Action en vu de la pré - init, sauve: sens parcours, gestion saisie prédictive, mise à jour des liens automatiques
            '================================================================================================================
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown unchanged with its original stack; only other exception types are wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As Exception
            ' Any other failure becomes the inner exception of a new WindowsApplicationException
            ' tagged PreInit_Error, 2004828.
            Dim wae As New Common.Exceptions.WindowsApplicationException(String.Concat( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : ", _
                Me.GetType.ToString), Ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_PreInit_Error)
            ' TraceError logs the full text of the wrapper, which includes the inner exception,
            ' before it propagates.
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        ' Reached only when the application check returned Ok and the settings were saved; the
        ' final state is whatever the base PreInit returns.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function
#End Region


#Region " Init "
    ''' <summary>
    ''' Initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Source and destination descriptors for the copy; they are cleared in Finally together
        ' with the workbook reference.
        Dim VfiSource As Client.Plugin.Base.Component.FileInfos
        Dim VfoSource As Client.Plugin.Base.Component.FolderInfos
        Dim VobjWorkBook As ExcelInterop.Workbook = Nothing

        Try
            ' The copy goes from Paths.SourceFilePath to Paths(Resources), the same folder PreTest
            ' searches for the working workbook, so both must keep pointing at one folder.
            VfoSource = New Client.Plugin.Base.Component.FolderInfos
            VfoSource.SourceFolder = Paths.SourceFilePath
            VfoSource.DestinationFolder = Paths(Resources)
            ' One FileInfos pair maps the resource file name File_SourceName_1 to
            ' File_DestinationName_1; FileCopy receives the folder descriptor holding just this
            ' pair.
            VfiSource = New Client.Plugin.Base.Component.FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            VfoSource.FileInfosList.Add(VfiSource)
            'copie du fichier dans le dossier travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(VfoSource)


            'Ouverture du classeur
            VobjWorkBook = CType(My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(VfoSource.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")))), ExcelInterop.Workbook)

            'activation du classeur
            VobjWorkBook.Activate()

            ' Application-wide setting: comment markers are hidden in every open workbook, not
            ' only in the exercise copy.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            ' The window is maximised through ActiveWindow, which relies on the Activate call
            ' above having made the copy the active workbook.
            If VobjWorkBook IsNot Nothing Then
                'agrandissement de la fenêtre Excel
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            'Tâches finales de l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            ' Wrapped with Init_Error, 2004829, after any copy, open or FinalTasks failure.
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            'on libere la mémoire
            VobjWorkBook = Nothing
            ' Clearing the locals drops this method's references to the COM workbook and the
            ' descriptors; the workbook is not closed here and stays open in Excel.
            VfiSource = Nothing
            VfoSource = Nothing
        End Try
        ' Reached after a successful copy, open and FinalTasks; the base Init decides the returned
        ' state.
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region


#Region " InitComplete "
    ''' <summary>
    ''' Finalisation de l'initialisation de l'unité assignée
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' ActiveWorkbook is Nothing when no workbook is open, so the Count guard keeps Save
            ' from failing in that case; the saved book is whichever one is active, which after
            ' Init is the copy unless the user switched windows.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                'On sauvegarde le classeur ouvert dans la fenêtre.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            ' InitComplete_Error is 2004830; the message text reuses the initialisation wording.
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        ' With no workbook open the save is skipped silently and the base InitComplete still runs.
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    ''' <summary>
    ''' Pre-Test de l'unité assignée
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Holds the state of the latest check; checks run in a fixed order and the first non-Ok
        ' one is returned, so later checks run only when earlier ones passed.
        Dim VioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled by GetWorkBook through its ByRef argument and then passed to the later checks;
        ' before that call it is Nothing.
        Dim VobjWorkBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'test si exist, si hide, si pas read only
            VioReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' CommonTasks must return Ok before Excel is activated; on failure nothing else is
            ' touched.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'on s'active
            My.Component.ApplicationManager.Activate()

            'test si on est en Mode édition
            VioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Stops when the edit-mode check is not Ok, before any workbook object is looked up.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'On récupère l'objet Workbook dans l'application qui répond à certains critéres.
            VioReadyState = My.Component.PreTest.GetWorkBook(Resources, VobjWorkBook, Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook searches for the full path built from Paths(Resources) and
            ' File_DestinationName_1, the same path Init opened; a non-Ok state here leaves
            ' VobjWorkBook unusable for the later checks, so returning at once is required.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'test si caché ou visible
            VioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ' The hide check goes by the destination file name rather than by the workbook object.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'test si actif ou pas
            VioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, VobjWorkBook)
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'test nombre de sheet corret
            VioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, VobjWorkBook)
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'test si sheet pas renommés
            VioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, VobjWorkBook, 0)
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'Verification que les cellules soient présentes
            Dim VobjArrayListeCells(,) As Object = New Object(3, 1) {}
            ' Bounds 3 and 1 are inclusive in VB, giving 4 rows by 2 columns: column 0 holds the
            ' integer 1 and column 1 a cell address, in the order C3, A11, E4, B10 that Test later
            ' grades.
            VobjArrayListeCells(0, 0) = CType(1, Object)
            VobjArrayListeCells(0, 1) = "C3"
            VobjArrayListeCells(1, 0) = CType(1, Object)
            VobjArrayListeCells(1, 1) = "A11"
            VobjArrayListeCells(2, 0) = CType(1, Object)
            VobjArrayListeCells(2, 1) = "E4"
            VobjArrayListeCells(3, 0) = CType(1, Object)
            VobjArrayListeCells(3, 1) = "B10"
            ' IsValidCell receives the whole table at once and reports a single ready state for
            ' all four cells.
            VioReadyState = My.Component.PreTest.IsValidCell(Resources, VobjWorkBook, VobjArrayListeCells)
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            'Vérification que les commentaires soient présent et corrects
            VioReadyState = My.Component.PreTest.IsCommentOK(Resources, VobjWorkBook, 1, "D11")
            ' D11 is checked twice, first with 1 and then with 2 as the third argument; both must
            ' be Ok for PreTest to reach the base class.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

            VioReadyState = My.Component.PreTest.IsCommentOK(Resources, VobjWorkBook, 2, "D11")
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return VioReadyState
            End If

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            ' PreTest_Error is 2004831.
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            'on libere la mémoire
            VobjWorkBook = Nothing
        End Try

        ' All checks returned Ok; the base PreTest supplies the final state.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Test de l'unité assignée
    ''' </summary>
    Public Overrides Function [Test](ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim VobjWorkBook As ExcelInterop.Workbook = Nothing
        Dim VobjWorkSheet As ExcelInterop.Worksheet = Nothing
        ' result is replaced on entry, so whatever the caller passed in is discarded; each check
        ' that fails writes Score 0 and a message into this new object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The graded workbook is whatever Excel reports as active at this moment, read before
        ' tracing starts; PreTest's IsWorkBookActive check is what ties this to the working copy.
        VobjWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The With block only shortens the GetStringValue calls for the expected values; the
            ' response messages still go through an explicit cast.
            With CType(Resources, V1.ResourceManager)

                ' Sheets(1) is one-based in Excel, so this is the first sheet; if that sheet is
                ' not a Worksheet the cast fails and is wrapped as Test_Error, 2004832.
                VobjWorkSheet = CType(VobjWorkBook.Sheets(1), ExcelInterop.Worksheet)
                'Verifie que la cellule C3 de la première feuille contient le bon résultat
                If Not Me.CheckC3Content(result, VobjWorkSheet) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                    ' A failed check still returns Ok: the ready state only says the test ran,
                    ' while the grade lives in result, already set to 0 with the matching message
                    ' by the helper.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Verifie que la cellule A11 de la première feuille contient le bon résultat
                If Not Me.CheckCellContent(result, VobjWorkSheet, "A11", .GetStringValue("Var_ValueA11"), CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")) Then
                    ' Checks stop at the first failure, so the message shown belongs to the first
                    ' wrong cell in the order C3, A11, E4, B10.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Logged only after A11 matched, naming the resource key of the message that check
                ' would have produced.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                'Verifie que la cellule E4 de la première feuille contient le bon résultat
                If Not Me.CheckCellContent(result, VobjWorkSheet, "E4", .GetStringValue("Var_ValueE4"), CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")) Then
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                'Verifie que la cellule B10 de la première feuille contient le bon résultat
                If Not Me.CheckCellContent(result, VobjWorkSheet, "B10", .GetStringValue("Var_ValueB10"), CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")) Then
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
            End With

            ' Score 100 and the well-done message are set only when all four cell checks returned
            ' True.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            'on libère la mémoire
            VobjWorkBook = Nothing
            VobjWorkSheet = Nothing
        End Try

        ' Same Ok state as the failure paths; callers must read result.Score to tell a pass from a
        ' fail.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Grades cell C3: an empty cell or a value of the wrong type gives Html_Response_D, while a
    ''' date with the wrong day, month or display format gives Html_Response_A. The expected type
    ''' name comes from the Var_TypeC3 resource, and only day and month are compared, so the year is
    ''' not checked.
    ''' </summary>
    Private Function CheckC3Content(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As ExcelInterop.Worksheet) As Boolean
        'renvoie True si contenu est un date (03/03/2006) sinon False
        Dim VrgCells As ExcelInterop.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckC3Content")

        Try

            'Verification que la cellule C3 ne soit pas vide
            VrgCells = oSheet.Range("C3")
            ' Value is Nothing for an empty cell, which must be caught here before GetType is
            ' called on it below.
            If VrgCells.Value Is Nothing Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "Html_Response_D")
                Trace.TraceInformation("Retour : False")
                Return False

            End If

            'On vérifie que c'est bien une date
            If Not VrgCells.Value.GetType.Name = CType(Resources, V1.ResourceManager).GetStringValue("Var_TypeC3") Then
                ' A value whose runtime type name differs from Var_TypeC3 is scored the same way
                ' as an empty cell.
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, _
                    "CheckC3Content", "Html_Response_D")
                Trace.TraceInformation("Retour : False")
                Return False

            Else

                ' DirectCast is reached only when the type name matched Var_TypeC3; it succeeds
                ' only if Value holds a boxed DateTime, otherwise the InvalidCastException is
                ' wrapped as CheckC3Content_Error, 2004834.
                Dim dateToCheck As DateTime = DirectCast(VrgCells.Value, DateTime)

                'On vérifie si c'est le bon jour, le bon mois et le format de la cellule
                If Not (dateToCheck.Day = 3) Or Not (dateToCheck.Month = 3) Or Not Me.CheckNumberFormat(VrgCells.NumberFormat.ToString) Then
                    ' Or does not short-circuit, so CheckNumberFormat runs even when the day or
                    ' month is already wrong. Example: a value of 3 March in any year passes when
                    ' CheckNumberFormat accepts its format, while 4 March fails on the day even if
                    ' the format is accepted.
                    result.Score = 0
                    result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "Html_Response_A")
                    Trace.TraceInformation("Retour : False")
                    Return False

                End If

            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content", "True")
            Return True

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content")
            Throw
        Catch Ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la vérification du contenu de la cellule C3" & Me.GetType.ToString, Ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_CheckC3Content_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckC3Content")
            Throw wae
        Finally
            VrgCells = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Generic check for one cell: it sets Score 0 and sResponse as the message and returns False
    ''' when the cell is empty or its text differs from sValueCell.
    ''' </summary>
    Private Function CheckCellContent(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As ExcelInterop.Worksheet, ByVal sRefCell As String, ByVal sValueCell As String, ByVal sResponse As String) As Boolean
        Dim VrgCells As ExcelInterop.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckCellContent")

        Try

            'On verifie que la cellule contient le bon resultat
            VrgCells = oSheet.Range(sRefCell)

            ' An empty cell fails with the same message as a wrong value.
            If VrgCells.Value Is Nothing Then
                result.Score = 0
                result.Message = sResponse
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "sResponse : " & sResponse)
                Trace.TraceInformation("Retour : False")
                Return False
            End If

            ' Only the cell's text is lowercased and sValueCell is compared as given, so expected
            ' values from resources must already be lowercase. Example: cell text Total becomes
            ' total and matches an expected total but not Total. Numbers are compared through
            ' Value.ToString, so the expected string must match that rendering.
            If VrgCells.Value.ToString.ToLower <> sValueCell Then
                result.Score = 0
                result.Message = sResponse
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "sResponse : " & sResponse)
                Trace.TraceInformation("Retour : False")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent", "True")
            Return True

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent")
            Throw
        Catch Ex As Exception
            ' The message names the failing cell address; the error number is 2004835.
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la vérification du contenu de la cellule : " & _
                sRefCell & Me.GetType.ToString, Ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_CheckCellContent_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckCellContent")
            Throw wae
        Finally
            VrgCells = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Accepts a number format only when it is a day part and a month part joined by one separator,
    ''' in either order; characters beyond those make the length test below return False, and a
    ''' format with none of the three separators returns False at once. Failures are wrapped as
    ''' 2004836.
    ''' </summary>
    Private Function CheckNumberFormat(ByVal sCellNumberFormat As String) As Boolean
        'renvoie True si format jj/mm/aaaa
        'renvoie False sinon
        Dim bIsDayOk As Boolean
        Dim bIsMonthOk As Boolean
        Dim sSeparator As String
        Dim iLenCellNumberFormat As Integer
        Dim iSeparatorPosition As Integer
        Dim iDay As Integer
        Dim iMonth As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckNumberFormat")

        Try

            'On supprime les espaces et on passe le string en minuscule
            sCellNumberFormat = sCellNumberFormat.Replace(" ", "").ToLower

            'On recupere le separateur de la date
            If sCellNumberFormat.IndexOf("/") > 0 Then
                ' Separators are tried in the order /, - and . and the first kind found decides.
                ' IndexOf must be greater than 0, so a separator whose first occurrence is at
                ' position 0 is treated as absent and the next kind is tried.
                sSeparator = "/"
            Else
                If sCellNumberFormat.IndexOf("-") > 0 Then
                    sSeparator = "-"
                Else
                    If sCellNumberFormat.IndexOf(".") > 0 Then
                        sSeparator = "."
                    Else
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat", "False")
                        Return False
                    End If
                End If
            End If

            ' The function's return variable is set to False so that leaving the Try without
            ' reaching Return True yields False.
            CheckNumberFormat = False
            iLenCellNumberFormat = sCellNumberFormat.Length
            iSeparatorPosition = sCellNumberFormat.IndexOf(sSeparator)

            'On verifie que la longueur du parametre pour le jour et pour le mois
            Dim sTempValue As String = sCellNumberFormat.Replace(CType(Resources, V1.ResourceManager).GetStringValue("Var_DayParameter"), "")
            ' Removing both day tokens and measuring how much shorter the string became gives
            ' iDay, the number of characters in the day part. Example: if the tokens account for 2
            ' of 5 characters, 3 characters remain and iDay is 2.
            sTempValue = sTempValue.Replace(CType(Resources, V1.ResourceManager).GetStringValue("Var1_DayParameter"), "")
            iDay = iLenCellNumberFormat - sTempValue.Length

            ' A format with no day characters cannot be accepted.
            If iDay = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat", "False")
                Return False
            End If

            sTempValue = sCellNumberFormat.Replace(CType(Resources, V1.ResourceManager).GetStringValue("Var_MonthParameter"), "")
            sTempValue = sTempValue.Replace(CType(Resources, V1.ResourceManager).GetStringValue("Var1_MonthParameter"), "")
            ' iMonth is measured the same way from the original string, not from the day-stripped
            ' one, so the two counts are independent of each other.
            iMonth = iLenCellNumberFormat - sTempValue.Length

            If iMonth = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat", "False")
                Return False
            End If

            ' With one separator, a valid format is exactly day part, separator and month part.
            ' Example: iDay 2 and iMonth 2 allow at most 5 characters, so a 10-character format
            ' gives 5 < 10 and returns False; shorter strings pass here and are handled by the
            ' prefix comparisons below.
            If ((iDay + iMonth + 1) < iLenCellNumberFormat) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat", "False")
                Return False
            End If

            'On verifie que le premier format soit celui du jour
            If Microsoft.VisualBasic.Left(sCellNumberFormat, iDay) = StrDup(iDay, CType(Resources, V1.ResourceManager).GetStringValue("Var_DayParameter")) Then
                ' Reached when the first iDay characters all equal the first character of
                ' Var_DayParameter, since StrDup repeats only the first character of its string.
                bIsDayOk = True

                'On verifie que le second format soit celui du mois
                If Microsoft.VisualBasic.Mid(sCellNumberFormat, iDay + 2, iMonth) = StrDup(iMonth, CType(Resources, V1.ResourceManager).GetStringValue("Var_MonthParameter")) Then
                    ' Mid is one-based and position iDay + 1 is the separator, so the month part
                    ' starts at iDay + 2. Example: iDay 2 means the iMonth characters are read
                    ' from position 4 onwards.
                    bIsMonthOk = True
                End If

            ElseIf Microsoft.VisualBasic.Left(sCellNumberFormat, iMonth) = StrDup(iMonth, CType(Resources, V1.ResourceManager).GetStringValue("Var_MonthParameter")) Then

                'On verifie que le premier format soit celui du mois
                bIsMonthOk = True

                'On verifie que le second format soit celui du jour
                If Microsoft.VisualBasic.Mid(sCellNumberFormat, iMonth + 2, iDay) = StrDup(iDay, CType(Resources, V1.ResourceManager).GetStringValue("Var_DayParameter")) Then
                    ' Mirror case for month-first formats; the day part starts after the month
                    ' part and the separator, at position iMonth + 2.
                    bIsDayOk = True
                End If
            End If

            ' Both flags start False, so any path where a prefix comparison failed reaches the end
            ' of the Try and returns the False set earlier.
            If bIsDayOk And bIsMonthOk Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat", "True")
                Return True
            End If

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat")
            Throw
        Catch Ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la vérification du type du format de la cellule C3" & Me.GetType.ToString, Ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_CheckNumberFormat_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckNumberFormat")
            Throw wae
        End Try

    End Function
#End Region

#Region " TestComplete "
    ''' <summary>
    ''' Finalisation du test de l'unité assignée
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Dim VioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' CommonTasks decides the path: Ok continues to the edit-mode check, the closing steps
            ' and the restore below, while any other state is returned without them.
            VioReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any state other than ServerOk ends TestComplete here. Only ServerError also
            ' closes the files in the Jalralor folders first.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'le testcomplete a pu avoir été appelé par Activation ou par Deactivation

                If VioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'c'est une deactivation

                    'on ferme tous les fichiers des dossiers Jalralor
                    Dim VioCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' When CommonTasks reported None, the files in the working and template
                    ' folders are closed first; if that close is not Ok, its state is returned
                    ' instead of the None state.
                    If VioCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return VioCloseState
                    End If

                End If

                'c'est une activation, on ne launche pas le reste du code
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok state other than None returns here unchanged, as does None after a
                ' successful close; the user parameters saved in PreInit are not restored on this
                ' path.
                Return VioReadyState
            End If

            'test si on est en Mode édition
            VioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' When this check is not Ok, nothing has been closed yet, so the working workbook
            ' stays open.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'pas en mode édition => erreur personnalisée dans la page html
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return VioReadyState
            End If

            'on ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'on ferme tous les autres fichiers
            VioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Other files are closed after the working file; a non-Ok state stops before the user
            ' parameters are restored.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return VioReadyState
            End If

            'On restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'on ferme tous les fichiers des dossiers Jalralor
            VioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The settings captured by PreInit are restored before this final close of the
            ' folders; the close result decides whether the base TestComplete runs.
            If VioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return VioReadyState
            End If

        Catch BwaEx As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            ' TestComplete_Error is 2004833.
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x4105_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        ' Only a run where each checked step returned Ok reaches the base TestComplete.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


End Class
