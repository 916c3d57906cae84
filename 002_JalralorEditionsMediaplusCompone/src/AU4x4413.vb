' Runs one graded Excel exercise through the lifecycle phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Init copies a source workbook into the working folder and opens
' the copy. PreTest checks the workbook's state: the open file, its sheets, a comment in I9, a
' chart with five series. Test scores the work on text boxes: none inside the chart, exactly one
' on the first sheet, and that one not blank. TestComplete closes files and restores the user
' settings that PreInit saved in pioUserParameters, so PreInit has to run before TestComplete.
' Every method wraps unexpected exceptions in a WindowsApplicationException that carries its own
' error number.
Imports System.IO

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions

Imports MsOffice = Microsoft.Office.Core
Imports MsExcel = Microsoft.Office.Interop.Excel

''' <summary>
''' Derives from the base assigned-unit manager. Each phase override returns early with the helper's
''' ReadyState when a check is not OK, and otherwise returns the base class's result for that phase.
''' </summary>
Friend Class AU4x4413
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Private enumerations "

    ''' <summary>
    ''' Liste des codes d'erreur specifiques de la classe
    ''' </summary>
    ''' <remarks>
    ''' Les valeurs doivent être comprises entre 2005001 et 2005999
    ''' </remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase and each private helper has its own consecutive number, so the error number
        ''' on a logged WindowsApplicationException shows which method failed.
        ''' </summary>
        AU4x4413_PreInit_Error = 2005296
        AU4x4413_Init_Error = 2005297
        AU4x4413_InitComplete_Error = 2005298
        AU4x4413_PreTest_Error = 2005299
        AU4x4413_Test_Error = 2005300
        AU4x4413_TestComplete_Error = 2005301
        AU4x4413_iCountTextBox_Error = 2005302
        AU4x4413_iCountChartTextBox_Error = 2005303
        AU4x4413_TextTextBox_Error = 2005304
    End Enum

#End Region

