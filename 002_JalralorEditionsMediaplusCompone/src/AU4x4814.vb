' Drives one Excel exercise through the assigned-unit lifecycle of the base manager: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Init copies the exercise workbook into a
' working folder and opens it. PreTest then runs a chain of readiness checks on that workbook.
' Test scores the learner on whether the active workbook is in shared (multi-user) mode. User
' parameters captured in PreInit are kept in a field and restored in TestComplete, so PreInit must
' run before TestComplete. Every step traces its start and end, rethrows
' WindowsApplicationException unchanged and wraps any other exception with a step-specific error
' number.
Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Microsoft.Office.Interop
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Friend Class AU4x4814
    Inherits Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Holds one number per lifecycle step. Each step's catch block stamps its own value on the
    ''' wrapped exception, so a logged error shows which phase failed; for example, a failure inside
    ''' PreTest carries 2005717.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU4x4814_PreInit_Error = 2005714
        AU4x4814_Init_Error = 2005715
        AU4x4814_InitComplete_Error = 2005716
        AU4x4814_PreTest_Error = 2005717
        AU4x4814_Test_Error = 2005718
        AU4x4814_TestComplete_Error = 2005719

    End Enum
    ''' <summary>
    ''' Holds the user settings that SaveParamUser captures in PreInit, which TestComplete hands
    ''' back to RestoreParamUser. It stays Nothing if PreInit returned early or threw before the
    ''' save.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters
