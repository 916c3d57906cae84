' Grades one Word exercise through six lifecycle overrides that the regions number as steps 0 to
' 5. PreInit empties the template folder and stores the application settings in pioUserParameters.
' Init copies the exercise file into the working folder and the originals into the template
' folder, then opens the working copy and stores the document settings. InitComplete saves the
' active document. PreTest checks that the working copy is usable, Test scores its orientation and
' top margin, and TestComplete restores the stored settings and closes files. The steps depend on
' this order, because pioUserParameters is filled in PreInit and read in later steps. Each step
' returns the first non-OK ReadyState it gets from a helper, rethrows WindowsApplicationException
' unchanged, and wraps any other exception with that step's number from enuExceptionNumber.
Imports System.IO
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.Component
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Word.AssignedUnits.My.Component


Friend Class AU3x4117
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' There is one error number per lifecycle step, with consecutive values from 2021279 to
    ''' 2021284. Each is set on the WindowsApplicationException that wraps an unexpected exception
    ''' in that step.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur lors de la pré-initialisation de l'UT
        ''' </summary>
        AU3x4117_PreInit_Error = 2021279

        ''' <summary>
        ''' Erreur lors de l'initialisation de l'UT
        ''' </summary>
        AU3x4117_Init_Error = 2021280

        ''' <summary>
        ''' Erreur lors de la post-initialisation de l'UT
        ''' </summary>
        AU3x4117_InitComplete_Error = 2021281

        ''' <summary>
        ''' Erreur lors du pré-test de l'UT
        ''' </summary>
        AU3x4117_PreTest_Error = 2021282

        ''' <summary>
        ''' Erreur lors du test de l'UT
        ''' </summary>
        AU3x4117_Test_Error = 2021283

        ''' <summary>
        ''' Erreur lors de la post-validation de l'UT
        ''' </summary>
        AU3x4117_TestComplete_Error = 2021284
    End Enum

