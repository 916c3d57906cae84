' Stages an Excel exercise workbook and a template folder, then grades whether a theme file found
' in the template path, once applied, gives a fixed set of theme colours and fonts. PreInit, Init,
' InitComplete, PreTest, Test and TestComplete each return a ReadyState. In PreInit, PreTest and
' TestComplete the helper checks run as a chain, and the first non-Ok state is returned at once,
' so later checks in that phase can assume the earlier ones passed. PreInit stores user parameters
' in a field that TestComplete hands back for restoring, so TestComplete depends on PreInit having
' run. Test applies the theme file to a scratch workbook and delegates the comparison to ThemeOk.
' Each method wraps an unexpected exception in a WindowsApplicationException carrying its own
' number from enuExceptionNumber, and rethrows an existing WindowsApplicationException unchanged.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.AssignedUnit

Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1

Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1

Imports Microsoft.Office.Interop.Excel '   Import de la bibliothèque Microsoft Excel 14.0 Object library

''' <summary>
''' Every override except Test ends by returning the matching MyBase call once its own steps
''' succeed, so the base lifecycle still runs after the local work; Test returns its own Ok state
''' instead.
''' </summary>
Friend Class AU4x4804
    Inherits Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Déclarations des variables et constantes"

    ''' <summary>
    ''' Snapshot of user parameters taken in PreInit from the source file path and passed back to
    ''' RestoreParamUser in TestComplete; it stays Nothing if PreInit returned early on an invalid
    ''' application.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Type d'erreur susceptibles d'être déclenchées"

    ''' <summary>
    ''' One error number per phase plus ThemeOk, attached to wrapped exceptions so a logged error
    ''' identifies where it arose; the values are consecutive from PreInit to ThemeOk.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4804_PreInit_Error = 2005641
        AU4x4804_Init_Error = 2005642
        AU4x4804_InitComplete_Error = 2005643
        AU4x4804_PreTest_Error = 2005644
        AU4x4804_Test_Error = 2005645
        AU4x4804_TestComplete_Error = 2005646
        AU4x4804_ThemeOk_Error = 2005647
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes pioPaths typed as Component.Paths; the getter's DirectCast throws
    ''' InvalidCastException if pioPaths holds any other type, which would surface inside whichever
    ''' phase first reads Paths.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"
    ''' <summary>
    ''' Méthode réalisée avant l'initialisation. (S'exécute avant "Init()")
    ''' </summary>
    ''' <returns>ReadyStateResult</returns>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim _retour As ReadyState

            ' Application validity is checked first; a non-Ok result is returned before the common
            ' tasks and before the parameter snapshot, so pioUserParameters is left unset in that
            ' case.
            _retour = My.Component.PreInit.IsValidApplication(Resources)

            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _retour
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Stockage des paramètres utilisateurs
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException passes through with its
            ' original ErrorNumber; only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number, keeping the original as the
            ' inner exception so its stack is not lost.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x4804_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only after every step above succeeded; the base result becomes this phase's
        ' result.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Phase d'initialisation de l'exercice
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        ' _oFiConfigFile is reused after the copy: its DestinationFolder later builds the path of
        ' the workbook to open.
        Dim _oFileInfos As FileInfos
        Dim _oFiConfigFile, _oFiTemplateFolder As FolderInfos
        Dim _oWkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' First copy set: one file, named by resource File_SourceName_1 in the source file
            ' path, is copied into the exercise folder as File_DestinationName_1.
            _oFiConfigFile = New FolderInfos   '   Définition des tâches initiales à appliquer
            _oFiConfigFile.SourceFolder = Paths.SourceFilePath
            _oFiConfigFile.DestinationFolder = Paths(Resources)
            '   Intialisation des fichiers à copier
            _oFileInfos = New FileInfos((DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_SourceName_1"), _
                                    (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))  '	Fichier 
            ' Resources is cast to the V1 ResourceManager in each of these calls to reach
            ' GetStringValue; the same destination name is read again to open the workbook and in
            ' PreTest.
            _oFiConfigFile.FileInfosList.Add(_oFileInfos)
            '   Copie des fichiers
            FileSystem.FileCopy(_oFiConfigFile)

            '   Copie du dossier template x
            _oFiTemplateFolder = New FolderInfos
            ' Second copy set: the contents of the template path are copied to the template folder
            ' that TestComplete later scans to close open files.
            _oFiTemplateFolder.SourceFolder = Paths.TemplatePath
            _oFiTemplateFolder.DestinationFolder = Paths.TemplateFolder(Resources)
            FileSystem.FileCopy(_oFiTemplateFolder)

            ' Opens the copied workbook by combining the destination folder with the destination
            ' name, so a failed copy makes Open throw and Init fails with the Init error number.
            _oWkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(_oFiConfigFile.DestinationFolder, (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))))

            _oWkBook.Activate()
            ' DisplayCommentIndicator is an Application-level setting, so it affects every
            ' workbook open in this Excel instance, not only the exercise.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = XlCommentDisplayMode.xlNoIndicator

            If _oWkBook IsNot Nothing Then  ' Modification apportée le 18/05/2009, pour supprimer l'affichage par défaut des classeurs lors de l'ouverture d'Excel
                ' Maximizes the active window, which at this point belongs to the workbook
                ' activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the source path plus the exercise folder resolved under the
            ' personal folder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(DirectCast(Paths, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch _winAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch _ex As Exception
            Dim _winAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _ex)
            _winAppExc.ErrorNumber = enuExceptionNumber.AU4x4804_Init_Error
            Trace.TraceError("Error : " & _winAppExc.ToString())
            Trace.TraceError("Error : " & _winAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw _winAppExc
        Finally
            ' Only the references are cleared; the exercise workbook stays open in Excel for the
            ' user to work in.
            _oWkBook = Nothing
            _oFileInfos = Nothing
            _oFiConfigFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Finalisation de l'initialisation
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Saves the active workbook only when one exists, so an Excel instance with no open
            ' workbooks does not fail on a missing ActiveWorkbook.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            '   Suppression du fichier  x
            If File.Exists(Path.GetFullPath(Path.Combine(Paths.TemplatePath, (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_FolderFile")))) Then
                File.Delete(Path.GetFullPath(Path.Combine(Paths.TemplatePath, (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_FolderFile"))))
            End If

        Catch _winAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch _ex As Exception
            Dim _winAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _ex)
            _winAppExc.ErrorNumber = enuExceptionNumber.AU4x4804_InitComplete_Error
            Trace.TraceError("Error : " & _winAppExc.ToString())
            Trace.TraceError("Error : " & _winAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw _winAppExc
        End Try

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Phase de pré - test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function PreTest() As ReadyState
        Dim _retour As ReadyState
        Dim _oWkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Start of the PreTest chain; each check either returns Ok or ends the phase with its
            ' own ReadyState, which the caller receives unchanged.
            _retour = My.Component.PreTest.CommonTasks(Resources)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            ' Excel is activated before the edit-mode check and the workbook lookups that follow.
            My.Component.ApplicationManager.Activate()

            _retour = My.Component.PreTest.IsInEditMode(Resources)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            ' _oWkBook starts as Nothing and is handed to GetWorkBook with the full path of the
            ' exercise workbook; the active, sheet-count, sheet-name and comment checks below then
            ' use that same variable.
            _retour = My.Component.PreTest.GetWorkBook(Resources, _oWkBook, Path.GetFullPath(Path.Combine(Paths(Resources), (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))))
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            ' Visibility is checked by the destination file name rather than by the workbook
            ' object.
            _retour = My.Component.PreTest.IsWorkBookHide(Resources, (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("File_DestinationName_1"))
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            _retour = My.Component.PreTest.IsWorkBookActive(Resources, _oWkBook)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            _retour = My.Component.PreTest.IsSheetNumberOK(Resources, _oWkBook)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            ' The sheet-name check receives 0, while the comment check below receives 1 and cell
            ' K50; these arguments are passed straight through to the helpers.
            _retour = My.Component.PreTest.IsSheetsNameOK(Resources, _oWkBook, 0)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

            _retour = My.Component.PreTest.IsCommentOK(Resources, _oWkBook, 1, "K50")
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _retour
            End If

        Catch _winAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch _ex As Exception
            Dim _winAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _ex)
            _winAppExc.ErrorNumber = enuExceptionNumber.AU4x4804_PreTest_Error
            Trace.TraceError("Error : " & _winAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw _winAppExc
        Finally
            ' Releases only the local reference; the workbook remains open in Excel.
            _oWkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Phase de test : le thème appliqué au classeur est-il conforme ?
    ''' </summary>
    ''' <param name="result">Résultat du test</param>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Test(ByRef result As Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim _oWkBook As Workbook = Nothing
        Dim _oWkBookWork As Workbook = Nothing
        Dim oTheme As Microsoft.Office.Core.OfficeTheme = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        '   l'instruction suivante est à définir si un point est noté dans la méthode Test
        result = New Global.Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        '  Pour déterminer un test par coche, il faut positionner la variable Result.Score à 100
        ' sinon la coche ne s'affichera pas.
        '   Le nom du classeur actif
        _oWkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        Try

            ' Theme file path: resource Var_FolderFile under the template path, the same file
            ' InitComplete deletes.
            Dim sFullPath As String = Path.GetFullPath(Path.Combine(Paths.TemplatePath, (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_FolderFile")))

            Trace.TraceInformation(sFullPath)

            ' A missing file is a graded answer, not a failure: Score 0 with message
            ' Html_Response_A, and the phase still returns Ok.
            If Not File.Exists(sFullPath) Then

                result.Score = 0
                result.Message = (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If


            ' The theme is applied to a new scratch workbook, so the exercise workbook is not
            ' touched; each normal exit below closes it without saving.
            _oWkBookWork = My.Component.ApplicationManager.Application.Workbooks.Add


            Try
                ' The inner catch turns a file that ApplyTheme rejects into Score 0 with message
                ' Html_Response_B instead of letting the outer catch raise a Test error.
                _oWkBookWork.ApplyTheme(sFullPath)

            Catch ex As Exception
                _oWkBookWork.Close(False)
                result.Score = 0
                Trace.TraceError("Error : " & ex.ToString())
                result.Message = (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try


            ' The theme is read back from the scratch workbook after applying, so ThemeOk checks
            ' what Excel actually loaded from the file.
            oTheme = _oWkBookWork.Theme


            ' A mismatch in any colour or font gives Score 0 with message Html_Response_C; the
            ' phase still reports Ok.
            If Not ThemeOk(oTheme) Then
                _oWkBookWork.Close(False)
                result.Score = 0
                result.Message = (DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            _oWkBookWork.Close(False)
            ' Only a theme matching every colour and font reaches this point and gets the full
            ' score with the shared well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone ' Réponse positive.

        Catch _winAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch _ex As Exception
            Dim _winAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, _ex)
            _winAppExc.ErrorNumber = enuExceptionNumber.AU4x4804_Test_Error
            Trace.TraceError("Error : " & _winAppExc.ToString())
            Trace.TraceError("Error : " & _winAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw _winAppExc
        Finally
            _oWkBook = Nothing
            _oWkBookWork = Nothing
            oTheme = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Success path; the returned state is always Ok here, because grading outcomes travel in
        ' result rather than in the ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de fin de test
    ''' </summary>
    ''' <returns>ReadyState</returns>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A None state from the common tasks still closes files in the exercise and template
            ' folders; a failing close replaces None as the returned state, and any other non-Ok
            ' state is returned directly.
            Dim _retour As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If _retour.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim _retourClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If _retourClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return _retourClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _retour
            End If

            ' The edit-mode check runs before any file is closed.
            _retour = My.Component.PreTest.IsInEditMode(Resources)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _retour
            End If

            ' Closes the working file with argument 1, then the other open files.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            _retour = My.Component.TestComplete.CloseOtherFiles(Resources)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _retour
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Runs after the user parameters captured in PreInit have been restored, closing
            ' anything still open in the exercise folder and the template folder.
            _retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If _retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _retour
            End If

        Catch _winAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch _ex As Exception
            ' Other exceptions are wrapped with the TestComplete number and rethrown.
            Dim _winAppExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _ex)
            _winAppExc.ErrorNumber = enuExceptionNumber.AU4x4804_TestComplete_Error
            Trace.TraceError("Error : " & _winAppExc.ToString())
            Throw _winAppExc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#Region "Divers"

    ''' <summary>
    ''' Teste si le thème est conforme à ce que nous attendons
    ''' </summary>
    Private Function ThemeOk(ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As Boolean

        ' Twelve expected RGB integers compared in order with theme scheme colours; array index i
        ' matches scheme index i + 1.
        Dim aColorPalette() As Integer = {0, 16777215, 5597799, 14609386, 7775090, 11586736, 14142888, 11517632, 9946574, _
                                          12040168, 5460955, 3683984}
        ' Expected major font names: resource Var_NameFontTheme in the first slot and fixed
        ' literals in the other two; the minor font array below holds the same values.
        Dim aMajorFont() As String = {(DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_NameFontTheme"), "", ""}
        Dim aMinorFont() As String = {(DirectCast(Resources, Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager)).GetStringValue("Var_NameFontTheme"), "", ""}
        TraceHelp.DebutTrace(Me.GetType.ToString, "ThemeOk")

        Try
            ' Example: at i = 2 the colour at scheme index 3 must equal 5597799; the first
            ' mismatch returns False at once, so later colours and all fonts are not read.
            For i As Integer = 0 To 11
                If oTheme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB <> aColorPalette(i) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ThemeOk", "False")
                    Return False
                End If
            Next

            For i As Integer = 0 To 2
                ' Major font slots 1 to 3 are addressed through MsoFontLanguageIndex and compared
                ' by Name, as exact, case-sensitive string equality, with aMajorFont at i.
                If oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> aMajorFont(i) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ThemeOk", "False")
                    Return False
                End If
            Next

            For i As Integer = 0 To 2
                ' Minor fonts are checked the same way, and only after every colour and major font
                ' has matched.
                If oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> aMinorFont(i) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ThemeOk", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "ThemeOk", "True")

            Return True

        Catch _winAppExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ThemeOk")
            Throw
        Catch ex As Exception
            ' Any COM or cast failure while reading the theme is wrapped with the ThemeOk number;
            ' Test's outer catch then rethrows it unchanged because it is already a
            ' WindowsApplicationException.
            Dim _winAppExc As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isThemeOk du point : " & Me.GetType.ToString, ex)
            _winAppExc.ErrorNumber = enuExceptionNumber.AU4x4804_ThemeOk_Error
            Trace.TraceError("Error : " & _winAppExc.ToString())
            Trace.TraceError("Error : " & _winAppExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "ThemeOk")
            Throw _winAppExc
        End Try
    End Function

#End Region

#End Region

End Class