#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim rValeur As Guid

            Return rValeur
        End Get
    End Property

    ''' <summary>
    ''' Is backed by pioPaths. SourceFilePath gives the folder the exercise files come from.
    ''' Paths(Resources) gives the working folder that Init copies into and that PreTest and
    ''' TestComplete look in, so all three steps depend on it resolving the same way.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Etapes"

    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>Prêt ou non-prêt</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Each DebutTrace is paired with a FinTrace on every exit path, including the early return
        ' and both catch blocks, so start and end traces stay balanced.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            'vérification de la bonne application
            Dim roReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the application check goes straight back to the caller. In that
            ' case the common tasks do not run, user parameters are not saved and the base PreInit
            ' is not consulted.
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return roReadyState
            End If
            'Les taches communes
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)


            'sauvegarde les params users
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' An exception from the Try block that is not already a WindowsApplicationException is
            ' wrapped, with the class name in its message and the original as inner exception.
            ' Callers therefore see a single exception type from this step's work.
            Dim Err As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, _
                        ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x4814_PreInit_Error
            Trace.TraceError("Error : " & Err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw Err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base manager decides the final ready state only after this class's own work has
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>Prêt ou non-prêt</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim rioFichiers As FileInfos
        Dim rioDossiers As FolderInfos
        Dim roApp As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            'copier les fichiers
            rioDossiers = New FolderInfos
            ' The copy runs from the exercise source folder into the working folder. That same
            ' destination is later combined with File_DestinationName_1 to open and check the
            ' workbook.
            rioDossiers.SourceFolder = Paths.SourceFilePath
            rioDossiers.DestinationFolder = Paths(Resources)

            ' A single source/destination name pair from the resources is queued, so one file is
            ' copied and saved under the destination name, which may differ from the source name.
            rioFichiers = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            rioDossiers.FileInfosList.Add(rioFichiers)
            Call Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(rioDossiers)

            'Ouvrir les différents fichiers.
            roApp = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(rioDossiers.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating makes the copied workbook the ActiveWorkbook, which InitComplete saves
            ' and Test later inspects.
            roApp.Activate()

            'affichage des commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If Not roApp Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Les taches finales
            Call My.Component.Init.FinalTasks(Resources, Me.Paths.SourceFilePath, Path.GetFullPath(Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, _
                        ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x4814_Init_Error
            Trace.TraceError("Error : " & Err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw Err

        Finally
            ' Clearing the locals only drops this method's references; the opened workbook stays
            ' open in Excel for the learner to work on.
            roApp = Nothing
            rioFichiers = Nothing
            rioDossiers = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>Prêt ou non-prêt</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            ' The count guard means nothing is saved when no workbook is open, and the step still
            ' goes on to the base InitComplete. Otherwise whichever workbook is active, normally
            ' the one opened in Init, is saved.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw


        Catch ex As Exception
            ' The message text is the same as in Init, so only the error number tells the two
            ' phases apart.
            Dim Err As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, _
                    ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x4814_InitComplete_Error
            Trace.TraceError("Error : " & Err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw Err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>Prêt ou non-prêt</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim roReadyState As Base.AssignedUnit.ReadyState
        ' Starts as Nothing and is passed to GetWorkBook together with the expected full path; the
        ' checks after that call all receive this workbook.
        Dim roWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            'Les taches communes
            roReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below follows the same pattern: the first non-Ok state is returned at
            ' once, so later checks never run and the base PreTest is skipped. The order of the
            ' checks therefore decides which problem is reported first.
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            'activer l'application
            My.Component.ApplicationManager.Activate()

            'Vérifier si en mode édition
            roReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            ' The path is rebuilt from the working folder and destination name exactly as Init
            ' built it when opening the file, so changing either one affects both steps.
            roReadyState = My.Component.PreTest.GetWorkBook(Resources, roWorkbook, Path.GetFullPath(Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            ' Unlike its neighbours, this check is given the destination file name instead of the
            ' workbook object.
            roReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            roReadyState = My.Component.PreTest.IsWorkBookActive(Resources, roWorkbook)
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            roReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, roWorkbook)
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            ' The sheet index and the cell addresses passed to this check and the two below are
            ' tied to the layout of the exercise workbook and must change along with it.
            roReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, roWorkbook, 0)
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            roReadyState = My.Component.PreTest.IsCommentOK(Resources, roWorkbook, 1, "L13")
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

            roReadyState = My.Component.PreTest.IsCommentOK(Resources, roWorkbook, 2, "J16")
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return roReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw


        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, _
                        ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x4814_PreTest_Error
            Trace.TraceError("Error : " & Err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw Err

        Finally
            roWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test proprement dit
    ''' </summary>        
    ''' <returns>Prêt ou non-prêt</returns>
    Public Overrides Function Test(ByRef result As Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim rAppExcel As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' A fresh Result is assigned before anything else, so the caller's reference is replaced
        ' even when this step throws.
        result = New Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' Reads whichever workbook is active at test time rather than reopening the file by path.
        ' If none is active, rAppExcel is Nothing and reading MultiUserEditing throws; the generic
        ' catch wraps that with the Test error number.
        rAppExcel = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            ' Si le classeur n'est pas en mode partagé.
            If Not rAppExcel.MultiUserEditing Then
                ' An unshared workbook scores 0 with the Html_Response_A message but still returns
                ' Ok, because a wrong answer is a valid outcome of the test, not an error.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Si le fichier est en mode partagé.
            result.Score = 100
            ' The score is all or nothing: 100 here for a shared workbook, 0 above, with nothing
            ' in between.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw


        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, _
                        ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x4814_Test_Error
            Trace.TraceError("Error : " & Err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw Err

        Finally
            rAppExcel = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Unlike the other steps, Test returns its own Ok state and does not call a base Test.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Test Complete
    ''' </summary>
    ''' <returns>Prêt ou non-prêt</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim roReadyState As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            'Les taches communes
            roReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common tasks return the None state, the working folders are still swept
            ' before returning, and a failure of that sweep takes precedence over the original
            ' state. Any other non-Ok state is returned without cleanup.
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fermer tous les fichiers qui se trouvent dans le répertoire reponses
                If roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not rReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return roReadyState
            End If

            'Vérifier si en mode édition
            roReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Reuses the PreTest edit-mode check; while Excel is in edit mode, no files are closed
            ' and user parameters are not restored.
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return roReadyState
            End If


            'Fermeture des fichiers ouverts par l'unité assignée
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' The result of CloseWorkingFile is not checked, so only CloseOtherFiles can stop the
            ' sequence here. Stopping here also skips restoring the user parameters.
            roReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return roReadyState
            End If

            'Restaurer ces paramètres utilisateur
            Call My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)


            'fermer tous les fichiers qui se trouvent dans le répertoire reponses
            roReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final sweep runs after the parameters have been restored; a failure here returns
            ' its own state instead of the base TestComplete.
            If Not roReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return roReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw


        Catch ex As Exception
            Dim Err As New WindowsApplicationException( _
                        "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, _
                        ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x4814_TestComplete_Error
            Trace.TraceError("Error : " & Err.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw Err
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
