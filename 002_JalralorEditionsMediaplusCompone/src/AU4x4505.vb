' Drives one Excel exercise through the plugin's lifecycle phases. PreInit checks that the host is
' Excel, runs the common setup and records the user's Excel settings. Init copies the exercise
' workbook into a destination folder, opens the copy maximized and runs the final setup tasks.
' PreTest runs a chain of checks on that workbook, and Test grades its first sheet's outline
' structure as 0 or 100. TestComplete closes the files and puts back the settings recorded in
' PreInit, so PreInit must run first for the restore to have data. Each phase pairs a start trace
' with an end trace on every exit. Each phase wraps unexpected exceptions in a
' WindowsApplicationException that carries a phase-specific error number.
#Region "Option_Imports"

Option Strict On
Option Explicit On

#End Region

#Region "Imports"

Imports ApplicationManager = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager
Imports OutlineLevel = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.OutlineLevel
Imports UserParameters = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
Imports TraceHelp = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp

#End Region

''' <summary>Class AU4x4505
''' </summary>
Friend Class AU4x4505
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete. It
    ''' stays Nothing if PreInit returns early at the application check, or throws before the save.
    ''' </summary>
    Private pioUserParameters As UserParameters

#Region "Accessor"

#Region "jalralorUnitGuid"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Paths"

    ''' <summary>
    ''' Typed view over the inherited pioPaths field. CType passes Nothing through but throws
    ''' InvalidCastException if the stored object is not the Excel Paths type.
    ''' </summary>
    Protected Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return CType(pioPaths, Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Functionalities"

#Region "PreInit"

    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every return and throw below calls FinTrace first, so start and end traces stay balanced
        ' in the log.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            Dim rsTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'Verifie que c'est Excel.
            rsTemp = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state is returned as is and stops the phase, so the common tasks do not run
            ' and the user parameters are not saved.
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rsTemp
            End If

            'Opérations communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Settings are captured only after the host check has passed. TestComplete depends on
            ' this value to undo them.
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            ' An exception that is already a WindowsApplicationException is rethrown unchanged, so
            ' it keeps the error number set where it was raised.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit code from enuExceptionNumber and
            ' logged through Trace before it is thrown.
            Dim oWAE As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            oWAE.ErrorNumber = CInt(enuExceptionNumber.AU4x4505_PreInit_Error)
            Trace.TraceError("Error : " & oWAE.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oWAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when no check failed and no exception occurred. The base class then
        ' supplies the final ready state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWOR As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oFolderInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            'Mécanisme de copie (sauvegarde dans le répertoire de réponses).

            'Initialise les données pour les opérations de copie.
            oFolderInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' Copies one file from the source folder to the destination folder given by
            ' Paths(Resources). The source and destination file names are read from resources, so
            ' the copy may be renamed.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            oFileInfos = New Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            'Effectue l'opération.
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du Workbook
            oWOR = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' The workbook opened is the copy in the destination folder, not the source file. Its
            ' full path is the destination folder plus File_DestinationName_1, which is the same
            ' path PreTest later resolves.
            oWOR.Activate()

            ' Barre des commentaires
            ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            'Maximise Excel
            If Not oWOR Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' The final tasks get the source path and the full path of the exercise folder inside
            ' the personal folder.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim oWAE As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            oWAE.ErrorNumber = CInt(enuExceptionNumber.AU4x4505_Init_Error)
            Trace.TraceError("Error : " & oWAE.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oWAE

        Finally

            'Libère les ressources dynamiques
            oWOR = Nothing
            ' The Finally block runs on success and on failure, but it only drops the local
            ' references. The opened workbook stays open in Excel.
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Saves whatever workbook is active at this point, which after Init is normally the copy just
    ''' opened. When no workbook is open, nothing is saved and the phase still succeeds.
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            'Sauvegarde   de la classeur
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ' The cast to the _Workbook interface is the usual interop route to call Save on a
                ' Workbook.
                CType(ApplicationManager.Application.ActiveWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim oWAE As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            oWAE.ErrorNumber = CInt(enuExceptionNumber.AU4x4505_InitComplete_Error)
            Trace.TraceError("Error : " & oWAE.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oWAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs eight checks in a fixed order, and the first one that returns a non-Ok state is
    ''' returned at once. Later checks therefore only run on a state that the earlier checks
    ''' accepted.
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim rsTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWOR As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'Opérations communes
            rsTemp = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The common checks come first, so an environment problem is reported before any
            ' workbook is inspected.
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Editeur affiché?
            ApplicationManager.Activate()

            'Mode Edition
            rsTemp = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Classeur Actif
            rsTemp = My.Component.PreTest.GetWorkBook(Me.Resources, oWOR, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' oWOR is passed to GetWorkBook together with the expected full path of the copy. It
            ' is then passed to the later workbook checks, and nothing else in this method assigns
            ' it.
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Classeur Visible ?
            rsTemp = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Classeur Actif ?
            rsTemp = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWOR)
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Nombre de feuille dans le classeur
            rsTemp = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWOR)
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Nom des feuilles dans le classeur
            rsTemp = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWOR, 0)
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

            'Commentaire (titre du test) sur la feuille de données
            rsTemp = My.Component.PreTest.IsCommentOK(Me.Resources, oWOR, 1, "H24")
            If rsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rsTemp
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim oWAE As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            oWAE.ErrorNumber = CInt(enuExceptionNumber.AU4x4505_PreTest_Error)
            Trace.TraceError("Error : " & oWAE.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oWAE

        Finally

            'Libère les ressources dynamique
            oWOR = Nothing

        End Try

        ' Reached only when all eight checks returned Ok.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oOUT As OutlineLevel = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oWOR As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' The ByRef result is always replaced by a new instance, so anything the caller passed in
        ' is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        oWOR = ApplicationManager.Application.ActiveWorkbook

        ' The active workbook and its first sheet are read before the start trace and outside the
        ' Try. An exception here therefore bypasses the wrapping and the trace calls below.
        oSheet = CType(oWOR.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' The three outline checks run in order, and the first true one sets score 0 with its own
        ' message. For example, a sheet that has subtotals and also deleted outlines gets
        ' Html_Response_A, and the other two conditions are never evaluated. Note that the message
        ' keys are not in check order: the deleted-outline check uses C and the invalid-outline
        ' check uses B.
        Try

            'Instance de la classe Outline level
            oOUT = New OutlineLevel(oSheet)
            'Vérification de la non existence de subtotals ( prétrouble 1003)
            If oOUT.hasSubtotals = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' A failed answer still returns a ready state of Ok. The grade is carried only by
                ' result.Score and result.Message.
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification de la suppression des outlines ( prétrouble 1004)
            If oOUT.isOutlineDeleted = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification de la validité de l'Outline ( prétrouble 1005)
            If oOUT.isInvalideOutline = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the three outline conditions holds.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim oWAE As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            oWAE.ErrorNumber = CInt(enuExceptionNumber.AU4x4505_Test_Error)
            Trace.TraceError("Error : " & oWAE.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oWAE

        Finally
            ' Only the local references are cleared. The workbook and sheet themselves stay open.
            oWOR = Nothing
            oSheet = Nothing
            oOUT = Nothing
        End Try

        ' The success trace carries "Ok" as its extra argument, while the failure paths above pass
        ' the response key they used.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' IrsTemp holds the state of each step in turn, and it is the value returned when a step
        ' does not report Ok.
        Dim IrsTemp As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState ' Permet de connaitre l'état du TestComplete

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            IrsTemp = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' A non-Ok state from the common tasks ends the phase. Only the None state also
            ' triggers a cleanup of the files in the exercise and template folders.
            If IrsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Si le pré-test a échoué et le testComplete a été déclenché pour fermer tous le fichiers
                If IrsTemp.ReadyState = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rsClose As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' If that cleanup itself fails, its state is returned in place of the None
                    ' state. Otherwise the original None state is returned.
                    If rsClose.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return rsClose
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return IrsTemp
            End If

            'Edition Mode
            IrsTemp = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The edit-mode check from PreTest is reused here before any file is closed.
            If IrsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return IrsTemp
            End If

            'La 1er feuille de classeur courant est activé
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'fermeture des autres fichiers
            IrsTemp = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If IrsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return IrsTemp
            End If

            'On restore les paramètres du user 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, Me.pioUserParameters)

            'Ferme les fichiers dans les répertoires Jalralor 
            IrsTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Closes anything still open under the destination folder and the template folder. A
            ' failure here is returned even though the settings have already been restored.
            If IrsTemp.ReadyState <> Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return IrsTemp
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim oWAE As New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            oWAE.ErrorNumber = CInt(enuExceptionNumber.AU4x4505_TestComplete_Error)
            Trace.TraceError("Error : " & oWAE.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oWAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every checked step returned Ok. The base class then gives the final
        ' state.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#Region "Exceptions"
    ''' <summary>Numéro des erreurs de l'assigned Unit - 4x4505
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' There is one code per lifecycle phase, and it is assigned to ErrorNumber only when a
        ''' phase wraps a non-WindowsApplicationException. Exceptions that are already of that type
        ''' keep their own number.
        ''' </summary>
        AU4x4505_PreInit_Error = 2005388
        AU4x4505_Init_Error = 2005389
        AU4x4505_InitComplete_Error = 2005390
        AU4x4505_PreTest_Error = 2005391
        AU4x4505_Test_Error = 2005392
        AU4x4505_TestComplete_Error = 2005393
    End Enum
#End Region

End Class
