' Grades one Excel exercise through a chain of stage overrides. PreInit checks Office and saves
' the user's environment. Init copies the exercise workbook to the working folder and opens it,
' and InitComplete saves it. PreTest checks that the workbook is in a testable shape, Test
' inspects two formulas on the second sheet, and TestComplete closes files and restores the
' environment. Each stage stops early with any helper ReadyState other than Ok. The user
' parameters saved in PreInit are kept in a field and restored in TestComplete, so both must run
' on one instance in that order.
Imports System.IO
Imports Jalralor.Editions.Common
Imports Office = Microsoft.Office.Core
Imports Word = Microsoft.Office.Interop.Excel
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
''' <summary>
''' The stages depend on state left by earlier ones. Test grades whatever workbook Excel reports as
''' active, which Init activated. TestComplete hands back the parameters PreInit stored in
''' pioUserParameters.
''' </summary>
Friend Class AU4x4705
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Snapshot returned by SaveParamUser in PreInit and passed unchanged to RestoreParamUser in
    ''' TestComplete. It stays Nothing if PreInit returned early or threw before that call, and
    ''' TestComplete then passes Nothing on.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Wraps the pioPaths field. This class only reads it, through SourceFilePath, Item,
    ''' PersonalFolder and TemplateFolder, and every stage except Test dereferences it, so it must
    ''' hold a value before PreInit runs.
    ''' </summary>
    Protected Property Paths As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property



    'Etat se configuration, on vérifie l'appllication. On renseigne les différents
    '  attributs de la classe. On démarre la conservation du Layout et des paramètres
    ' de l'utilisateur si nécessaire.
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit of this method calls FinTrace with the same method name: the early return,
        ' both catch blocks and the normal end. This keeps begin and end traces paired, so any new
        ' return path needs its own FinTrace.
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Compatibilité avec la version d'office
            Dim oReadyState As AssignedUnit.ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state returns before the application is started and before the user's
            ' parameters are saved, so pioUserParameters is not filled in on this path.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Démarre l'application et termine les processus inutiles
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Enregistre l'environnement de l'utilisateur (layout et registre)
            pioUserParameters = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A bare Throw rethrows an exception that is already a WindowsApplicationException as
            ' it is, with its stack trace and error number. It is therefore never wrapped a second
            ' time by this stage.
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception. It is tagged
            ' with this stage's number from enuExceptionNumber and logged through Trace.TraceError
            ' before being thrown; every stage below repeats this pattern with its own number.
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_PreInit_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw ioException

        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base implementation decides the final state only when all the local steps succeeded.
        ' The early return above bypasses it entirely.
        Return MyBase.PreInit()
    End Function

    'Etat se configuration, on ouvre le fichier de l'exercice.
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oWorkBook As Word.Workbook = Nothing
        Dim ioFileinfos As Client.Plugin.Base.Component.FileInfos
        Dim ioFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")


        ' The copy goes from the exercise source folder to the working folder that Paths.Item
        ' computes from the resources. The key File_DestinationName_1 later opens this copy here,
        ' and PreTest uses it to find the copy again.
        Try
            'Copie du fichier de l'exercice vers le répertoire de travail
            ioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ioFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Me.Paths.Item(Me.Resources)
            ' FileInfos pairs a source file name with a destination file name, both read from
            ' resources, so the copy in the working folder can carry a different name from the
            ' source.
            ioFileinfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileinfos)
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            'On ouvre le document Office
            oWorkBook = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(ioFolderInfos.DestinationFolder, Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the freshly opened copy makes it Excel's ActiveWorkbook. InitComplete
            ' saves that workbook, and Test grades it.
            oWorkBook.Activate()


            '---------------------------------------------------------------------------------
            'Personnalisation de l’affichage des commentaires-------------------------------
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not oWorkBook Is Nothing Then
                'On maximise Excel
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Fermeture de tous les documents Excel ouverts en dehors du répertoire de travail de la leçon.
            'Sauvegarde du Layout et du registre Microsoft Office Excel 2007.
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_Init_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw ioException
        Finally
            ' Clearing these locals only drops this method's references. The workbook itself
            ' remains open in Excel for the later stages.
            oWorkBook = Nothing
            ioFileinfos = Nothing
            ioFolderInfos = Nothing
        End Try


        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only when copying, opening and FinalTasks all completed without an exception.
        Return MyBase.Init()
    End Function

    'Etat initialisé. L'application est dans l'état initial de l'exercice et prête à l'emploi. 
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Enregistre le document pour écraser les fichiers de l'exercice
            If Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Save writes the active workbook to its own path, which after Init is normally
                ' the copy in the working folder rather than the source file. The Count check
                ' keeps ActiveWorkbook from being used when no workbook is open at all.
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_InitComplete_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ioException

        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' As in the other stages, the base result is returned only after the local work succeeded.
        Return MyBase.InitComplete()
    End Function

    'Testable. Vérifie la conformité des prérequis pour toutes les tâches
    ' propres à l’unité assignée avant le test
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim oWorkBook As Word.Workbook = Nothing
        Dim oReadyState As AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks below run in a fixed order, and the first state other than Ok is returned at
        ' once. Only the first failing check is ever reported, so reordering them changes which
        ' state the caller receives.
        Try

            'Démarre l'application et termine les processus inutiles
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On active la fenêtre de l'application
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

            ' Vérifie si l'application est en mode edition
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On récupère le classeur Excel utilisé
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.Item(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))))
            ' oWorkBook enters GetWorkBook as Nothing. The later checks use whatever value it
            ' holds afterwards. The path it is given is the working-folder copy built from the
            ' same resource key as in Init.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'PreTasks complémentaires------------------------------------------------------

            'Vérifie que les classeurs ne  sont pas cachés
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Unlike the other checks, IsWorkBookHide is given the destination file name rather
            ' than the workbook object.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifie si le document est actif
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On vérifie que le nombre de feuille du document est correct
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook)
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On vérifie que le nom de la première feuille du document est correct
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, 0)
            ' The trailing arguments are the sheet index and, for the comment checks, an A1 cell
            ' address. Changing the exercise layout means updating these literals together with
            ' the resources.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On vérifie que le commentaire de la feuille 2 cellule D8 est correct
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "D8")
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On vérifie que le commentaire de la feuille 3 cellule K84 est correct
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "K84")
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'On vérifie que le commentaire de la feuille 4 cellule G21 est correct
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 3, "G21")
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_PreTest_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ioException
        Finally
            ' Only the local reference is released, and the workbook stays open for Test.
            oWorkBook = Nothing
        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Returned only when every check above reported Ok.
        Return MyBase.PreTest()
    End Function

    'Etat de test. On vérifie le résultat du travail de l’étudiant. On affecte une note,
    ' et un message HTML à l’objet Result. La note doit être un nombre entier supérieur 
    ' à 0 et inférieur ou égal à 100. Le message est affiché par le fichier Result.xhtml
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWorkBook As Word.Workbook = Nothing
        Dim oSheet As Word.Worksheet = Nothing

        'Création de l'ojet Result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' The graded workbook is whichever one Excel reports as active, and Sheets(2) is the
        ' second sheet because Excel sheet indexes start at 1. These lines run before the Try and
        ' before DebutTrace, so an exception here is neither wrapped nor traced.
        oWorkBook = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook()
        oSheet = oWorkBook.Sheets(2)
        ' The second sheet is activated before it is inspected, and the same sheet object is
        ' handed to both cell checks.
        oSheet.Activate()
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' result is passed ByRef so each check can set Score to 0 and its own message. A False
            ' return still ends the stage with Ok, because a wrong answer is a graded outcome and
            ' not a stage failure. For example, B81 without a formula gives Score 0 with
            ' Html_Response_B, and B82 is then never examined.
            If checkCellB81content(result, oSheet) = False Then
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If checkCellB82content(result, oSheet) = False Then
                Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Maximum points
            result.Score = 100
            ' Reached only when both checks returned True. The score is therefore either 0, set by
            ' a check, or 100, set here.
            result.Message = Me.Resources.HtmlWellDone


        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_Test_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw ioException
        Finally
            ' Only the local references to the workbook and sheet are released. Excel keeps them
            ' open.
            oWorkBook = Nothing
            oSheet = Nothing
        End Try
        ' The end trace tagged Ok fires only on the full-marks path. The early returns above leave
        ' through Finally without an end trace.
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    'Etat de testé.
    '   Avant et après que l’étudiant ait modifié ou sauvegardé des données ou que son 
    '  résultat soit enregistré, on remet le Layout, le registre Microsoft Office Excel 2007,
    ' et on ferme tous les documents Excel ouverts en dehors du dossier de travail de 
    ' la leçon. Il est impératif d'avoir utilisé la classe "Test/TestComplete" avant 
    ' l'utilisation de ces tâches.

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim oReadyState As AssignedUnit.ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the files in the working and template folders are
                ' still closed before leaving. The None state is returned unless that closing
                ' itself fails, in which case the closing state is returned instead. Any other
                ' non-Ok state is returned without closing anything.
                If oReadyState.ReadyState = Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme tous les fichiers excel dans TestComplete
                    Dim oCloseReadyState As AssignedUnit.ReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Vérifie si l'application est en mode edition
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Me.Resources)
            ' IsInEditMode is shared with PreTest, so the same edit-mode condition blocks both
            ' stages.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'On ferme les documents Excel ouvert(P1)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'On ferme les documents Excel ouvert dans l'application
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The return value of CloseWorkingFile is ignored, while CloseOtherFiles can stop the
            ' stage here. That happens before the user's environment is restored, so the saved
            ' parameters are not applied on that path.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restaure l'environnement de l'étudiant(le layout et registre)
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'On ferme tous les fichiers Excel ouverts dans TestComplete
            oReadyState = Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.Item(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' RestoreParamUser has already run at this point. A non-Ok state from this final
            ' closing is therefore returned with the environment already restored.
            If oReadyState.ReadyState <> Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_TestComplete_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw ioException

        End Try

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every closing step and the restore completed.
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Checks the count formula in B81 of the given sheet. The cell must hold a formula that starts
    ''' with the Var_CountFunction resource and contains either Var_CountRange or Var_CountArea. Its
    ''' last argument must be the quoted Var_Town text or one of eight listed cells. Each failure
    ''' sets Score 0 and a distinct message (B, C, D or E) and returns False. Passing all the checks
    ''' leaves result untouched and returns True.
    ''' </summary>
    Private Function checkCellB81content(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As Word.Worksheet) As Boolean
        Dim sFormule As String = ""
        Dim oRange As Word.Range = Nothing
        Dim oCell As Word.Range = Nothing
        Dim bOK As Boolean = False

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "checkCellB81content")

        Try

            ' The address is fixed, so the check always reads B81 of whatever sheet the caller
            ' passed, here the second sheet.
            oRange = oSheet.Range("B81")

            'On vérifie que le contenu de la cellule a été modifé
            If Convert.ToBoolean(oRange.HasFormula) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB81content", "Html_Response_B")
                Return False
            End If
            ' Before comparing, the formula text is lowercased and every '+' and '$' is removed,
            ' and ';' becomes ','. The resource values are lowercased as well, so the comparisons
            ' ignore case, absolute markers and separator style. Example: "=+NB($B$42:$B$62;C46)"
            ' becomes "=nb(b42:b62,c46)". The leading '=' is kept, so the function prefix is
            ' compared from that sign onward.
            sFormule = oRange.Formula.ToString.Replace("+", "").Replace("$", "").Replace(";", ",").ToLower

            'On vérifie qu'une formule est utilisée avec la fonction NB
            If sFormule.StartsWith(Me.Resources.GetStringValue("Var_CountFunction").ToLower) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB81content", "Html_Response_C")
                Return False
            End If

            ' D is set only when neither the range resource nor the area resource appears anywhere
            ' in the normalized formula. Either one is enough, and its position inside the formula
            ' is not checked here.
            If (sFormule.Contains(Me.Resources.GetStringValue("Var_CountRange").ToLower) = False) And (sFormule.Contains(Me.Resources.GetStringValue("Var_CountArea").ToLower) = False) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB81content", "Html_Response_D")
                Return False
            End If

            'On vérifie que la valeur Doussard est prise en compte dans la formule
            If sFormule.EndsWith(Chr(34) & Me.Resources.GetStringValue("Var_Town").ToLower & Chr(34) & ")") Then bOK = True

            '******************
            'Problème avec la formule suivante = NB(B42:B62;C46)

            'On vérifie que la valeur Doussard est prise en compte dans la formule
            If bOK = False Then
                ' This runs when the formula does not end with the quoted town text and ')'. It
                ' then passes only if it ends with one of these eight cell references and ')'. For
                ' example "=nb(b42:b62,c46)" ends with "c46)" and passes, while one ending "c47)"
                ' falls through to Html_Response_E.
                Dim Etendue() As String = New String() {"C42", "C43", "C46", "C62", "C73", "C74", "C75", "C76"}
                ' UBound gives 7 here, so all eight addresses are tried, and the loop stops at the
                ' first match.
                For I As Integer = 0 To UBound(Etendue)
                    If sFormule.EndsWith(Etendue(I).ToLower & ")") Then
                        bOK = True
                        Exit For
                    End If
                Next
            End If
            '******************

            If bOK = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB81content", "Html_Response_E")
                Return False
            End If


        Catch ioException As Exceptions.WindowsApplicationException
            Throw

        Catch ex As Exception
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_checkCellB81content_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB81content")

            Throw ioException

        Finally
            oCell = Nothing
            oRange = Nothing
        End Try
        ' Only the passing path emits the end trace tagged True. The failure returns above tag it
        ' with their response key instead.
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB81content", "True")

        Return True
    End Function

    ''' <summary>
    ''' Checks the conditional sum formula in B82 with three positional tests on the normalized
    ''' text. It must start with the function and either range resource followed by ','. The next
    ''' argument must begin with the quoted town text or a listed cell. The formula must end with
    ''' "e33)", "e33:e77)" or the area resource and ')'. The messages F to J mark which step failed,
    ''' and each failure sets Score 0 and returns False.
    ''' </summary>
    Private Function checkCellB82content(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result, ByVal oSheet As Word.Worksheet) As Boolean
        Dim sFormule As String = ""
        Dim oRange As Word.Range = Nothing
        Dim oCell As Word.Range = Nothing
        Dim bOK As Boolean = False
        Dim sSumRange As String
        Dim sSumArea As String

        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "checkCellB82content")

        Try

            ' As in checkCellB81content, the address is fixed and read from the sheet passed in by
            ' Test.
            oRange = oSheet.Range("B82")

            'On vérifie que le contenu de la cellule a été modifé
            If Convert.ToBoolean(oRange.HasFormula) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content", "Html_Response_F")
                Return False
            End If
            ' Same normalization as for B81. For example "=+SOMME.SI($B$42:$B$62;C46;$E$33:$E$77)"
            ' becomes "=somme.si(b42:b62,c46,e33:e77)".
            sFormule = oRange.Formula.ToString.Replace("+", "").Replace("$", "").Replace(";", ",").ToLower

            'On vérifie qu'une formule est utilisée avec la fonction sOMME
            If sFormule.StartsWith(Me.Resources.GetStringValue("Var_SumFunction").ToLower) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content", "Html_Response_G")
                Return False
            End If

            ' As for B81, the range or the area resource may appear anywhere, and H is set only
            ' when both are absent.
            If (sFormule.Contains(Me.Resources.GetStringValue("Var_SumRange").ToLower) = False) And (sFormule.Contains(Me.Resources.GetStringValue("Var_SumArea").ToLower) = False) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content", "Html_Response_H")
                Return False
            End If

            'On vérifie que la valeur Doussard est prise en compte dans la formule
            sSumRange = Me.Resources.GetStringValue("Var_SumFunction").ToLower & "(" & Me.Resources.GetStringValue("Var_SumRange").ToLower & ","
            ' sSumRange and sSumArea are the lowercased function text, '(', one of the two range
            ' resources and ','. The first argument must therefore be exactly one of those ranges.
            ' A formula with the function text F and range R passes only if it starts F(R,
            ' followed by the quoted town text or by a listed cell.
            sSumArea = Me.Resources.GetStringValue("Var_SumFunction").ToLower & "(" & Me.Resources.GetStringValue("Var_SumArea").ToLower & ","
            If sFormule.StartsWith(sSumRange & Chr(34) & Me.Resources.GetStringValue("Var_Town").ToLower & Chr(34)) Or sFormule.StartsWith(sSumArea & Chr(34) & Me.Resources.GetStringValue("Var_Town").ToLower & Chr(34)) Then bOK = True

            '******************
            'Problème avec la formule suivante = NB(B42:B62;C46)

            'On vérifie que la valeur Doussard est prise en compte dans la formule
            If bOK = False Then
                ' Same eight cells as for B81. Here each must start the second argument rather
                ' than end the formula, so "…(r,c46,e33:e77)" passes this step for a range r.
                Dim Etendue() As String = New String() {"C42", "C43", "C46", "C62", "C73", "C74", "C75", "C76"}
                For I As Integer = 0 To UBound(Etendue)
                    ' A cell is accepted after either prefix. The two StartsWith tests mirror the
                    ' two alternatives checked above for the quoted town text.
                    If sFormule.StartsWith(sSumRange & Etendue(I).ToLower) Or sFormule.StartsWith(sSumArea & Etendue(I).ToLower) Then
                        bOK = True
                        Exit For
                    End If
                Next
            End If
            '******************

            If bOK = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content", "Html_Response_I")
                Return False
            End If

            '******************
            'Problème avec la formule suivante = sOMME(B42:B62)
            If sFormule.EndsWith("e33)") = False And sFormule.EndsWith("e33:e77)") = False And sFormule.EndsWith(Me.Resources.GetTypedStringValue("Var_SumArea").ToLower & ")") = False Then
                ' This branch is taken when the formula ends with none of "e33)", "e33:e77)" or
                ' the Var_SumArea value and ')'. For example "…,c46,e33:e77)" passes, while
                ' "…,c46,e34:e77)" gets Html_Response_J. Var_SumArea is read with
                ' GetTypedStringValue here, unlike the GetStringValue calls above.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_J")
                Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content", "Html_Response_J")
                Return False
            End If
            '******************

        Catch ioException As Exceptions.WindowsApplicationException
            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content")

            Throw

        Catch ex As Exception
            Dim ioException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            ioException.ErrorNumber = enuExceptionNumber.AU4x4705_checkCellB82content_Error
            Trace.TraceError("Error : " & ioException.ToString)

            Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content")

            Throw ioException

        Finally
            oCell = Nothing
            oRange = Nothing
        End Try
        ' Reached only after all five tests on B82 have passed.
        Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkCellB82content", "True")

        Return True
    End Function

    ''' <summary>
    ''' Each member becomes the ErrorNumber of the WindowsApplicationException wrapped in the method
    ''' with the matching name. Every stage and both cell checks therefore report a distinct number.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4705_PreInit_Error = 2005553
        AU4x4705_Init_Error = 2005555
        AU4x4705_InitComplete_Error = 2005556
        AU4x4705_PreTest_Error = 2005557
        AU4x4705_Test_Error = 2005558
        AU4x4705_TestComplete_Error = 2005559
        AU4x4705_checkCellB81content_Error = 2005560
        AU4x4705_checkCellB82content_Error = 2005561
    End Enum
End Class
