' Runs one Excel exercise through the Manager lifecycle. It copies a file from the source folder
' into the exercise folder and opens it in Excel. Before grading it checks the workbook's state,
' then grades the IF formulas in F33:F77 of the second sheet, then closes files and restores the
' user's Excel settings. PreInit saves those settings into pioUserParameters and TestComplete
' hands them back, so both calls are expected on the same instance and in that order. Every
' lifecycle method except Test returns the first non-Ok ReadyState from its checks and otherwise
' defers to the base method. Grading runs Test → CheckRangeContent → countCriteria and records its
' verdict in the Result, not in the returned state.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Each override keeps the same shape. It opens a trace, runs its steps, and rethrows a
''' WindowsApplicationException unchanged. Any other exception is wrapped in a new
''' WindowsApplicationException carrying this class's number for that method from
''' enuExceptionNumber.
''' </summary>
Friend Class AU4x4704
    Inherits AssignedUnit.Manager

    ''' <summary>
    ''' Filled by PreInit from SaveParamUser and passed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit never reached the save, and TestComplete would then pass Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base class's Paths member, so code that holds this object as the base type
    ''' reaches the base member, not this one. Both accessors go straight to pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Vérifications initiales de la classe
    ''' </summary>
    ''' <returns>ReadyEnuState</returns>
    ''' <remarks>
    ''' Vérifications
    ''' - Application compatible
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' DebutTrace opens a trace entry that each exit path of this method closes with FinTrace
        ' under the same name.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The application check comes first. A non-Ok state is returned as is, so the common
            ' tasks do not run and pioUserParameters is not filled.
            Dim ready As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            'taches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'sauvegarde paramètre utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own number. It is
            ' rethrown with a bare Throw, which keeps its stack trace, and only the trace entry is
            ' closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure becomes the inner exception of a new exception numbered
            ' AU4x4704_PreInit_Error (2005545). It is logged through Trace.TraceError before being
            ' thrown.
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_PreInit_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded. The caller then gets the base class's state, not
        ' the Ok from IsValidApplication.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Initialisation de l'exercice
    '''  - Ouvre le fichier dans Excel
    '''  - Affiche la barre de saisie
    ''' </summary>
    ''' <returns>ReadyEnuState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            ' A single copy job: from the exercise source path to the folder given by
            ' Paths(Resources), with one pair mapping File_SourceName_1 to File_DestinationName_1.
            Dim oFolderInfos As New Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            Dim oFileInfos As New Base.Component.FileInfos(DirectCast(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy runs before Workbooks.Open, so the file opened next is the one this job
            ' targeted.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The path is the destination folder combined with File_DestinationName_1, made
            ' absolute by GetFullPath. PreTest builds a path from the same file name to find the
            ' workbook again.
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=IO.Path.GetFullPath(IO.Path.Combine(oFolderInfos.DestinationFolder, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' Activating it makes its window the ActiveWindow that is maximized a few lines below.
            oWorkBook.Activate()

            '' Masquer les commentaires 
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            ' DisplayCommentIndicator, set just above, is an Excel Application setting. It
            ' therefore applies to every open workbook, not only this one.
            If Not oWorkBook Is Nothing Then
                ''Maxer la fenetre du workbook
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks gets the source path and the absolute exercise folder, which is
            ' PersonalFolder combined with JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_Init_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsApplicationException
        Finally
            ' Clearing the variable only drops this reference to the COM workbook. The workbook
            ' stays open in Excel for the user to work in.
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Opérations pour la validation
    ''' </summary>
    ''' <returns>valeur énuméré</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' ActiveWorkbook has nothing to return when Excel holds no workbook, so the Count test
            ' keeps Save from running on Nothing. Otherwise whichever workbook is active at this
            ' moment is saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsApplicationException
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Opérations précédant une tentative de validation (test) de l'exercice :
    '''  - Contrôle l'environnement.
    '''  - Ouvre (ou crée) les fichiers de validation (test) correspondants et actif la fenêtre
    '''  - Ferme la barre de saisie
    '''  - Prépare MaJ registry
    ''' </summary>
    ''' <returns>ReadyEnuState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order and the first non-Ok state is returned at once.
            ' Later checks can therefore assume the earlier ones passed; for instance, the sheet
            ' and comment checks come after GetWorkBook.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings Excel forward before the edit-mode and workbook checks run against it.
            My.Component.ApplicationManager.Activate()

            'Vérifier que la barre de saisies en ligne est ouverte
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifier que l'on a acces au workbook et qu'il est max
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, IO.Path.GetFullPath(IO.Path.Combine(Paths.Item(Resources), DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérifier que le Workbook n'a pas été masqué
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérifier que le workbook est Actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérifier que le Workbook dispose du bon nombre de feuilles
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérifier que les feuilles disposent du bon nom
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérifier que le commentaire de la cellule D8 est correcte.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "D8")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
            'Vérifier que le commentaire de la cellule K84 est correcte.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "K84")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier que le commentaire de la cellule G21 est correcte.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 3, "G21")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_PreTest_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsApplicationException
        Finally
            ' Only this local reference is cleared; the workbook stays open for Test, which reads
            ' the active workbook.
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed, so the base class decides the final state.
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Test de l'exercice :
    '''  - Vérification du contenu des cellules concernées
    '''  - Vérification du positionnement du curseur
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>ReadyEnuState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing

        ''recuperer les resultats à chaque fois que l'on effectue un test
        result = New Interfaces.AssignedUnit.Result
        ' The Result was replaced just above, so a score or message from an earlier Test call is
        ' not kept. These lookups sit before the Try, so their exceptions reach the caller as
        ' raised, without the Test wrapping.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Excel's Sheets collection is 1-based, so index 2 is the second sheet in tab order. A
        ' workbook with a single sheet makes this lookup throw.
        oWorkSheet = oWorkBook.Sheets(2)
        oWorkSheet.Activate()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' F33:F77 is 45 cells, one for each row from 33 to 77. CheckRangeContent grades them
            ' from the top and stops at the first failure.
            oRange = oWorkSheet.Range("F33:F77")

            ' False means CheckRangeContent already set Score to 0 and a failure message. The
            ' state is still Ok, because it reports that the test ran; the verdict lives in
            ' result.
            If Not CheckRangeContent(result, oRange) Then
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks are given only when all 45 cells passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_Test_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsApplicationException
        Finally
            oWorkBook = Nothing
            oWorkSheet = Nothing
            oRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on the success path, after Score 100 and the well-done message were set.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Opérations à la suite d'une tentative de validation (test) de l'exercice par l'utilisateur :
    '''   - Ferme tous les fichiers ouverts par l'exercice
    '''   - Restaure les paramètres Excel
    ''' Propre à l'exercice :
    ''' </summary>
    ''' <returns>ReadyEnuState</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' When CommonTasks reports None, the exercise and template folders are closed before
            ' returning. A failure in that closing takes precedence; otherwise the original state,
            ' None included, is returned. Any other non-Ok state returns without closing anything.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' The same edit-mode check PreTest uses. A non-Ok state here stops before any file is
            ' closed or any setting is restored.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' The order is: working file, then other files, then user settings restored, then
            ' CloseAllFilesInJalralorFolders on the exercise and template folders.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The state from CloseWorkingFile above is not read, but this one is. A non-Ok state
            ' returns before the user's settings are restored and before the folders are swept.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'restaurer paramètre utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'fermer tous les fichiers de l'exercice
            'on commence par [Application.DataTest]
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This final sweep runs after settings were restored, so a non-Ok state here is
            ' returned with the settings already back in place.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Every closing step succeeded, so the base class gives the final state.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "private methods"
    'FUNCTION: Vérifie les valeurs de la range
    ''' <summary>
    ''' Vérifie les valeurs et les formules de la range
    ''' </summary>
    ''' <param name="result"></param>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckRangeContent(ByRef result As Interfaces.AssignedUnit.Result, ByVal oRange As Microsoft.Office.Interop.Excel.Range) As Boolean
        ' Grades each cell of oRange in order and returns False at the first failing cell, after
        ' setting Score 0 and a resource message; True means every cell passed. A mistake in row
        ' 33, the first graded row, gets a message specific to it (B, C, D or E). The same mistake
        ' in a later row gets Html_Response_I. The town, criterion and result checks (F, G, H)
        ' give the same message in any row.
        Dim oCell As Microsoft.Office.Interop.Excel.Range = Nothing

        ' These hold the town names in lower case. They start from the two resource values and are
        ' swapped only when a part names a town, so they keep their last values across parts and
        ' cells within the same call.
        Dim sVille1 As String = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower
        Dim sVille2 As String = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower
        ' String.Split takes its separators as an array, hence the one-element arrays. Split
        ' matches them ordinally and case-sensitively.
        Dim sSeparatorIf() As String = New String() {DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_CharIf")}
        Dim sSeparatorOR() As String = New String() {DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_CharOr")}
        Dim sSeparatorAND() As String = New String() {DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_CharAnd")}
        Dim sSeparator() As String = New String() {DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_CharSeparator")}

        ' Parts of a formula around the IF separator: index 0 is the text before the first IF, and
        ' index k is the text after the k-th IF.
        Dim sCriteria() As String
        Dim sFormats() As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "CheckRangeContent")
        Try
            For Each oCell In oRange
                ' A constant or empty cell fails here. HasFormula comes back from COM as an
                ' Object, hence Convert.ToBoolean.
                If Not Convert.ToBoolean(oCell.HasFormula) Then
                    If oCell.Row = 33 Then
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_B")
                        Return False
                    Else
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                        Return False
                    End If
                End If

                If countCriteria(oCell.Formula.ToString, sSeparatorIf) = 0 Then
                    If oCell.Row = 33 Then
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_C")
                        Return False
                    Else
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                        Return False
                    End If
                End If

                ' More than two IFs fails with E or I. Past this point a formula therefore has
                ' exactly one or two.
                If countCriteria(oCell.Formula.ToString, sSeparatorIf) > 2 Then
                    If oCell.Row = 33 Then
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_E")
                        Return False
                    Else
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                        Return False
                    End If
                End If

                ' Example: a formula with two IF separators splits into three parts, so
                ' GetUpperBound(0) is 2 and the loop visits parts 1 and 2. With one IF the bound
                ' is 1 and only part 1 is visited.
                sCriteria = oCell.Formula.ToString.Split(sSeparatorIf, StringSplitOptions.None)

                For i As Integer = sCriteria.GetLowerBound(0) + 1 To sCriteria.GetUpperBound(0) 'la condition commence a l'indice 1

                    ' Nested form with two IFs: no part after an IF may contain OR or AND. An OR
                    ' fails with E and an AND fails with D, the OR being tested first.
                    If sCriteria.GetUpperBound(0) = 2 Then
                        'if présent 2 fois OR
                        If countCriteria(sCriteria(i), sSeparatorOR) >= 1 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_E")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                        'if présent 2 fois and
                        If countCriteria(sCriteria(i), sSeparatorAND) >= 1 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_D")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                    End If

                    ' Single-IF form: the part after the IF must use OR and must not use AND. AND
                    ' is tested first, so a part with AND and no OR gets D, not E.
                    If sCriteria.GetUpperBound(0) = 1 Then
                        'if présent 1 fois and
                        If countCriteria(sCriteria(i), sSeparatorAND) >= 1 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_D")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                        'if présent 1 fois OR
                        If countCriteria(sCriteria(i), sSeparatorOR) = 0 Then
                            If oCell.Row = 33 Then
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_E")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_E")
                                Return False
                            Else
                                result.Score = 0
                                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_I")
                                TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_I")
                                Return False
                            End If
                        End If

                    End If

                Next

                ' Single-IF form. The earlier check guarantees that sCriteria(1) holds an OR, so
                ' element 1 of its Split on OR exists. That element, the text after the first OR,
                ' is stripped of spaces, parentheses, plus and dollar signs, then split on the
                ' argument separator. Removing the dollar signs lets $C$40 match C40.
                If countCriteria(oCell.Formula.ToString, sSeparatorIf) = 1 Then
                    'Nombre
                    'on verifie ici seulement si il y a 2 valeurs Ville1 et Ville2
                    'plus loin : on verifie si c'est la valeur attendue de la variable
                    sFormats = sCriteria(1).Split(sSeparatorOR, StringSplitOptions.None)(1).Replace(" ", "").Replace("(", "").Replace(")", "").Replace("+", "").Replace("$", "").Split(sSeparator, StringSplitOptions.None)

                    ' Elements 0 and 1 must be the two town conditions, element 2 the quoted
                    ' criterion, and an optional element 3 the result. Fewer than two elements
                    ' makes sFormats(1) throw, and fewer than three makes sFormats(2) throw. The
                    ' outer catch turns either into an exception instead of a score.
                    For i As Integer = 0 To 1
                        If sFormats(i).ToLower.Contains(DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower) Then
                            sVille1 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower
                            sVille2 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower
                        End If
                        If sFormats(i).ToLower.Contains(DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower) Then
                            sVille2 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower
                            sVille1 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower
                        End If

                        ' For a cell in row 40, each of the first two parts must read c40=
                        ' followed by a quoted town name, compared in lower case. Either town
                        ' is accepted in either part, so the swap above does not change what
                        ' passes, but the second part may not repeat the first.
                        If (sFormats(i).ToLower <> ("C" & oCell.Row.ToString & "=" & """" & sVille1 & """").ToLower And sFormats(i).ToLower <> ("C" & oCell.Row.ToString & "=" & """" & sVille2 & """").ToLower) OrElse (i = 1 AndAlso sFormats(1).ToLower = sFormats(0).ToLower) Then
                            result.Score = 0
                            result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                            TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_F")
                            Return False
                        End If

                    Next

                    ' After stripping, the third element must equal the criterion in lower case,
                    ' with its spaces removed, inside double quotes. Spacing inside the quotes
                    ' therefore does not matter for this test.
                    If sFormats(2).ToLower <> (""""c & DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Criteria").ToLower.Replace(" ", "") & """").ToLower Then
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_G")
                        Return False
                    End If

                    ' This test looks at the whole formula with its spacing intact. The criterion
                    ' must also appear there as the resource spells it, apart from case.
                    If oCell.Formula.ToString.ToLower.Contains(DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Criteria").ToLower) = False Then
                        result.Score = 0
                        result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_G")
                        Return False
                    End If

                    'Resultat
                    If sFormats.GetUpperBound(0) = 3 Then
                        ' Checked only when there are exactly four elements. The fourth must then
                        ' be two double-quote characters, an empty text value. With three
                        ' elements, or five or more, nothing is checked here.
                        If sFormats(3) <> """""" Then
                            result.Score = 0
                            result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_H")
                            TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_H")
                            Return False
                        End If
                    End If

                End If

                ' Nested form: each of the two parts after an IF is stripped as in the single-IF
                ' case and split on the separator. Index 0 holds the town condition and index 1
                ' the quoted criterion.
                If countCriteria(oCell.Formula.ToString, sSeparatorIf) = 2 Then

                    ' Keeps the first IF's town condition in lower case so the second IF cannot
                    ' test the same condition. Example: if IF 1 tests C40 with one town, IF 2 must
                    ' test C40 with the other, and two identical conditions fail with F.
                    Dim sFirstTest As String = ""
                    For i As Integer = 1 To 2

                        'Nombre
                        'on verifie ici seulement si il y a 2 valeurs Ville1 et Ville2
                        'plus loin : on verifie si c'est la valeur attendue de la variable
                        sFormats = sCriteria(i).Replace(" ", "").Replace("(", "").Replace(")", "").Replace("+", "").Replace("$", "").Split(sSeparator, StringSplitOptions.None)

                        ' j = 0 checks the town condition and j = 1 the criterion. The loop only
                        ' sets their order, condition before criterion, within each IF.
                        For j As Integer = 0 To 1
                            If j = 0 Then
                                If sFormats(j).ToLower.Contains(DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower) Then
                                    sVille1 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower
                                    sVille2 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower
                                End If
                                If sFormats(j).ToLower.Contains(DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower) Then
                                    sVille2 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town1").ToLower
                                    sVille1 = DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Town2").ToLower
                                End If

                                ' The row number comes from the graded cell, so F52 must test C52.
                                ' A condition on another row fails with F.
                                If (sFormats(j).ToLower <> ("C" & oCell.Row.ToString & "=" & """" & sVille1 & """").ToLower And sFormats(j).ToLower <> ("C" & oCell.Row.ToString & "=" & """" & sVille2 & """").ToLower) OrElse (i = 2 AndAlso sFormats(j).ToLower = sFirstTest) Then
                                    result.Score = 0
                                    result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_F")
                                    Return False
                                End If
                                ' Recorded after the check, so the first IF is never compared
                                ' against an earlier value.
                                If i = 1 Then sFirstTest = sFormats(j).ToLower

                            End If

                            If j = 1 Then
                                ' The same pair of criterion checks as in the single-IF case,
                                ' applied to each IF in turn.
                                If sFormats(j).ToLower <> (""""c & DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Criteria").ToLower.Replace(" ", "") & """").ToLower Then
                                    result.Score = 0
                                    result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_G")
                                    Return False

                                End If

                                If oCell.Formula.ToString.ToLower.Contains(DirectCast(Resources, V1.ResourceManager).GetStringValue("Var_Criteria").ToLower) = False Then
                                    result.Score = 0
                                    result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_G")
                                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_G")
                                    Return False
                                End If
                            End If

                        Next

                        ' Only the second IF's part is checked for a result. When it splits into
                        ' exactly three elements, the third must be two double-quote characters.
                        If i = 2 Then
                            'Resultat
                            If sFormats.GetUpperBound(0) = 2 Then
                                If sFormats(2) <> """""" Then
                                    result.Score = 0
                                    result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_H")
                                    TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "Html_Response_H")
                                    Return False
                                End If
                            End If
                        End If

                    Next

                End If

            Next
        Catch ex As WindowsApplicationException
            ' Helper exceptions pass through with only the trace entry closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent")
            Throw
        Catch ex As Exception
            ' Index errors from splits with too few elements also end here. They are reported
            ' under AU4x4704_CheckRangeContent_Error, 2005551.
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la vérification du contenu de la cellule C3" & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x4704_CheckRangeContent_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent")
            Throw oWindowsApplicationException
        Finally
            ' Drops the reference to the last cell visited by the loop.
            oCell = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "CheckRangeContent", "True")
        ' Reached only after every cell in the range passed each check.
        Return True
    End Function

    ''' <summary>
    ''' Counts non-overlapping occurrences by splitting and subtracting one. No occurrence gives one
    ''' part and 0; two occurrences give three parts and 2. Occurrences at the very start or end
    ''' still count, because StringSplitOptions.None keeps empty parts.
    ''' </summary>
    Private Function countCriteria(ByVal sFindCriteria As String, ByVal sSeparator() As String) As Integer
        TraceHelp.DebutTrace(Me.GetType.ToString, "countCriteria")
        Try
            Dim sFindCriteria2() As String = sFindCriteria.Split(sSeparator, StringSplitOptions.None)

            Return sFindCriteria2.Length - 1

        Catch ex As Exception
            ' If Split throws, the trace is closed and the function reaches End Function. A VB
            ' function reaching its end without Return gives 0, the Integer default, which callers
            ' read as no occurrence.
            TraceHelp.FinTrace(Me.GetType.ToString, "countCriteria")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Numbering starts at 2005545 and each later member is one higher, so Init_Error is 2005546
    ''' and countCriteria_Error is 2005552. Inserting or reordering members shifts the numbers of
    ''' all members after the change.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4704_PreInit_Error = 2005545
        AU4x4704_Init_Error
        AU4x4704_InitComplete_Error
        AU4x4704_PreTest_Error
        AU4x4704_Test_Error
        AU4x4704_TestComplete_Error
        AU4x4704_CheckRangeContent_Error
        AU4x4704_countCriteria_Error
    End Enum

End Class
