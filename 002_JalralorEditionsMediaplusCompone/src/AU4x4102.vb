' Drives one Excel exercise through the host's six lifecycle phases, from checking and preparing
' the application to scoring the learner and tidying up. PreInit saves the user's settings into a
' field, Init copies the exercise files and opens a blank workbook whose name it keeps,
' InitComplete shows the clipboard command bar and saves, and Test scores by whether that bar is
' still visible. TestComplete closes the kept workbook and the other files and gives back the
' saved settings, so it relies on PreInit and Init having run first. Each phase wraps foreign
' exceptions in a WindowsApplicationException numbered for that phase and rethrows the library's
' own unchanged.
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports OExcel = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools


''' <summary>
''' The learner must end with the clipboard command bar hidden: InitComplete makes it visible and
''' Test checks whether it still is.
''' </summary>
Friend Class AU4x4102
    Inherits V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    '''  Recense toutes les exceptions possibles de cette classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' There is one error number per lifecycle phase, set on the wrapping exception so that a
        ''' logged failure points to the phase where it occurred; the values run consecutively from
        ''' PreInit to TestComplete.
        ''' </summary>
        AU4x4102_PreInit_Error = 2004809
        AU4x4102_Init_Error = 2004810
        AU4x4102_InitComplete_Error = 2004811
        AU4x4102_PreTest_Error = 2004812
        AU4x4102_Test_Error = 2004813
        AU4x4102_TestComplete_Error = 2004814
    End Enum
#End Region