#Region "Declaration des variables"

    ''' <summary>
    ''' Set in PreInit from SaveParamApplication, then passed to SaveParamDocument in Init, to
    ''' IsNumberparagraphOK in PreTest and to both restore calls in TestComplete. It stays Nothing
    ''' if PreInit returns before its last step.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

    ''' <summary>
    ''' Returns Nothing, which for this structure type yields its default value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Hides the base member and reads and writes the inherited pioPaths field directly, so every
    ''' Me.Paths in this class uses it. Its default member, Paths(Resources), is the working folder,
    ''' and FullTemplatePath(Resources) is the folder that holds the originals.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Step 0 : Preinitialization Step"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim p_renState As ReadyState

            ' An early return here also skips the folder cleanup and the settings capture, so
            ' pioUserParameters is not filled.
            p_renState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If (p_renState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return p_renState
            End If
            ' Clearing the template folder before Init copies the originals into it means that
            ' folder holds only this unit's files.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.FullTemplatePath(Me.Resources))
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x4117_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after all of this class's own steps have succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Step 1 : Initialization Step"

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim p_oReadyState As ReadyState
        Dim p_oFilesInfosList As FolderInfos
        Dim p_oFileInfos As FileInfos
        Dim p_oFolderInfos As FolderInfos
        Dim p_oDocument As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            p_oFilesInfosList = New FolderInfos
            ' The working copy goes into the folder given by Paths(Resources), renamed from
            ' File_SourceName_1 to File_DestinationName_1.
            p_oFilesInfosList.SourceFolder = Me.Paths.SourceFilePath
            p_oFilesInfosList.DestinationFolder = Me.Paths(Resources)
            p_oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            p_oFilesInfosList.FileInfosList.Add(p_oFileInfos)
            ' Copy des fichiers pour l'exercice dans le dossier de destination
            ' JalralorCentral\WorkingFolder\F000\MonProduit\M000\U000\
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(p_oFilesInfosList)

            ' Unlike the list above, this copy has no file entries added. Its destination is the
            ' template folder that PreInit emptied.
            p_oFolderInfos = New FolderInfos()
            p_oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            p_oFolderInfos.DestinationFolder = Me.Paths.FullTemplatePath(Me.Resources)
            ' Copy des fichiers d'origine pour les procedures test et testcomplete
            ' JalralorCentral\JalralorCentralWThemes\Theme001\WorkingFolder\F000\MonProduit\M000\U000\uo\000
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(p_oFolderInfos)

            ' This combines the same folder and file name that PreTest rebuilds when it looks for
            ' the document, so both steps refer to the same file.
            p_oDocument = ApplicationManager.Application.Documents.Open(Path.GetFullPath(Path.Combine(p_oFilesInfosList.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            p_oDocument.Activate()
            If (Not p_oDocument Is Nothing) Then
                ' The active window is maximised once the opened copy has been activated.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMaximize
            End If
            ' Sauvegarde des parametres du document
            My.Component.Init.SaveParamDocument(pioUserParameters)
            ' Mettre en place le script de derniere etape executé par ApplicationManager
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x4117_Init_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        Finally
            ' Only local references are cleared. The document itself stays open in Word for the
            ' later steps.
            p_oFilesInfosList = Nothing
            p_oFileInfos = Nothing
            p_oFolderInfos = Nothing
            p_oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "Step 2 : Post - Initialization Step"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The save is skipped when no document is open. Otherwise the active document is
            ' saved, which is expected to be the copy that Init opened.
            If (ApplicationManager.Application.Documents.Count > 0) Then
                ApplicationManager.Application.ActiveDocument.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x4117_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Step 3 : Pre - Test Step"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim p_oReadyState As ReadyState
        Dim p_oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim p_strBookmarkListCheck As String()

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order. The first one that is not OK is returned as is, and
            ' the remaining checks are skipped.
            p_oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_oReadyState
            End If
            ApplicationManager.Activate()
            ' p_oDocument starts as Nothing and is passed to this lookup. The checks that follow
            ' receive the same variable and use the document found here.
            p_oReadyState = My.Component.PreTest.GetDocument(Me.Resources, p_oDocument, Path.GetFullPath(Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_oReadyState
            End If
            p_oReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, p_oDocument)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_oReadyState
            End If
            ' The paragraph check also receives the settings captured in PreInit and Init.
            p_oReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, p_oDocument, pioUserParameters)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_oReadyState
            End If
            ' There is one bookmark to verify, named "e01".
            ReDim p_strBookmarkListCheck(0)
            p_strBookmarkListCheck(0) = "e01"
            p_oReadyState = My.Component.PreTest.IsBookmarkOK(Me.Resources, p_oDocument, p_strBookmarkListCheck)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return p_oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x4117_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        Finally
            p_oDocument = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Step 4 : Test Step"

    Public Overrides Function Test(ByRef result As Result) As ReadyState
        '  --------------------        ----------------------
        '     Variables
        ' Objet :
        Dim p_oDocument As Microsoft.Office.Interop.Word.Document = Nothing
        ' Despite its prefix, p_iSizeMargin holds a Single measured in points.
        Dim p_oCommon As New Tools.Common
        Dim p_iSizeMargin As Single = 0

        '--- Trace ---
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '  --------------------        ----------------------
        '   Initialisation du résultat.
        result = New Result
        ' Activation de l'application office correspondante.
        p_oDocument = ApplicationManager.Application.ActiveDocument
        '  --------------------        ----------------------
        Try
            '   Verifier marges de la page.
            ' si unité CM  é 2
            ' si unité Pouce é 0,79
            If (ApplicationManager.Application.Options.MeasurementUnit = Microsoft.Office.Interop.Word.WdMeasurementUnits.wdCentimeters) Then
                ' convertDecimalSeparator is applied to the resource string before CSng parses it.
                p_iSizeMargin = ApplicationManager.Application.CentimetersToPoints(CSng(p_oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_SizeMarginCm"))))
            Else
                p_iSizeMargin = ApplicationManager.Application.InchesToPoints(CSng(p_oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_SizeMarginPouce"))))
            End If
            '   Verifier l'orientation de la feuille.
            If (p_oDocument.PageSetup.Orientation <> Microsoft.Office.Interop.Word.WdOrientation.wdOrientLandscape) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed exercise still returns an OK ReadyState. The grade is carried in
                ' result, and the step itself has not failed.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            '   Verifier Marge Haute de la feuille.
            If (Math.Abs(p_oDocument.Sections.Item(1).PageSetup.TopMargin - p_iSizeMargin) > 0.05F) Then
                ' Only the first section's top margin is read, and it is compared in points
                ' with the resource value converted to points, to within the twentieth of a
                ' point Word keeps (2.5 cm reads back as 70.85).
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This point is reached only when both checks pass, so the score is always either 0 or
            ' 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x4117_Test_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exp
        Finally
            ' As in Init, only the local references are dropped, and the document stays open.
            p_oDocument = Nothing
            p_oCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Step 5 : Post - Test Step"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim p_oReadyState As ReadyState

        Trace.WriteLine("DEBUT function " & Me.GetType.ToString & ".TestComplete")
        Trace.Indent()
        Try
            ' The return state of CommonTasks decides the path. A state of None still closes every
            ' file in the working and template folders before None is returned, unless that
            ' closing fails, in which case the failure state is returned. Any other non-OK state
            ' is returned without closing anything.
            p_oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                If (p_oReadyState.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim p_oCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
                    If (p_oCloseState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return p_oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return p_oReadyState
            End If
            ' Restoring runs in the reverse order of saving. Document settings, which were saved
            ' in Init, are restored first. Application settings, which were saved in PreInit, are
            ' restored after the working file and the other files have been closed.
            My.Component.TestComplete.RestoreParamDocument(pioUserParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            p_oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return p_oReadyState
            End If
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)
            ' The last cleanup closes whatever is still open from the working folder and the
            ' template folder. A non-OK result from this call skips the base TestComplete.
            p_oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.FullTemplatePath(Me.Resources), Me.Resources)
            If (p_oReadyState.ReadyState <> ReadyState.EnuReadyState.OK) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return p_oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x4117_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


End Class
