' Runs one Excel exercise through the base manager's lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, delegating most work to the My.Component helpers. PreInit checks
' the application and saves the user's parameters into pioUserParameters, which TestComplete hands
' back to RestoreParamUser, so PreInit must complete before TestComplete can restore them. Init
' copies the exercise workbook into the working folder and opens it, InitComplete saves it,
' PreTest runs a chain of checks that stops at the first non-Ok state, and Test grades the active
' sheet and cell. Every phase rethrows WindowsApplicationException unchanged and wraps any other
' exception in one that carries that phase's number.
Option Explicit On 
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Friend Class AU4x4104
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
#Region " Constantes "
    ''' <summary>
    ''' Only the first member is given a value, so the others count up by one: PreInit_Error
    ''' 2004822, Init_Error 2004823, InitComplete_Error 2004824, PreTest_Error 2004825, Test_Error
    ''' 2004826 and TestComplete_Error 2004827.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU4x4104_PreInit_Error = 2004822
        AU4x4104_Init_Error
        AU4x4104_InitComplete_Error
        AU4x4104_PreTest_Error
        AU4x4104_Test_Error
        AU4x4104_TestComplete_Error
    End Enum
#End Region
#Region " Icones de la classe "
#End Region
#Region "Variables membres privés "
    ''' <summary>
    ''' Set only at the end of a successful PreInit and read only by RestoreParamUser in
    ''' TestComplete; if PreInit returned early or threw, it is still Nothing when TestComplete
    ''' runs.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region