#Region " Membres privés de la classe "
    '--- Objet qui conserve les paramètres utilisateurs avant exercice
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Holds the name Excel gave the blank workbook added in Init; TestComplete passes it to
    ''' CloseFileName so that this workbook is closed before the remaining ones. It keeps its
    ''' initial value until Init reaches the Workbooks.Add step.
    ''' </summary>
    Private sInitFileName As String = ""
#End Region

    Public Sub New()
        MyBase.New()
    End Sub


#Region "Overridable"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view over the base class's pioPaths field; because the getter casts with
    ''' CType, pioPaths must hold a Component.Paths or reading this property throws an
    ''' InvalidCastException.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " PreInit "
    ''' <summary>
    ''' Stops early with the validity check's state when the application is not usable, so neither
    ''' the common tasks nor the settings backup run; otherwise the returned state comes from the
    ''' base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path, including early returns and both catch blocks, closes the trace opened
        ' here with a matching FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ioReadyState As Base.AssignedUnit.ReadyState

            '--- Appel à la méthode statique commune PreIn 
            ioReadyState = My.Component.PreInit.IsValidApplication(Resources)
            '--- Si erreur ou arrêt
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ioReadyState
            End If

            '--- Méthode commune aux unités d'affectation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            '--- Sauvegarde les paramétres dans la base de registres
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch xLibExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Library exceptions already carry their own number, so they are rethrown with Throw,
            ' keeping their stack trace; only other exceptions are wrapped below with this phase's
            ' number.
            Throw
        Catch xExc As Exception
            Dim xLibExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, xExc)
            xLibExc.ErrorNumber = enuExceptionNumber.AU4x4102_PreInit_Error
            Trace.TraceError("Error : " & xLibExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw xLibExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' The files are copied before the blank workbook is added, and FinalTasks runs last with the
    ''' exercise folder inside the personal folder. Path.Combine returns the second part alone when
    ''' it is rooted, so an absolute exercise folder replaces the personal folder; GetFullPath then
    ''' resolves segments such as "..".
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oFolders As Base.Component.FolderInfos = Nothing
        Dim oFiles As Base.Component.FileInfos = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            '--- Creation de l'objet FolderInfos
            oFolders = New Base.Component.FolderInfos
            '--- Dossier source des fichiers a copier 
            oFolders.SourceFolder = Me.Paths.SourceFilePath
            '--- Dossier destination
            oFolders.DestinationFolder = Paths(Resources)

            '--- Copie les fichiers de paths.sourcestart vers paths.destinationfolder
            Base.Component.FileSystem.FileCopy(oFolders)

            '--- Ajout d'un classeur vierge
            oWorkBook = CType(My.Component.ApplicationManager.Application, OExcel.Application).Workbooks.Add
            ' The name is read right after Workbooks.Add, before any save, so it is the name
            ' TestComplete later asks to close.
            sInitFileName = oWorkBook.Name
            ' Activating makes this the workbook that InitComplete saves through ActiveWorkbook
            ' and whose window is maximised below.
            oWorkBook.Activate()

            '--- Masque les indicateurs de commentaires des cellules
            CType(My.Component.ApplicationManager.Application, OExcel.Application).DisplayCommentIndicator = OExcel.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkBook Is Nothing Then
                CType(My.Component.ApplicationManager.Application, OExcel.Application).ActiveWindow.WindowState = OExcel.XlWindowState.xlMaximized
            End If

            '--- Lance les Méthodes propres à cette Unité d'affectation 

            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch xLibExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch xExc As Exception
            Dim xLibExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, xExc)
            xLibExc.ErrorNumber = enuExceptionNumber.AU4x4102_Init_Error
            Trace.TraceError("Error : " & xLibExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw xLibExc
        Finally
            ' The Finally block drops this method's references to the COM workbook and helper
            ' objects whether or not an exception occurred.
            oWorkBook = Nothing
            oFiles = Nothing
            oFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' The Workbooks.Count guard means that with no open workbook neither the command bar nor
    ''' ActiveWorkbook is touched; with at least one, the bar shown here is the state the learner
    ''' must change before Test.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            If CType(My.Component.ApplicationManager.Application, OExcel.Application).Workbooks.Count > 0 Then

                '--- Affiche la zone de message presse papier
                CType(My.Component.ApplicationManager.Application, OExcel.Application).CommandBars.Item(Resources.GetStringValue("Var_Clipboard_Name")).Visible = True
                ' Saves whichever workbook is active, which after Init is normally the blank one
                ' it activated.
                CType(CType(My.Component.ApplicationManager.Application, OExcel.Application).ActiveWorkbook, OExcel.Workbook).Save()
            End If

        Catch xLibExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch xExc As Exception
            Dim xLibExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, xExc)
            xLibExc.ErrorNumber = enuExceptionNumber.AU4x4102_InitComplete_Error
            Trace.TraceError("Error : " & xLibExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw xLibExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs three checks in order (application started, not in edit mode, workbook not hidden) and
    ''' returns the first non-Ok state without calling the base PreTest; the application is
    ''' activated between the first and second checks.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oWorkBook As OExcel.Workbook = Nothing
        Dim ioReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            '--- Teste si application Excel n'a jamais été lancée
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            My.Component.ApplicationManager.Activate()

            '--- Teste si application charger en mode édition
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            '--- Teste si la feuille courante n'est pas masquée
            ioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, "")

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

        Catch xLibExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch xExc As Exception
            Dim xLibExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, xExc)
            xLibExc.ErrorNumber = enuExceptionNumber.AU4x4102_PreTest_Error
            Trace.TraceError("Error : " & xLibExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw xLibExc
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function


#End Region

#Region " Test "
    ''' <summary>
    ''' result is always replaced by a new Result before any check, so the caller never sees values
    ''' from an earlier run. The score is either 0, with the Html_Response_A message when the bar
    ''' named by Var_Clipboard_Name is still visible, or 100 with the well-done message. Both
    ''' outcomes report Ok, and the base Test is not called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As OExcel.Workbook = Nothing

        result = New Interfaces.AssignedUnit.Result

        oWorkBook = CType(My.Component.ApplicationManager.Application, OExcel.Application).ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The answer is judged solely from this command bar's Visible flag, read from the
            ' running Excel instance at test time.
            If CType(My.Component.ApplicationManager.Application, OExcel.Application).CommandBars.Item(Resources.GetStringValue("Var_Clipboard_Name")).Visible Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' The trace ends with the response key instead of "Ok", then the method returns
                ' before the final trace.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch xLibExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch xExc As Exception
            Dim xLibExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, xExc)
            xLibExc.ErrorNumber = enuExceptionNumber.AU4x4102_Test_Error
            Trace.TraceError("Error : " & xLibExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw xLibExc
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Runs the cleanup in a fixed order: common checks, edit-mode check, closing the workbook from
    ''' Init, closing the other workbooks, restoring the settings saved in PreInit, then closing all
    ''' files in the exercise folders. Any failing step stops the sequence and returns its state.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ioReadyState As Base.AssignedUnit.ReadyState

            '--- Méthodes communes aux unités d'affectation
            ioReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers closing the exercise folders' files; a failure there
                ' takes precedence, otherwise the original None state is returned.
                If ioReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim ioReadyState2 As AssignedUnit.ReadyState
                    ioReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If ioReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ioReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            '--- Teste si un champs n'est pas en cours de modification
            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Returning here happens before anything is closed, so the workbooks stay open and the
            ' saved settings are not yet restored.
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            '--- Ferme le classeur de base créé sur demande d'exercice
            My.Component.TestComplete.CloseFileName(sInitFileName)

            '--- Ferme les autre classeurs ouverts
            ioReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

            '--- Restaure les paramètres utilisateurs sauvegardés lors de la pré-initialisation
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            '--- Ferme tous les fichiers se trouvant dans le dossier de l'utilisateur
            ioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ioReadyState
            End If

        Catch xLibExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch xExc As Exception
            Dim xLibExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, xExc)
            xLibExc.ErrorNumber = enuExceptionNumber.AU4x4102_TestComplete_Error
            Trace.TraceError("Error : " & xLibExc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw xLibExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' This is reached only when every step returned Ok, and the base TestComplete supplies the
        ' final state.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region  ' Overridable

End Class
