' Grades one PowerPoint exercise about saving a custom theme, running as a plugin unit through the
' base manager's phases in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete.
' PreInit checks the application and saves its settings in pioUserParameters. Init copies and
' opens the exercise file, and TestComplete restores those settings and closes everything.
' InitComplete deletes any theme file already in the themes folder, so that Test only finds a file
' created during the exercise. Test then applies that file to a new blank presentation and has
' Theme compare its colours and fonts with fixed tables.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports C = Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core

''' <summary>
''' Each phase override follows the same pattern: it opens a trace, returns early with a non-Ok
''' ReadyState from a helper check, and passes a WindowsApplicationException through unchanged. Any
''' other exception is wrapped with the phase's number from enuExceptionNumber. Only when every step
''' succeeds does it return the base class result.
''' </summary>
Friend Class AU2x4503
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Variables privees"
    ''' <summary>Enumeration des exceptions pour cette unité d'affectation.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ' Unite d'affection : 2031800 - 2031899
        AU2x4503_PreInit_Error = 2031800
        AU2x4503_Init_Error = 2031801
        AU2x4503_InitComplete_Error = 2031802
        AU2x4503_PreTest_Error = 2031803
        AU2x4503_Test_Error = 2031804
        AU2x4503_TestComplete_Error = 2031805
        AU2x4503_Theme_Error = 2031806
    End Enum
    ''' <summary>
    ''' Filled by PreInit and read again by Init and TestComplete. The restore calls in TestComplete
    ''' therefore depend on PreInit having run first on the same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Built from the same resource key in both InitComplete and Test, so both phases point at the
    ''' same theme file path.
    ''' </summary>
    Private sThemeFile As String
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Reads and writes pioPaths and hides the base member of the same name. Every
    ''' Paths(Resources), FullTemplatePath and FullThemesPath call in this class goes through it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region " Méthodes "
#Region "Pre initialisation"
    ''' <summary>
    ''' The installation check comes first, because the later steps drive the application. The
    ''' template folder is emptied only once that check passes, and before the dialog-box check.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType]().ToString, "PreInit")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Verification que PowerPoint est installe
            oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Any non-Ok state is returned as is, and the remaining pre-initialisation steps are
            ' skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreInit")
                Return oReadyState
            End If

            ' Suppression des fichiers du dossier Template
            EmptyTheFolder(Paths.FullTemplatePath(Resources))

            ' verification que les boites de dialogues sont fermées            
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            ' A dialog still open stops the phase here, before the common tasks and the settings
            ' snapshot. pioUserParameters then stays unset for this run.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreInit")
                Return oReadyState
            End If

            ' Tache(s) commune(s) a toutes les unites d'affectation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            ' Sauvegarde des parametres de lecture du logiciel
            pioUserParameters = My.Component.PreInit.SaveParamApplication(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Unexpected failures are wrapped so the caller always gets a
            ' WindowsApplicationException carrying AU2x4503_PreInit_Error, with the original as
            ' inner exception.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType]().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace([GetType]().ToString, "PreInit")
        ' Only reached when every check returned Ok. The base class then decides the final ready
        ' state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Copies the source exercise file into the working folder under its destination name, opens it
    ''' and maximises its window. It then saves the presentation settings and runs the shared final
    ''' tasks with the same pioUserParameters.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFilesInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oRechFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace([GetType]().ToString, "Init")
        Try
            ' Predefinition des variables de copie
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' One folder pair with a single file entry. Source and destination names both come
            ' from resource keys, so the same destination name is used again when opening the file
            ' here and when locating it in PreTest.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            oFilesInfos = New Client.Plugin.Base.Component.FileInfos(CType(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFilesInfos)

            ' Copie des fichiers
            FileSystem.FileCopy(oFolderInfos)

            ' Option d'affichage
            My.Component.ApplicationManager.Application.Activate()

            ' Ouverture du fichier
            oPres = My.Component.ApplicationManager.Application.Presentations.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' Maximising only runs when Open returned a presentation. ActiveWindow is expected to
            ' belong to the file just opened.
            If Not oPres Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            ' Sauvegarde des parametres de lecture du document
            My.Component.Init.SaveParamPresentation(pioUserParameters)


            ' Taches de dernier nettoyage
            My.Component.Init.FinalTasks(Resources, Paths, pioUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType]().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "Init")
            Throw newEx
        Finally
            oFolderInfos = Nothing
            oFilesInfos = Nothing
            oRechFolderInfos = Nothing
            oPres = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString, "Init")
        ' Locals are released in Finally on every path. The base Init result is returned only
        ' after a successful run.
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Prepares the opened exercise for the user: normal view on slide 1, removal of any earlier
    ''' theme file, then a save.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType]().ToString, "InitComplete")
        Try
            ' With no open presentation, everything here is skipped and the base result is
            ' returned without error.
            If My.Component.ApplicationManager.Application.Presentations.Count > 0 Then
                ' Initialisation du pres_active
                With My.Component.ApplicationManager.Application
                    My.Component.InitComplete.CommonTasks(.ActivePresentation)

                    ' Switches to normal view and selects slide 1. The True flag is passed on to
                    ' the helper as given.
                    My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

                    ' Same path as in Test: the themes folder combined with the Var_ThemeFile
                    ' name. Deleting it here means a file from an earlier attempt cannot satisfy
                    ' the existence check in Test.
                    sThemeFile = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullThemesPath(Resources), CType(Resources, V1.ResourceManager).GetStringValue("Var_ThemeFile")))
                    If System.IO.File.Exists(sThemeFile) Then
                        ' Attributes are reset to Normal first, since File.Delete refuses a
                        ' read-only file.
                        System.IO.File.SetAttributes(sThemeFile, IO.FileAttributes.Normal)
                        System.IO.File.Delete(sThemeFile)
                    End If

                    ' Runs the built-in FileSave command in the application, so the active
                    ' presentation is saved as the user would save it.
                    .CommandBars.ExecuteMso("FileSave")
                End With

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType]().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace([GetType]().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs the gates in order and stops at the first non-Ok state. The checks are: no open
    ''' dialogs, the working file can be found, it is the active presentation, its tag matches, it
    ''' has 5 slides and it has 2 designs.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        TraceHelp.DebutTrace([GetType]().ToString, "PreTest")
        Try
            ' Verif qu'aucune boite de dialogue soit active
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreTest")
                Return oReadyState
            End If

            ' Creation et recuperation de l'objet oPres 
            My.Component.ApplicationManager.Activate()
            ' The full path is built from the working folder and the same destination name used by
            ' Init. oPres starts as Nothing and is then handed to each later check.
            oReadyState = My.Component.PreTest.GetPresentation(Resources, oPres, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), CType(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreTest")
                Return oReadyState
            End If

            ' Verif que la presentation soit la presentation active de PowerPoint
            oReadyState = My.Component.PreTest.IsPresentationActive(Resources, oPres)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérification que le 1er document soit pertinent
            oReadyState = My.Component.PreTest.TagOk(Resources, oPres)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification qu'il n'y a que 5 diapos
            oReadyState = My.Component.PreTest.SlidesOk(Resources, oPres, 5)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification qu'il n'y a que 2 designs
            oReadyState = My.Component.PreTest.NumberDesignsOk(Resources, oPres, 2)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType]().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "PreTest")
            Throw newEx
        Finally
            oPres = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Scores the exercise: 0 with a specific message for the first failed condition, 100 with the
    ''' well-done message when all pass. The returned ReadyState is Ok in every scoring case; only
    ''' exceptions signal a failed run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim ooPres As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
        Dim bColorTheme As Boolean = False
        Dim bFontTheme As Boolean = False
        TraceHelp.DebutTrace([GetType]().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' Test reads the designs from whatever presentation is active now, the one PreTest
        ' checked.
        oPres = My.Component.ApplicationManager.Application.ActivePresentation

        ' On recupere le chemin du fichier
        Try
            ' The theme file must exist in the themes folder under the configured name. Otherwise
            ' Html_Response_A is given with score 0.
            sThemeFile = System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.FullThemesPath(Resources), CType(Resources, V1.ResourceManager).GetStringValue("Var_ThemeFile")))
            If Not System.IO.File.Exists(sThemeFile) Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace([GetType]().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Verif du nom des designs
            If (oPres.Designs(1).Name.ToLower = CType(Resources, V1.ResourceManager).GetStringValue("Var_Master1").ToLower And oPres.Designs(2).Name.ToLower = CType(Resources, V1.ResourceManager).GetStringValue("Var_Master2").ToLower) Or (oPres.Designs(2).Name.ToLower = CType(Resources, V1.ResourceManager).GetStringValue("Var_Master1").ToLower And oPres.Designs(1).Name.ToLower = CType(Resources, V1.ResourceManager).GetStringValue("Var_Master2").ToLower) Then
            Else
                ' Reached when the two design names do not match the two expected names. The
                ' comparison ignores case and accepts either order, so Designs(1)=Var_Master2 with
                ' Designs(2)=Var_Master1 also passes.
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_F")
                TraceHelp.FinTrace([GetType]().ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A new presentation (msoTrue gives it a window) receives the theme. Inspecting it
            ' this way leaves the user's exercise file unchanged.
            ooPres = My.Component.ApplicationManager.Application.Presentations.Add(MsoTriState.msoTrue)
            Try
                ' ApplyTheme failing, for instance because the saved file is not a usable theme,
                ' counts as a wrong answer (Html_Response_B), not an error. The scratch
                ' presentation is closed before returning.
                ooPres.ApplyTheme(sThemeFile)
            Catch ex As Exception
                ooPres.Close()
                result.Score = 0
                Trace.TraceError("Error : " & ex.ToString)
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace([GetType]().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            Try
                ' Theme sets the two flags through ByRef. Both start False, so a flag Theme leaves
                ' untouched reads as failed.
                Theme(ooPres.SlideMaster.Theme, bColorTheme, bFontTheme)
            Catch
                ' The scratch presentation is closed before the exception moves on. Theme already
                ' wraps its errors as WindowsApplicationException, so the outer catch rethrows
                ' them unchanged.
                ooPres.Close()
                Throw
            End Try
            ' Colours are checked before fonts, so a file wrong in both reports only
            ' Html_Response_C.
            If Not bColorTheme Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace([GetType]().ToString, "Test", "Html_Response_C")
                ooPres.Close()
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not bFontTheme Then
                result.Score = 0
                result.Message = CType(Resources, V1.ResourceManager).GetStringValue("Html_Response_D")
                TraceHelp.FinTrace([GetType]().ToString, "Test", "Html_Response_D")
                ooPres.Close()
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Every check passed. The scratch presentation is closed before the full score is set.
            ooPres.Close()
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & [GetType]().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "Test")
            Throw newEx
        Finally
            ' Only the references are cleared here. Each exit path above closes ooPres itself
            ' where it was created.
            oPres = Nothing
            ooPres = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Undoes what PreInit and Init set up: presentation settings, the working file, other opened
    ''' files, application settings and the unit's folders. Each helper returning non-Ok stops the
    ''' phase. The application is then quit if the tested file was not opened from it.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType]().ToString, "TestComplete")
        Try
            ' Verif qu'aucune boite de dialogue soit active
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Checks that no dialog is open. The state it returns decides whether the restore
            ' sequence below runs.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On None, an attempt is made to close every file in the working and
                ' template folders. If that cleanup itself fails, its state is returned;
                ' otherwise the original None is still returned and the restore steps below
                ' do not run.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' Cleanup covers the working folder and the template folder, the same one
                    ' PreInit emptied.
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
                    If oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration des parametres du doc
            My.Component.TestComplete.RestoreParamPresentation(pioUserParameters)
            ' Presentation settings are restored before the working file is closed, since they
            ' apply to that open document.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' fermeture des fichiers jalralor autre que les documents à analyser
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
                Return oReadyState
            End If


            ' Restauration des parametres de l'application
            My.Component.TestComplete.RestoreParamApplication(pioUserParameters)

            ' Suppression des fichiers Jalralor
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.FullTemplatePath(Resources), Resources)
            ' Application settings were restored before this point, so a failure here still leaves
            ' them back as PreInit found them.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
                Return oReadyState
            End If

            ' Si le fichier a tester n'a pas été ouvert à partir office on referme l'appli
            My.Component.TestComplete.QuitAppForHiddenPresentation()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType]().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace([GetType]().ToString, "TestComplete")
        ' Reached only after every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Theme"
    ''' <summary>
    ''' Sets bColorScheme and bThemeFontScheme from a fixed comparison. A colour mismatch returns at
    ''' once with bColorScheme False and leaves bThemeFontScheme as the caller set it. A font
    ''' mismatch returns with bColorScheme True and bThemeFontScheme False.
    ''' </summary>
    Public Sub Theme(ByVal oTheme As Microsoft.Office.Core.OfficeTheme, ByRef bColorScheme As Boolean, ByRef bThemeFontScheme As Boolean)
        ' Expected values in the order of the theme colour indices 1 to 12. The 12 entries match
        ' the 0 to 11 loop below, and the major and minor font tables hold 3 entries each for the
        ' three font-language slots.
        Dim tColorScheme() As Integer = {0, 16777215, 3160910, 13233915, 3056368, 5137573, 8424373, 7182531, 7640481, 2717121, 2039725, 3130623}
        Dim tFontSchemeMajor() As String = {"Century Gothic", "", ""}
        Dim tFontSchemeMinor() As String = {"Century Gothic", "", ""}

        TraceHelp.DebutTrace([GetType]().ToString, "Theme")
        Try
            For i As Integer = 0 To 11
                ' The Office enums start at 1, so i+1 is used. For example, i=0 compares
                ' Colors(1).RGB with tColorScheme(0), and i=11 compares Colors(12) with
                ' tColorScheme(11). The first difference ends the check.
                If oTheme.ThemeColorScheme.Colors(CType(i + 1, Microsoft.Office.Core.MsoThemeColorSchemeIndex)).RGB <> tColorScheme(i) Then
                    Trace.TraceInformation("Couleur thème : " & False)
                    bColorScheme = False
                    Return
                End If
            Next
            ' Set only after all 12 colours matched, before any font is looked at.
            bColorScheme = True

            For i As Integer = 0 To 2
                ' Major font names for language indices 1 to 3 are compared exactly
                ' (case-sensitive) with tFontSchemeMajor. The first mismatch sets the font flag
                ' False and returns.
                If oTheme.ThemeFontScheme.MajorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> tFontSchemeMajor(i) Then
                    Trace.TraceInformation("Police thème : " & False)
                    bThemeFontScheme = False
                    Return
                End If
            Next

            For i As Integer = 0 To 2
                ' The minor fonts get the same exact comparison against tFontSchemeMinor, so both
                ' the heading and body fonts must match before the flag becomes True.
                If oTheme.ThemeFontScheme.MinorFont.Item(CType(i + 1, Microsoft.Office.Core.MsoFontLanguageIndex)).Name <> tFontSchemeMinor(i) Then
                    Trace.TraceInformation("Police thème : " & False)
                    bThemeFontScheme = False
                    Return
                End If
            Next
            bThemeFontScheme = True
            TraceHelp.FinTrace([GetType]().ToString, "Theme")
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString, "Theme")
            Throw
        Catch ex As Exception
            ' Any COM or other failure while reading the theme is wrapped with
            ' AU2x4503_Theme_Error. Test then sees it as a WindowsApplicationException and
            ' rethrows it after closing its scratch presentation.
            Dim newEx As New WindowsApplicationException(String.Concat(New String() {"Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools"}), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x4503_Theme_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace([GetType]().ToString, "Theme")
            Throw newEx
        End Try
    End Sub
#End Region
#End Region

End Class