#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Gere les chemins de façon standard dans les plugins
    ''' </summary>
    Protected Property Paths() As Component.Paths

        Get
            ' The path object lives in the inherited pioPaths field; DirectCast throws
            ' InvalidCastException if that field holds something other than a Component.Paths, and
            ' Nothing passes through as Nothing.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "Méthodes"
    ''' <summary>
    ''' Procédure de préinitialisation
    ''' </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each way out of this method calls FinTrace with the same name, so every DebutTrace is
        ' matched by exactly one closing trace.
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim lState As AssignedUnit.ReadyState
            lState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from the application check is returned as is, so CommonTasks, the
            ' saving of user parameters and the base PreInit are all skipped.
            If lState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return lState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)
            ' Save user parameters
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)
        Catch lexp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch lexp As Exception
            Dim liexp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, lexp)
            liexp.ErrorNumber = enuExceptionNumber.AU4x4104_PreInit_Error
            Trace.TraceError("Error : " + liexp.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw liexp
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is returned only after every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Procédure d'initialisation
    ''' </summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lFileInfosToCopy As FileInfos
        Dim liFolderInfos As FolderInfos
        Dim loWorbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        DebutTrace(Me.GetType.ToString, "Init")
        Try
            liFolderInfos = New FolderInfos
            liFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from the Paths indexer keyed on Resources, the same
            ' expression PreTest and TestComplete use to find the copied file again.
            liFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One source and destination pair is copied, both names read from resources; the
            ' destination name is used again below to build the path of the workbook to open.
            lFileInfosToCopy = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            liFolderInfos.FileInfosList.Add(lFileInfosToCopy)

            'Copie le fichier dans le repertoire de travail
            FileSystem.FileCopy(liFolderInfos)
            ' Ouverture du classeur
            loWorbook = My.Component.ApplicationManager.Application.Workbooks.Open(IO.Path.GetFullPath(IO.Path.Combine(liFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activation du classeur
            loWorbook.Activate()
            ' Aucune indication présente
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            'Agrandissement de la fenetre du classeur
            If Not loWorbook Is Nothing Then
                ' ActiveWindow is maximized because the workbook was activated just before, which
                ' makes its window the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' FinalTasks receives the source path and the exercise folder inside the user's
            ' personal folder, resolved to a full path.
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))
        Catch lexp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch lexp As Exception
            Dim liExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, lexp)
            liExp.ErrorNumber = enuExceptionNumber.AU4x4104_Init_Error
            Trace.TraceError("Error : " + liExp.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw liExp
        Finally
            ' Only the local references are cleared here; the workbook itself is not closed and
            ' stays open in Excel for the user to work in.
            loWorbook = Nothing
            lFileInfosToCopy = Nothing
            liFolderInfos = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Procédure d'initialisation complete
    ''' </summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Saving happens only when Excel has at least one workbook open, and it saves
            ' whichever workbook is active, which Init left as the copied exercise file.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch lexp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch lexp As Exception
            Dim liexp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, lexp)
            liexp.ErrorNumber = enuExceptionNumber.AU4x4104_InitComplete_Error
            Trace.TraceError("Error : " + liexp.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw liexp
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Procédure de preTest
    ''' </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim lState As AssignedUnit.ReadyState
        Dim loWorbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check returns a ReadyState, and the first one that is not Ok is returned
            ' straight to the caller, so the later checks and the base PreTest do not run.
            lState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If
            My.Component.ApplicationManager.Activate()

            ' Vérification que nous sommes en mode edition
            lState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            ' Vérification de la présence du fichier
            lState = My.Component.PreTest.GetWorkBook(Me.Resources, loWorbook, IO.Path.GetFullPath(IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            'verification que le classeur est visible
            lState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            ' Vérification qu'un classeur est actif
            lState = My.Component.PreTest.IsWorkBookActive(Me.Resources, loWorbook)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            ' Vérification que le nombre de feuille est correct
            lState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, loWorbook)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            ' Vérification du nom des feuilles
            lState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, loWorbook, 0)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            ' Vérification du commentaire de la cellule D11 de la feuille 1
            lState = My.Component.PreTest.IsCommentOK(Me.Resources, loWorbook, 1, "D11")
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If

            ' Vérification du commentaire de la cellule D11 de la feuille 2
            lState = My.Component.PreTest.IsCommentOK(Me.Resources, loWorbook, 2, "D11")
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return lState
            End If
        Catch lexp As WindowsApplicationException
            Throw
        Catch lexp As Exception
            Dim liexp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, lexp)
            liexp.ErrorNumber = enuExceptionNumber.AU4x4104_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + liexp.ToString)
            Throw liexp
        Finally
            loWorbook = Nothing
            ' The Finally runs on every exit, including the early returns above and thrown
            ' exceptions, so it is what closes the trace indentation on those paths.
            Trace.Unindent()

            Trace.WriteLine("FIN function " + Me.GetType.ToString() + ".PreTest")
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Procédure de Test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim loWorbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim loWorksheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim loWorksheet2 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' The ByRef result is replaced with a fresh object, so anything the caller put in it
        ' before is discarded.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'Classeur sur lequel on travaille
        loWorbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Contrôle du résultat
            loWorksheet2 = CType(loWorbook.Worksheets(2), Microsoft.Office.Interop.Excel.Worksheet)
            'déclaration de la feuillle active
            loWorksheet1 = CType(loWorbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            'teste si le nom de la feuille active est bien le nom de la feuille 2
            If loWorksheet1.Name.ToLower <> loWorksheet2.Name.ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns an Ok ReadyState: the grade is carried in
                ' result.Score and result.Message, and Ok only tells the caller that the test ran.
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'teste si la case active est la derniere case de la feuille (colonne 256, ligne 65536)
            If Not (My.Component.ApplicationManager.Application.ActiveCell.Column = 256) Or Not (My.Component.ApplicationManager.Application.ActiveCell.Row = 65536) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Full marks are given only when the active sheet is the second sheet and the active
            ' cell passed the position check.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch loExp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch lexp As Exception
            Dim liexp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, lexp)
            liexp.ErrorNumber = enuExceptionNumber.AU4x4104_Test_Error
            Trace.TraceError("Error : " + liexp.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw liexp
        Finally
            loWorbook = Nothing
            loWorksheet1 = Nothing
            loWorksheet2 = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the user's files and restores the saved parameters, stopping at the first helper that
    ''' returns a state other than Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim lState As AssignedUnit.ReadyState
            lState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the files in the working and template folders are
                ' still closed before that None state is returned, unless the closing itself
                ' returns a non-Ok state, which is then returned instead.
                If lState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lReadystate As AssignedUnit.ReadyState
                    lReadystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If lReadystate.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lReadystate
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lState
            End If
            ' Vérification que nous sommes en mode edition
            lState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lState
            End If
            ' Fermeture du fichier de travail de l'utilisateur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' Fermeture des autres classeurs
            lState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lState
            End If
            ' Restauration des valeurs du user == resources
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            ' Fermeture des classeurs dans les répertoires Jalralor
            lState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If lState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return lState
            End If
        Catch lexp As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch lexp As Exception
            Dim liexp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, lexp)
            liexp.ErrorNumber = enuExceptionNumber.AU4x4104_TestComplete_Error
            Trace.TraceError("Error : " + liexp.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw liexp
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete result is returned only after every close and restore step above
        ' has reported Ok.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
