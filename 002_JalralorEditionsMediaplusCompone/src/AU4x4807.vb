' Runs one Excel exercise through the lifecycle that the base Manager drives. PreInit checks the
' host application and saves the user's settings. Init copies the exercise workbook into the
' working folder and opens it, and InitComplete tags every sheet with a JALRALOR custom property
' and saves. PreTest checks the environment, Test grades the exported MHT file, and TestComplete
' closes files and restores the settings that PreInit held in pioUserParameters. Every phase uses
' the same error pattern: WindowsApplicationException passes through unchanged, and anything else
' is wrapped with a phase-specific number from enuExceptionNumber.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My
Imports System.Windows.Forms
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Office = Microsoft.Office.Core
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Every public phase except Test ends by returning the base implementation's result once its own
''' checks pass. Test instead builds its own Ok ready state on every graded path.
''' </summary>
Friend Class AU4x4807
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

    'Contient les informations propres à l'utilisateur avant la réalisation de l'exercice.
    Private pioUserParameters As Tools.UserParameters

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths directly. Every path used in this class goes through this
    ''' property: SourceFilePath, PersonalFolder, TemplateFolder and the working folder obtained as
    ''' Paths(Resources).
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

#Region " Public methods "

    ''' <summary>
    ''' The application check runs first, and its state is returned unchanged if it is not Ok. Only
    ''' when it passes do the shared startup tasks run for the process named in Resources, followed
    ''' by the capture of the user's parameters from the source path, before the method defers to
    ''' the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Condition qui détermine si le(s) bon(s) logiciel(s) sont ouverts.
            Dim roReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' FinTrace is called here because an early return skips the trace call at the end of
            ' the method; every early return below repeats this pairing.
            If roReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return roReadyState
            End If

            ' The parameters captured just after this call are stored in pioUserParameters, which
            ' TestComplete passes to RestoreParamUser. This is the only place that field is
            ' assigned.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Cette condition sauvegarde les paramètres utilisateurs

            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin's own type are rethrown as they are, so their
            ' existing error number is kept; only the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number and logged through
            ' Trace before being thrown. The same pattern is repeated in every method below with
            ' that method's own number.
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
             Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_PreInit_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw roWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise's first source file from SourceFilePath into the working folder under
    ''' its destination name. It then opens that copy in Excel, hides comment indicators, maximizes
    ''' the window and runs the shared final tasks with the source path and the exercise folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration de la variable Excel
        Dim oWorkbookMht As ExcelInterop.Workbook = Nothing
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Copie le fichier Excel dans le dossier de travail utilisateur
            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Test, isFileExist and TestComplete all build their paths from the same
            ' Paths(Resources) folder. The file copied here therefore lands where the later phases
            ' look.
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' One FileInfos pairs the source and destination names read from resources. It is the
            ' only entry added to FileInfosList before the copy.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must complete before the Open below, which reads the file from the
            ' destination folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' The full path is rebuilt from DestinationFolder and the same destination name, so
            ' Excel opens the copy rather than the source file.
            oWorkbookMht = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            oWorkbookMht.Activate()

            ' DisplayCommentIndicator is an Excel Application setting, so it applies to the whole
            ' Excel session and not just this workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = ExcelInterop.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkbookMht Is Nothing Then
                ' Activate above has made this workbook's window the ActiveWindow, so the maximize
                ' applies to it.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' The exercise folder is combined from PersonalFolder and JalralorExerciseFolder
            ' and passed with the source path to the shared final tasks.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_Init_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw roWinAppEx
        Finally

            'Libérer les variables
            oWorkbookMht = Nothing
            ' Clearing the locals in Finally drops this method's references to the Excel objects
            ' on both the success and failure paths. The workbook itself stays open in Excel.
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init result is reached only when no exception occurred in the Try block.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds an empty-valued custom property named JALRALOR to every sheet of the active workbook,
    ''' then saves the workbook in place. EntireExport later returns True for any graded file in
    ''' which a sheet still carries this property.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oShtInit As ExcelInterop.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Condition pour savoir le nombre de feuilles de calcul
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' Excel collections are 1-based, so the loop runs from 1 to Count. With three
                ' sheets, for example, each sheet gets one JALRALOR property before the single
                ' Save. When no workbook is open at all, tagging and saving are skipped and the
                ' base result is returned.
                For i As Integer = 1 To My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Count
                    oShtInit = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(i), ExcelInterop.Worksheet)
                    'Ajout de la propriété personnalisée
                    oShtInit.CustomProperties.Add("JALRALOR", "")
                Next
                'Sauvegarde du fichier
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                              Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_InitComplete_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw roWinAppEx
        Finally
            'Libérer la variable des objets excel
            oShtInit = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    'Fonction en charge de vérifier que le logiciel Excel est reconnu par Mediaplus.
    'Par la suite, cette fonction doit activer le logiciel
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Déclaration de la variable Excel
        Dim oWorkbookMht As ExcelInterop.Workbook = Nothing

        ' Runs its gates in order: the shared pre-test tasks, then activating Excel, the edit-mode
        ' check and the working-file check. The first state that is not Ok is returned without
        ' running the later gates.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Condition qui vérifie que le logiciel Excel est ouvert.
            Dim roReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If roReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If
            'Activation du logiciel Excel
            My.Component.ApplicationManager.Activate()

            'Condition qui positionne le résultat ready state en fonction du mode
            roReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If roReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If

            'Verifier si les fichiers MHT existent dans le dossier de travail
            roReadyState = isFileExist(Resources)
            ' isFileExist stops the test with a start-again dialog when both destination files 2
            ' and 3 exist together.
            If roReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return roReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_PreTest_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw roWinAppEx
        Finally
            oWorkbookMht = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exported file and reports the outcome only through result. Every graded path,
    ''' pass or fail, returns an Ok ready state, and only an exception signals that the check itself
    ''' failed. Checks run in a fixed order: no file (A), whole-workbook export (B), wrong sheet
    ''' (D), wrong content (C). The first check that fails sets Score to 0 and its message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' bOpened records whether this method opened the workbook itself. Only such a workbook is
        ' closed again; one the user already had open is left open.
        Dim bOpened As Boolean = False
        Dim oWorkbookMht As ExcelInterop.Workbook = Nothing

        'Initialisation du résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Afficher le label approprié en fonction des cas
            If System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2")))) = False _
                                And System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3")))) = False Then
                ' Reached only when neither destination file 2 nor 3 exists on disk. VB's And
                ' evaluates both File.Exists calls before deciding.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Attribution du premier classeur -MHT
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                ' Both FullName and the expected path are lower-cased, so a difference in letter
                ' case still matches. The first open workbook that matches either file is the one
                ' graded.
                If My.Component.ApplicationManager.Application.Workbooks(i).FullName.ToLower = Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))).ToLower Or _
                   My.Component.ApplicationManager.Application.Workbooks(i).FullName.ToLower = Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3"))).ToLower Then
                    oWorkbookMht = My.Component.ApplicationManager.Application.Workbooks(i)
                    Exit For
                End If
            Next

            'Ouverture du premier classeur déjà doivent exister
            If oWorkbookMht Is Nothing And System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2")))) Then
                ' Runs only when no open workbook matched. File 2 is tried before file 3, so if
                ' both exist on disk and neither is open, file 2 is graded. For example, if only
                ' file 3 exists and nothing is open, this block is skipped and the next one opens
                ' file 3 and sets bOpened.
                oWorkbookMht = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))))
                bOpened = True
            End If

            'Ouverture du deuxième classeur déjà doivent exister
            If oWorkbookMht Is Nothing And System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3")))) Then
                oWorkbookMht = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3"))))
                bOpened = True
            End If

            'Verification du type d'export
            If EntireExport(oWorkbookMht) = True Then
                ' Closing without saving changed on the file
                If bOpened Then
                    ' Closed before returning, so a workbook opened only for grading does not stay
                    ' open. The same close precedes every return that follows.
                    oWorkbookMht.Close()
                End If
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verifier que seulement la feuille 1 a été exportée
            If ExportSheet1(oWorkbookMht) = False Then
                ' Closing without saving changed on the file
                If bOpened Then
                    oWorkbookMht.Close()
                End If
                ' ExportSheet1 is False when, with no hyperlink in Z100, sheet 1's A1 text matches
                ' Var_TextA1Sheet2 or Var_TextA1Sheet3.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier le résultat obtenu
            If ResultExportOK(oWorkbookMht) = False Then
                ' Closing without saving changed on the file
                If bOpened Then
                    oWorkbookMht.Close()
                End If
                ' ResultExportOK is False when the cell content check fails or when the first
                ' sheet's name differs from Var_NameSheetMht.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Closing without saving changed on the file
            If bOpened Then
                oWorkbookMht.Close()
            End If
            ' Full marks are given only when all three checks pass. The message comes from the
            ' HtmlWellDone property rather than a keyed string.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_Test_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw roWinAppEx
        Finally
            oWorkbookMht = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Ends the exercise by running the shared checks, then the edit-mode check, then closing the
    ''' working file and other files. It then restores the parameters saved in PreInit and finally
    ''' closes every file in the working and template folders, returning at the first step whose
    ''' state is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Cette condition vérifie que l'exercice n'a pas été lancé au moins une fois...
            Dim poReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            'Si la condition n'a pas lieu, on ferme tous les fichiers présent dans les dossiers Jalralor
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing all files in the Jalralor
                ' folders. A non-Ok result from that close is returned in its place; otherwise the
                ' original None state is returned. Any other non-Ok state is returned without
                ' closing anything.
                If poReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim poReadyStateClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If poReadyStateClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return poReadyStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

            'Vérifier que le logiciel Excel est dans le mode édition.
            poReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

            'Fermeture du fichier de travail.
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            'Fermeture des autres fichiers qui ne sont pas gérés par Mediaplus
            'Si d'autres fichiers sont ouverts, cette fonction parvient à les fermer et sauvegarder s'il y a lieu.
            poReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

            'Restauration des anciens paramètres utilisateurs
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Runs after the parameters are restored, so the folders are closed last. Its state
            ' replaces the base result only when it is not Ok.
            poReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If poReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_TestComplete_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw roWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Functions"

    'Cette fonction vérifie le type d'export utilisé pour l'enregistrer en MHT
    'Le type d'export doit être tout le classeur
    Private Function EntireExport(ByVal oWorkbookMht As ExcelInterop.Workbook) As Boolean

        ' Returns True at the first sheet found carrying a property named JALRALOR. Otherwise it
        ' returns True when the workbook has more than one sheet, and False only for a single
        ' untagged sheet. For example, a one-sheet file with no custom properties gives False,
        ' while a two-sheet file gives True even without the tag.
        TraceHelp.DebutTrace(Me.GetType.ToString, "EntireExport")

        Try

            'On boucle sur le nombre de feuilles de calcul
            For i As Integer = 1 To oWorkbookMht.Sheets.Count
                'Boucle sur le nombre de propriétés des feuilles de calcul
                For j As Integer = 1 To CType(oWorkbookMht.Sheets.Item(i), ExcelInterop.Worksheet).CustomProperties.Count
                    ' Any sheet carrying the JALRALOR property set in InitComplete counts as a
                    ' whole-workbook export, so the first match returns True.
                    If CType(oWorkbookMht.Sheets(i), ExcelInterop.Worksheet).CustomProperties(j).Name = "JALRALOR" Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "EntireExport", "True")
                        'Des propriétés personnalisées existent pour le type d'export de toute la feuille de calcul
                        Return True
                    End If
                Next
            Next

            'Vérification si le fichier est composé de plusieurs feuilles de calcul
            'Cela confirmerait que le type d'export est pour tout le classeur
            If oWorkbookMht.Sheets.Count > 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "EntireExport", "True")
                'Le fichier est composé de plusieurs feuilles de calcul
                Return True
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "EntireExport")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction EntireExport du point : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_EntireExport_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "EntireExport")
            Throw roWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "EntireExport", "False")
        Return False
    End Function

    'Cette fonction vérifie si seulement la feuille souhaitée à été exporté
    'Seulement la feuille 1 doit avoir été exportée
    Private Function ExportSheet1(ByVal oWorkbookMht As ExcelInterop.Workbook) As Boolean
        ' Looks only at sheet 1. When cell Z100 has no hyperlinks, an A1 text equal, ignoring
        ' case, to Var_TextA1Sheet2 or Var_TextA1Sheet3 makes it return False. When Z100 holds any
        ' hyperlink, both A1 checks are skipped and the result is True.
        TraceHelp.DebutTrace(Me.GetType.ToString, "ExportSheet1")

        Try
            'Vérification si les autres feuilles n'ont pas été exportées
            If CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Range("Z100").Hyperlinks.Count = 0 Then
                ' Range.Text is the cell's displayed text, so the comparison follows the cell's
                ' formatting rather than its underlying value.
                If CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Range("A1").Text.ToString.ToLower = Resources.GetStringValue("Var_TextA1Sheet2").ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ExportSheet1", "False")
                    Return False
                End If

                If CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Range("A1").Text.ToString.ToLower = Resources.GetStringValue("Var_TextA1Sheet3").ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ExportSheet1", "False")
                    Return False
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ExportSheet1")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ExportSheet1 du point : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_ExportSheet1_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ExportSheet1")
            Throw roWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ExportSheet1", "True")
        Return True
    End Function

    'Cette fonction vérifie le résultat finale de l'export
    Private Function ResultExportOK(ByVal oWorkbookMht As ExcelInterop.Workbook) As Boolean
        ' Also uses sheet 1 only. With no hyperlinks in Z100, the check fails only if neither B3
        ' nor I10 displays exactly 1, so one of them is enough: B3 showing 1 with I10 showing 0
        ' passes, but a cell formatted to show 1.00 does not count. The sheet name check then
        ' applies in every case and ignores letter case.
        TraceHelp.DebutTrace(Me.GetType.ToString, "ResultExportOK")

        Try
            'Vérification si sheet est présent ou pas en retour
            If CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Range("Z100").Hyperlinks.Count = 0 Then
                If CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Range("B3").Text.ToString() <> "1" And CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Range("I10").Text.ToString <> "1" Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ResultExportOK", "False")
                    Return False
                End If
            End If

            'Vérifier si on a exporté le nom de sheet ou pas
            If CType(oWorkbookMht.Sheets(1), ExcelInterop.Worksheet).Name.ToLower <> Resources.GetStringValue("Var_NameSheetMht").ToLower Then
                TraceHelp.FinTrace(Me.GetType.ToString, "ResultExportOK", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultExportOK")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultExportOK du point : " & Me.GetType.ToString, ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_ResultExportOK_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ResultExportOK")
            Throw roWinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ResultExportOK", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning message box only when destination files 2 and
    ''' 3 both exist in the working folder. Any other combination, including neither file, returns
    ''' Ok, which leaves the no-file case to Test's message A.
    ''' </summary>
    Private Function isFileExist(ByVal oResources As V1.ResourceManager) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim roMessageBoxContent As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString, "isFileExist")

        Try

            If System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2")))) = True _
                                And System.IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3")))) = True Then
                With roMessageBoxContent
                    .Message = oResources.GetStringValue("General_Message_D")
                    .Title = oResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "isFileExist", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, roMessageBoxContent)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isFileExist")
            Throw
        Catch ex As Exception
            Dim roWinAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de listes dans une feuille", ex)
            roWinAppEx.ErrorNumber = enuExceptionNumber.AU4x4807_isFileExist_Error
            Trace.TraceError("Error : " & roWinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isFileExist")
            Throw roWinAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "isFileExist", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

    ''' <summary>
    ''' Each phase and helper has its own number, which is assigned to ErrorNumber on the wrapped
    ''' exception, so a logged error identifies the method that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4807_PreInit_Error = 2005661
        AU4x4807_Init_Error = 2005662
        AU4x4807_InitComplete_Error = 2005663
        AU4x4807_PreTest_Error = 2005664
        AU4x4807_Test_Error = 2005665
        AU4x4807_TestComplete_Error = 2005666
        AU4x4807_EntireExport_Error = 2005667
        AU4x4807_ExportSheet1_Error = 2005668
        AU4x4807_ResultExportOK_Error = 2005669
        AU4x4807_isFileExist_Error = 2005836
    End Enum

End Class
