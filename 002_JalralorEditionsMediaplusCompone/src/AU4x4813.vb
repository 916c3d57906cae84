Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Unite affectee AU4x4813
''' </summary>
Friend Class AU4x4813
    Inherits Base.V1.AssignedUnit.Manager

#Region "enuExceptionNumber"

    ''' <summary>
    ''' Each phase and helper sets its own number on the wrapping exception in its catch block,
    ''' so a logged number shows where the failure started. Keep the numbers unique.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4813_PreInit_Error = 2005706
        AU4x4813_Init_Error = 2005707
        AU4x4813_InitComplete_Error = 2005708
        AU4x4813_PreTest_Error = 2005709
        AU4x4813_Test_Error = 2005710
        AU4x4813_TestComplete_Error = 2005711
        AU4x4813_CellLocked_Error = 2005712
        AU4x4813_OthersCellsUnlocked_Error = 2005713
    End Enum

#End Region

#Region "Attributes"

    'Parms from this AU to the other AU's of a same Point of Control
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "AssignedUnit Member"

#Region "Guid"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Paths"

    ''' <summary>
    ''' CType throws InvalidCastException if the stored object is not a Component.Paths, and
    ''' every phase that reads Paths would then fail.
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

#End Region

#Region "Public Members"

#Region "Methods"

    ''' <summary>
    ''' PreInit :
    ''' Phase permettant de s'assurer de la validite du contexte vis a vis
    ''' des autres unites affectees du point de controle ou de l'element d'apprentissage en cours.
    ''' </summary>
    ''' <returns>Un objet statut indiquant le resultat des traitements 
    ''' ARS_IllegalState : Unite affectee non valide pour le contexte en cours
    ''' ARS_Valid : Unite affectee valide pour le contexte en cours
    ''' </returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid application stops the phase here with that status. The common tasks,
            ' the parameter save and the base PreInit are skipped.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return (oReadyState)
            End If

            'Actions communes aux xx unites affectees
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegarde dans le fichier userParams.xml les parametres utilisateurs confidentiels : le cas echeant
            Me.pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)


        Catch eR As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged, so their own error
            ' number is kept. Only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' The wrapper keeps the original as its inner exception and is tagged with this
            ' phase's number.
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_PreInit_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eR
        Finally
            ' This runs on the early return and on both throws, as well as on the normal path.
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType.ToString & ".PreInit")
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when the application was valid and nothing threw.
        Return (MyBase.PreInit())

    End Function

    ''' <summary>
    ''' Init
    ''' Phase permettant de preparer :
    ''' - L'environnement
    ''' - L'application et/ou les fichiers
    ''' necessaires au bon deroulement de la phase de test.
    ''' </summary>
    ''' <returns>Un statut de la phase d'initialisation</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            oFolderInfos = New Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' The destination name must match the one PreTest uses to build its path, or the
            ' workbook will not be found there.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Open. The learner works on the copy in the
            ' destination folder, and the source file stays unchanged.
            Base.Component.FileSystem.FileCopy(oFolderInfos)
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkBook.Activate()

            ' This setting applies to the whole application, so it also affects any other
            ' workbook open in the same Excel instance.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            'Agrandi la fenetre Excel
            If Not oWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Actions communes aux xx unites affectees
            My.Component.Init.FinalTasks(Me.Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_Init_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eR
        Finally
            ' Only the local references are cleared. The workbook stays open in Excel for the
            ' learner.
            oWorkBook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return (MyBase.Init())

    End Function

    ''' <summary>
    ''' InitComplete : Phase intermediaire entre Init et PreTest.
    ''' Phase permettant de s'assurer que l'initialisation
    ''' s'est correctement deroulee, media par media participant
    ''' au point de controle.
    ''' </summary>
    ''' <returns>Un statut de la phase d'initialisation complete</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The save applies to whichever workbook is active, expected to be the one Init
        ' opened. When no workbook is open, the save is skipped instead of failing.
        Try
            'Sauvegarde du fichier
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then _
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_InitComplete_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eR
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return (MyBase.InitComplete())

    End Function

    ''' <summary>
    ''' PreTest :
    ''' Prepare les donnees necessaires a la phase de test
    ''' afin d'eviter les redondances d'acces au disque.
    ''' Effectue egalement des tests de conformite des
    ''' documents avant l'analyse fine.
    ''' </summary>
    ''' <returns>Statut de la phase de pretest</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim oReadyState As Base.AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Each check returns its status on the first failure, so later checks assume the
        ' earlier ones passed. Keep this order.
        Try
            'Actions communes aux xx unites affectees
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Active la fenetre Excel
            My.Component.ApplicationManager.Activate()

            'Processus de PreTest

            'Verifie que l'application n'est pas en mode edition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Recupere l'etat du document
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Later checks receive oWorkBook, so GetWorkBook must stay ahead of them. Its path
            ' is built from the same folder and resource name that Init used.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Vérifie si feuille hide
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Verifie si doc actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Vérifie le nombre de feuilles
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Vérifie le nom des feuilles
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            ' The sheet names are checked before the comment checks, which look at fixed
            ' cells.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

            'Vérifie la présence de commentaire
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "L13")
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If
            ' The addresses L13 and J16 are tied to the layout of the exercise file and must
            ' change along with it.
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "J16")
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return (oReadyState)
            End If

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_PreTest_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eR
        Finally
            oWorkBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest runs only when every check above returned ARS_Valid.
        Return (MyBase.PreTest())

    End Function

    ''' <summary>
    ''' Test 
    ''' Phase d'analyse fine des donnees en vue
    ''' d'attribuer une note et d'elaborer le rapport
    ''' d'erreurs.
    ''' </summary>
    ''' <param name="result">Note obtenue et rapport d'erreurs associe</param>
    ''' <returns>ARS_Valid si la phase de test s'est bien passee</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        Dim oWorkSheet As ExcelInterop.Worksheet = Nothing
        Dim oRange As ExcelInterop.Range = Nothing

        ' A new result is created first, so the caller's object is replaced even if the test
        ' then throws.
        result = New Interfaces.AssignedUnit.Result
        ' The active workbook is read instead of reopening the file, which relies on PreTest
        ' having checked that it is active. If none is active, the failure inside the Try is
        ' wrapped with the Test error number.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Worksheets is 1-based, so 2 means the second sheet in tab order.
            oWorkSheet = oWorkBook.Worksheets(2)
            ' C4:G13 is the area the learner must leave unlocked.
            oRange = oWorkSheet.Range("C4:G13")
            ' This check runs first, so a learner who got both parts wrong sees message A and
            ' not message B.
            If CellLocked(oRange) Then
                ' A wrong answer still returns ARS_Valid. The phase itself succeeded, and the
                ' score carries the outcome.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return (New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' The border around C4:G13, including its corners, must be entirely locked.
            If OthersCellsUnlocked(oWorkSheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return (New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Full marks are given only when the area is fully unlocked and the whole border
            ' is locked.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_Test_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eR
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The base Test is not called.
        Return (New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok))

    End Function

    ''' <summary>
    ''' TestComplete
    ''' Phase ou sont effectues les operations necessaires permettant
    ''' de clore et/ou clean l'environnement et/ou l'application en vue 
    ''' de preparer le prochain point de controle ou element d'apprentissage
    ''' </summary>
    ''' <returns>ARS_Valid si la phase de fin de test s'est bien passee</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState

            'Actions communes aux xx unites affectees
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On ARS_CheckRawScore, all files in the exercise and template folders are closed
            ' first. If that succeeds, oReadyState still holds ARS_CheckRawScore, so the next
            ' check returns it and the closing steps below are skipped.
            If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                Dim oReadyStateTemp As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                If oReadyStateTemp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return (oReadyStateTemp)
                End If
            End If

            ' Any other non-valid status from the common tasks also stops the phase here.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oReadyState)
            End If

            'Verifie que l'application n'est pas en mode edition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Files are closed only after this check passes. A pending cell edit ends the
            ' phase with its status.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oReadyState)
            End If

            'Ferme le document de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Ferme tous les  autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The status of CloseWorkingFile is not checked. Only the result of closing the
            ' other files decides the return.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return (oReadyState)
            End If
            ' Both paths return the same status, and the base TestComplete is never called.
            Return (oReadyState)

        Catch eR As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim eR As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            eR.ErrorNumber = enuExceptionNumber.AU4x4813_TestComplete_Error
            Trace.TraceError("Error : " & eR.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eR
        End Try

    End Function

#End Region

#End Region

End Class
