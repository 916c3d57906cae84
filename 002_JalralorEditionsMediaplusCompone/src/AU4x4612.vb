' Drives one Excel exercise through the plugin's assigned-unit lifecycle. PreInit validates the
' application and saves user settings, Init copies a source workbook into a working folder and
' opens it, InitComplete turns off pivot table selection and saves, PreTest checks the workbook's
' state, Test scores the learner, and TestComplete closes files and restores the saved settings.
' Every phase traces its start and end and returns the first ReadyState that is not Ok without
' going further. It hands off to the base class only when all its steps succeed. A
' WindowsApplicationException passes through unchanged, while any other exception is wrapped in
' one carrying the phase's number from enuExceptionNumber.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.File
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Exceptions


''' <summary>
''' Each override keeps the same shape, so a new step should end its early returns and catch blocks
''' with the FinTrace call that pairs with the opening DebutTrace.
''' </summary>
Friend Class AU4x4612
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping WindowsApplicationException only
    ''' when a phase fails with an exception other than WindowsApplicationException.
    ''' </summary>
    Friend Enum enuExceptionNumber
       AU4x4612_PreInit_Error = 2005502
       AU4x4612_Init_Error = 2005503
       AU4x4612_InitComplete_Error = 2005504
       AU4x4612_PreTest_Error = 2005505
       AU4x4612_Test_Error = 2005506
       AU4x4612_TestComplete_Error = 2005507
    End Enum
    
#Region "Membres"

    ''' <summary>
    ''' Written by PreInit and read back by TestComplete when restoring settings, so it stays
    ''' Nothing if PreInit returned early or never ran before TestComplete.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid

    ''' <summary>
    ''' Permet de récupérer l'instance des differents chemins
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes pioPaths directly, and Shadows hides the base member of the same
            ' name, so every phase here takes its source, destination and template folders from
            ' this property.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Test de validite de l'application et fermeture de l'application.
            Dim ourReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application stops PreInit with that state before the common tasks or the
            ' settings snapshot run.
            If ourReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ourReadyState
            End If

            'Tache commune a toutes les classes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            'Sauvegarde des parametres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch WindowsException As WindowsApplicationException

            ' Errors that are already WindowsApplicationException are rethrown as they are, so
            ' their own ErrorNumber is kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped so callers always see a WindowsApplicationException,
            ' with the original as inner exception and the PreInit number.
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = AU4x4612.enuExceptionNumber.AU4x4612_PreInit_Error
            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit decides the final ReadyState, but only once all local steps have
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Permet de créer le a-up
    ''' </summary>
    ''' <para>
    '''   Principales actions: 
    ''' </para>
    ''' <list type="bullet">
    ''' <item>Copier le fichier source vers le dossier de travail</item>
    ''' <item>Ouvrir le fichier de travail</item>
    ''' </list>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Finally clears these locals, which only drops the references. The opened workbook
        ' remains open in Excel for the learner.
        Dim oFileInfos As FileInfos = Nothing
        Dim oFolderInfos As FolderInfos = Nothing
        Dim oworkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'Tache commune de copie de fichier 
            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The default Paths member takes Resources and yields the working folder. PreTest and
            ' TestComplete rebuild the same folder the same way, so the copied file's location
            ' stays consistent across phases.
            oFolderInfos.DestinationFolder = Paths(Resources)


            ' Appel de methode de copie des fichier 
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                       Resources.GetStringValue("File_DestinationName_1"))
            ' A single source/destination pair is registered, with both names read from resources,
            ' and FileCopy copies it from the source folder into the working folder.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            FileSystem.FileCopy(oFolderInfos)

            ' Opening the copy by its full path, not the source file, keeps the learner's edits
            ' away from the original. PreTest later looks up the workbook by that same path.
            oworkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))


            oworkbook.Activate()

            ' Hides comment indicators for the whole Excel application, not only for this
            ' workbook.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If oworkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tâches communes
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch WindowsException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = AU4x4612.enuExceptionNumber.AU4x4612_Init_Error
            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw oException

        Finally
            oworkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' With no workbook open there is nothing to save, and pivot table selection is left as
            ' it is.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                ' Sets the starting condition that Test scores: pivot table selection is switched
                ' off here and saved with the working copy, so the learner must switch it back on
                ' to pass.
                My.Component.ApplicationManager.Application.PivotTableSelection = False

                ' Save acts on whichever workbook is active, which Init made the working copy.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch WindowsException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = AU4x4612.enuExceptionNumber.AU4x4612_InitComplete_Error
            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw oException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Test des differentes configurations ou preparations possibles avant de tester le travail de l'apprenant
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Each check below overwrites ReadyState, and the first one that is not Ok is returned
        ' with the later checks skipped. The order therefore decides which problem the learner is
        ' told about first.
        Dim ReadyState As AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches communes

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' la feuile de calcul doit être obligatoirement en mode Prêt
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Runs after the application is brought forward. The sheet must be in ready mode, not
            ' mid-edit, before any workbook object is read.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' GetWorkBook fills oWorkbook through its ByRef argument from the working copy's full
            ' path. Every check after it depends on that object, so it must stay ahead of them.
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


            ' Test de la visibilité du classeur
            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Test de la presence des feuilles
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, 0)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If


            ' Interop collections are 1-based, so Sheets(2) is the second sheet. The active-sheet
            ' check and the pivot table check both target it.
            ReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The numeric and cell-address arguments go to the helper as they stand.
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "K79")
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsPivotTableNumberOK(Resources, CType(oWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch WindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = AU4x4612.enuExceptionNumber.AU4x4612_PreTest_Error
            Trace.TraceError("Error : " & oException.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oException
        Finally
            ' Only the local reference is dropped; the workbook itself stays open.
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' A fresh Result is assigned before anything else, so the caller's ByRef variable is
        ' always replaced, even if an exception is thrown afterwards.
        result = New Result
        oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' For example, if pivot table selection is still False as InitComplete left it, Score
            ' is 0 with the Html_Response_A message. Once the learner turns it on, Score is 100
            ' with the well-done message. Both paths report Ok, since a wrong answer is a result
            ' rather than an error.
            If My.Component.ApplicationManager.Application.PivotTableSelection = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Returning here still runs Finally, but it skips the closing trace and the final
                ' return below.
                Return New ReadyState(ReadyState.enuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch WindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = AU4x4612.enuExceptionNumber.AU4x4612_Test_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oException
        Finally
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns its own Ok instead of calling MyBase.Test.
        Return New ReadyState(ReadyState.enuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Permet de signaler a l'application que le test est terminé.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim ReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Tache commune a toutes les classes
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' A None state from the common tasks still closes every file in the working and
                ' template folders. If that close fails, its state is returned instead; otherwise
                ' the original None is returned.
                If ReadyState.ReadyState = ReadyState.enuReadyState.None Then
                    Dim ReadySate2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ReadySate2.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ReadySate2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            'Vérific on est en mode edit
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Stops before closing anything while the sheet is in edit mode.
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture d'autres fichiers Excel avec le même nom  sauvegarde si modifié
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The result of the working-file close above is ignored, but a failure to close other
            ' same-named files stops TestComplete before settings are restored.
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Restauration des parametres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Tache de fermeture de fichier 
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after RestoreParamUser, which needs the pioUserParameters snapshot taken in
            ' PreInit.
            If ReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch WindowsException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oException.ErrorNumber = AU4x4612.enuExceptionNumber.AU4x4612_TestComplete_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every close and restore step reported Ok, so the base class gives the
        ' final state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