#Region " Variables "

    ''' <summary>
    ''' Set in PreInit by SaveParamUser and handed back to RestoreParamUser in TestComplete. If
    ''' PreInit returned early or threw before that step, the field stays Nothing.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code in this class reads and writes the
    ''' inherited pioPaths field through this accessor.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " PreInit "

    ''' <summary>
    ''' Checks that the calling application is the expected one, runs the shared start-up tasks,
    ''' then saves the user parameters. Only a non-OK validation result is returned as is; on
    ''' success the base class's PreInit result is returned.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' verification que l'application appelante est la bonne application (application conseillée)
            PreInit = My.Component.PreInit.IsValidApplication(Resources)
            ' The early return skips CommonTasks and SaveParamUser, so pioUserParameters is not
            ' filled on this path.
            If PreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return PreInit
            End If

            ' taches courrantes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' sauvegarde des parametres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps the error number
            ' set where it was raised, so it is rethrown unchanged with Throw, which also keeps
            ' its stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged before it is
            ' thrown, so callers only ever see WindowsApplicationException from this method.
            Dim oEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The result of IsValidApplication is not returned here; after a successful run the base
        ' implementation decides the ReadyState.
        Return MyBase.PreInit

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the single exercise file from Paths.SourceFilePath into the working folder given by
    ''' Paths.Item(Resources), opens the copy in Excel, hides comment indicators and maximizes the
    ''' window. It then runs FinalTasks against the exercise folder under the personal folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFilesInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim oWorkBook As MsExcel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Creation des infos
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Init opens its file from this destination folder, and PreTest and TestComplete use
            ' the same Paths.Item(Resources), so all three phases refer to the same copy.
            oFolderInfos.DestinationFolder = Paths.Item(Resources)

            ' ---------------------------------------------------------------------
            ' file Fichier
            ' ---------------------------------------------------------------------
            oFilesInfos = New FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))
            ' The list holds exactly one entry, so FileCopy copies only this source/destination
            ' pair.
            oFolderInfos.FileInfosList.Add(oFilesInfos)

            ' Copie du fichier source
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'ouverture du fichier récupéré (destination)
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' The workbook is activated before ActiveWindow is used below, so the maximize step
            ' acts on the newly opened copy.
            oWorkBook.Activate()

            ' masquer les indicateurs de commentaire
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = _
                MsExcel.XlCommentDisplayMode.xlNoIndicator

            ' rendre visible les fenetres 
            If Not (oWorkBook Is Nothing) Then
                ' ActiveWindow is the window of the workbook activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsExcel.XlWindowState.xlMaximized
            End If

            ' copie des classeurs
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch ex As WindowsApplicationException
            ' Wrapped exceptions pass through unchanged. The Finally block still clears the local
            ' references on this path.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' nettoyer les objets
            oWorkBook = Nothing
            ' The Finally block drops the local references on both success and failure. It does
            ' not close the workbook, which stays open for the user.
            oFilesInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Saves the active workbook so the freshly opened copy is on disk before testing begins.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Reading ActiveWorkbook with no workbook open is avoided by this count check. When at
            ' least one is open, only the active workbook is saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' sauvegarde de tous les classeurs ouverts
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    Me.GetType.ToString, ex)
            ' The message text matches Init's, but the error number 2005298 tells this phase apart
            ' in the logs.
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-OK ReadyState. GetWorkBook must come
    ''' before the checks that receive oWorkBook, which is still Nothing before that call. On
    ''' success the base PreTest result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As MsExcel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' taches courrantes pour le pretest
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            ' Application-level checks run before the client application is activated; only when
            ' they pass is Excel brought to the front.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If

            ' activer l'application cliente
            My.Component.ApplicationManager.Activate()

            ' verifier si on est mode non edition
            PreTest = My.Component.PreTest.IsInEditMode(Resources)
            ' A non-OK result here stops PreTest before any workbook is looked up.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If

            ' Verification fichiers ouverts -----------------------------------------
            PreTest = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' GetWorkBook was given the full path built from Paths.Item(Resources) and
            ' File_DestinationName_1, the same file Init copied and opened.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If

            ' Verification si toutes les fenetres sont visibles
            PreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' The visibility check looks the workbook up by file name, not through oWorkBook.
            If (PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If

            ' Test later grades ActiveWorkbook rather than a path-resolved workbook, so this
            ' active-workbook check is what ties Test to the destination file.
            PreTest = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If

            ' verifier le nombre de feuilles presentes dans le classeur
            PreTest = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If


            ' verifier les noms des feuilles
            PreTest = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If


            ' verifier l'existence du commentaire (sur la feuille )
            PreTest = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "I9")
            ' Sheet index 1 is the same first sheet that Test reads through oWorkBook.Sheets(1).
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If


            ' verifier que la courbe est présente dans la feuille (position et taille)
            PreTest = My.Component.PreTest.IsChartOK(Resources, oWorkBook, 1)
            ' Test takes ChartObjects.Item(1) from sheet 1 without checking that it exists, so it
            ' depends on this chart check having passed first.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If


            ' verifier qu'il y a bien 5 serie sur la courbe
            PreTest = My.Component.PreTest.SeriesNb5OK(Resources, oWorkBook, 1)
            ' A wrong series count ends PreTest here, before Test ever runs.
            If PreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PreTest
            End If

        Catch ex As WindowsApplicationException
            ' The Finally block below clears oWorkBook on both the return and the throw paths.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Détruire les objets Excel utilisés
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned OK.
        Return MyBase.PreTest
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Grades the first sheet of the active workbook. A wrong answer is not an error: each failing
    ''' case sets Score 0 and a response message, then still returns an OK ReadyState. Only a fully
    ''' correct sheet reaches Score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' WorkBook Excel
        Dim oWorkBook As MsExcel.Workbook = Nothing
        Dim oSheet As MsExcel.Worksheet = Nothing
        Dim oChartObjects As MsExcel.ChartObjects = Nothing
        Dim oChart As MsExcel.Chart = Nothing
        Dim iCount As Integer

        ' The caller's result is replaced before the Try, so even if grading throws, the ByRef
        ' argument refers to a fresh Result object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The active workbook is assumed to be the exercise copy; PreTest checks this with
        ' IsWorkBookActive before Test runs.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' recuperer la feuille 
            oSheet = oWorkBook.Sheets(1)
            ' recuperer la courbe
            oChartObjects = oSheet.ChartObjects()
            ' Item is cast to ChartObject to get its Chart. Only the first chart object on the
            ' sheet is examined.
            oChart = CType(oChartObjects.Item(1), MsExcel.ChartObject).Chart

            ' vérifier si le nombre de TextBox dans le graphique est égale à 0
            If iCountChartTextBox(oChart) <> 0 Then
                ' A text box placed inside the chart fails with response D before the sheet's text
                ' boxes are counted at all.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
            End If

            ' vérifier le nombre de TextBox sur la feuille "Feuil"
            iCount = iCountTextBox(oSheet)

            ' Only sheet-level text boxes count. For example, a sheet holding the chart and two
            ' text boxes gives iCount = 2 and response B, while no text box gives response A.
            If iCount = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            ElseIf iCount > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

            End If

            ' vérifier si le texte de la TextBox est vide
            If TextTextBox(oSheet) = True Then
                ' Reached only when iCount is exactly 1, so the text read is that of the single
                ' text box on the sheet.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)
            End If

            ' Reached only after the chart has no text box and the sheet has exactly one non-blank
            ' text box.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du test de la classe : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            ' Nettoyer les objets excel utilisés
            oWorkBook = Nothing
            oSheet = Nothing
            oChartObjects = Nothing
            oChart = Nothing
        End Try

        ' The success trace carries "Ok"; each early return traced the response key it chose
        ' instead.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Runs the shared completion tasks, checks edit mode, closes the working file and other files,
    ''' restores the user parameters saved in PreInit, then closes every file in the working and
    ''' template folders. The first non-OK result is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' taches courrantes pour le testcomplete
            TestComplete = My.Component.TestComplete.CommonTasks(Resources)

            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                ' When CommonTasks reports None, the folders are still cleaned up. Even if that
                ' cleanup succeeds, the original None result is returned, not OK.
                If TestComplete.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    ' Cleanup is returned instead only when it fails itself; its non-OK state
                    ' takes priority over None.
                    Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

            ' verifier si on est mode non edition
            TestComplete = My.Component.PreTest.IsInEditMode(Resources)
            ' In edit mode nothing is closed or restored, and the method returns right away.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

            ' Fermer le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer les autres fichiers
            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' A non-OK result here returns before RestoreParamUser, so the user's Excel settings
            ' are not put back on this path.
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

            ' restaurer les parametres utilisateurs 
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Fermer tous les fichier des dossiers Jalralor
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)

            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.OK Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return TestComplete
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException( _
                 "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every step reported OK.
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Méthodes privées"

    ''' <summary>
    ''' Cette fonction permet de compter le nombre de TextBox
    ''' </summary>
    ''' <param name="oSheet">Feuille</param>
    ''' <returns> nombre de TextBox</returns>
    ''' <remarks></remarks>
    Private Function iCountTextBox(ByVal oSheet As MsExcel.Worksheet) As Integer
        ' Walks the sheet's Shapes collection by its 1-based index and counts only shapes whose
        ' type is msoTextBox. The chart object and other shapes are skipped, and an empty
        ' collection returns 0.
        Dim i As Integer
        Dim iCount As Integer
        Dim oShape As MsExcel.Shape = Nothing
        iCount = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "iCountTextBox")
        Try
            ' compter le nombre de TextBox sur la feuille
            For i = 1 To oSheet.Shapes.Count
                ' Each shape is fetched by index on every pass. If a shape is added or removed
                ' during the loop, the upper bound fixed at the start no longer matches.
                oShape = oSheet.Shapes.Item(i)
                If oShape.Type = MsOffice.MsoShapeType.msoTextBox Then
                    iCount = iCount + 1
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountTextBox")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountTextBox du point : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_iCountTextBox_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountTextBox")
            Throw oEx
        Finally
            ' détruire les objets excel utilisés
            oShape = Nothing
        End Try
        ' The count goes into the exit trace so a grading decision can be checked against the log.
        TraceHelp.FinTrace(Me.GetType.ToString, "iCountTextBox", "iCount" & iCount.ToString)
        Return iCount
    End Function

    ''' <summary>
    ''' Cette fonction permet de compter le nombre de TextBox dans un graphique
    ''' </summary>
    ''' <param name="oChart">Graphique</param>
    ''' <returns> nombre de TextBox</returns>
    ''' <remarks></remarks>
    Private Function iCountChartTextBox(ByVal oChart As MsExcel.Chart) As Integer
        ' Same counting as iCountTextBox, but over the chart's own Shapes collection, which holds
        ' shapes drawn inside the chart rather than on the sheet.
        Dim i As Integer
        Dim iCount As Integer
        Dim oShape As MsExcel.Shape = Nothing
        iCount = 0
        TraceHelp.DebutTrace(Me.GetType.ToString, "iCountChartTextBox")
        Try
            ' compter le nombre de TextBox dans le graphique
            For i = 1 To oChart.Shapes.Count
                oShape = oChart.Shapes.Item(i)
                ' Only msoTextBox shapes count, so titles and other chart elements outside this
                ' collection play no part.
                If oShape.Type = MsOffice.MsoShapeType.msoTextBox Then
                    iCount = iCount + 1
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountChartTextBox")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountChartTextBox du point : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_iCountChartTextBox_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "iCountChartTextBox")
            Throw oEx
        Finally
            ' détruire les objets excel utilisés
            oShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "iCountChartTextBox", "iCount" & iCount.ToString)
        Return iCount
    End Function

    ''' <summary>
    ''' Cette fonction permet de vérifier si la zone de texte est vide
    ''' </summary>
    ''' <param name="oSheet">Feuille</param>
    ''' <returns> True si le texte est vide, sinon False</returns>
    ''' <remarks></remarks>
    Private Function TextTextBox(ByVal oSheet As MsExcel.Worksheet) As Boolean
        ' Scans every shape but keeps only the trimmed text of the last text box met. With no text
        ' box at all, strText stays empty and the result is True.
        Dim iCount As Integer
        Dim strText As String = ""
        Dim oShape As MsExcel.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "TextTextBox")
        Try
            ' récupérer le texte de la TextBox
            For iCount = 1 To oSheet.Shapes.Count
                oShape = oSheet.Shapes.Item(iCount)
                If oShape.Type = MsOffice.MsoShapeType.msoTextBox Then
                    ' Trim makes whitespace-only text blank. For example, "   " trims to "", so
                    ' the function returns True and Test replies with response C.
                    strText = oShape.TextEffect.Text.Trim()
                End If
            Next iCount

            ' Empty after trimming means blank: True is returned from inside the Try, and the exit
            ' trace records it first.
            If strText = "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TextTextBox", "True")
                Return True
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TextTextBox")
            Throw
        Catch ex As Exception
            Dim oEx As WindowsApplicationException
            oEx = New WindowsApplicationException("Une erreur est survenue la vérification de la fonction TextTextBox du point : " & _
                    Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x4413_TextTextBox_Error
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TextTextBox")
            Throw oEx
        Finally
            ' détruire les objets excel utilisés
            oShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TextTextBox", "False")
        ' False means the last text box found has visible text after trimming.
        Return False
    End Function

#End Region

#End Region

End Class
