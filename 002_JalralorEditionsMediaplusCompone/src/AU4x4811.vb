' Runs one graded spreadsheet exercise in Excel through a fixed sequence of phases. PreInit checks
' the application, prepares folders and saves user settings in pioUserParameters. Init copies a
' source workbook into the working folder and opens it, and InitComplete closes the FileProperties
' pane if it is open. PreTest checks the workbook, its sheets and two comments. Test scores 0 or
' 100 depending on whether the active workbook holds a custom document property with the name
' given in resources and a Type value of 2. TestComplete closes files and restores the saved
' settings, so the state saved in PreInit carries through to the last phase.
Option Explicit On
Option Strict On

Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.Resources
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1.Component


''' <summary>
''' Each overridden phase calls its AssignedUnit.Manager counterpart only at the end. Any early
''' Return of a non-Ok state skips that base call.
''' </summary>
Friend Class AU4x4811
    Inherits AssignedUnit.Manager

    '**************************************************************************************
    ' Titre : AU4x4811
    ' Date : mars 2011
    ' Compatibilité : Fonctionne sous Windows XP et Vista
    '**************************************************************************************

    ' Paramètres Utilisateur a sauvegardées puis rétablir
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Guid
    ''' </summary>
    ''' <value>Guid</value>
    ''' <returns>System.Guid</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim returnValue As System.Guid
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Propriété des paths
    ''' </summary>
    ''' <value>Paths</value>
    ''' <returns>Paths</returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths, so every Paths(...) expression below depends on that cast.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' The setter writes the same pioPaths field the getter reads, so a value assigned here
            ' is what the other phases see through Paths.
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Fonction de pré-initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path from this method, whether an early Return, a Catch or the normal end,
        ' calls FinTrace with the same name, so entry and exit traces stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The order inside Try matters. The application is validated first, then the common folder
        ' tasks run, then user settings are saved. If validation fails, nothing is saved and
        ' pioUserParameters stays Nothing for TestComplete.
        Try

            ' Vérification que la bonne application est lancée
            ' ------------------------------------------------
            Dim oReadyState As AssignedUnit.ReadyState
            ' A non-Ok state from the application check is returned to the caller as is, and the
            ' base PreInit is not reached.
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            ' Suppression des anciens fichiers exercices et préparation des répertoires
            ' --------------------------------------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            ' Sauvegarde de l'ensemble des paramètres
            ' ----------------------------------------
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Paths.SourceFilePath)

            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown with Throw, which keeps
            ' its stack trace and error number. Only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any other exception is wrapped, with the original kept as the inner exception. It is
            ' tagged with the PreInit member of enuExceptionNumber and logged through
            ' Trace.TraceError before being thrown.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_PreInit_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when all three steps ran without an exception.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Fonction d'initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFilesInfos As FileInfos
        Dim oFoldersInfos As FolderInfos
        ' The workbook starts as Nothing so the Finally block can clear it even when the copy
        ' fails before Open is reached.
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' One FolderInfos describes the whole copy: a source folder, a destination folder, and
            ' a list that holds a single file pair.
            oFoldersInfos = New FolderInfos

            ' Copie de fichiers
            ' -----------------
            oFoldersInfos.SourceFolder = Paths.SourceFilePath()
            ' The destination comes from Paths indexed by Me.Resources. PreTest and TestComplete
            ' build their paths with the same expression, so all phases point at the same working
            ' folder.
            oFoldersInfos.DestinationFolder = Paths(Me.Resources)
            ' Both file names come from resource keys. The destination name File_DestinationName_1
            ' is read again when opening the file here and when locating and checking it in
            ' PreTest.
            oFilesInfos = New FileInfos(CType(Me.Resources, ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)
            ' The copy must finish before Open. Open then uses the full path of the destination
            ' folder combined with the destination name.
            FileSystem.FileCopy(oFoldersInfos)

            ' Ouverture de fichiers
            ' ---------------------
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' Activation du workbook
            ' ----------------------
            oWorkbook.Activate()
            ' Desactivation des indicateurs de commentaire
            ' --------------------------------------------
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' Agrandissement de la fenêtre
            If Not oWorkbook Is Nothing Then
                ' ActiveWindow is maximised only after Activate, so the window resized is the one
                ' belonging to the workbook just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tâches a réaliser en fin d'initialisation
            ' -----------------------------------------
            My.Component.Init.FinalTasks( _
                Me.Resources, _
                Paths.SourceFilePath, _
                IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            ' As in PreInit, exceptions already wrapped by helpers pass through unchanged, and
            ' only the trace is closed.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            ' Unexpected failures from the copy, Open, window changes or FinalTasks are all
            ' reported under the same Init error number.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_Init_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exp
        Finally
            ' Libère la mémoire
            ' -----------------
            oWorkbook = Nothing
            ' These assignments only drop this method's references. The workbook itself stays open
            ' in Excel for the user to work in.
            oFilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' The base Init runs last, after the file is open and FinalTasks has been given the source
        ' path and the full path of the exercise folder under PersonalFolder.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Fonction de Post-initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' AndAlso skips the CommandBars query when no workbook is open. The block runs only
            ' when GetPressedMso reports the FileProperties control as pressed.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 AndAlso My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties") = True Then
                ' ExecuteMso on the pressed FileProperties control toggles it. The active workbook
                ' is then saved, so the saved file reflects that state before the test starts.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' This InitComplete failure reuses the Init wording but carries its own error number
            ' from the enum.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_InitComplete_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Fonction de préTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' The workbook variable is passed to GetWorkBook and then handed to the later checks, so
        ' those checks operate on whatever GetWorkBook left in it.
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The checks run as a chain. The first non-Ok state is returned at once, and the later
        ' checks are skipped. Their order is common tasks, activation, edit mode, file found, not
        ' hidden, active, sheet count, sheet names, and then comments.
        Try

            ' Vérification que tout est prêt pour commencer le Test
            ' -----------------------------------------------------
            Dim oReadyState As AssignedUnit.ReadyState
            ' If the common pre-test tasks report a problem, the application is not activated and
            ' no workbook check runs.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Activation de l'application 
            ' ---------------------------
            My.Component.ApplicationManager.Activate()

            ' Vérifie si l'application est prête et si l'utilisateur à utiliser la bonne méthode
            ' ----------------------------------------------------------------------------------
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check runs after Excel has been activated by ApplicationManager.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le workbook existent
            ' --------------------------------
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Me.Resources), CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' The path checked here is built the same way Init built the opened file's path:
            ' Paths(Me.Resources) combined with File_DestinationName_1, expanded to a full path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie si un workbook est caché
            ' --------------------------------
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, CType(Me.Resources, ResourceManager).GetStringValue("File_DestinationName_1"))
            ' The hidden-workbook check is given only the destination file name, not the workbook
            ' object.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Vérifie que le workbook est actif
            ' --------------------------------------------
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            ' The active-workbook check matters because Test grades the ActiveWorkbook, not the
            ' workbook found here.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' On vérifie les feuilles
            ' -----------------------
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' The sheet-name check receives 0 as its third argument, while the comment checks
            ' below pass 1 and 2 with a cell address.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' On vérifie les commentaires
            ' ---------------------------
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "L13")
            ' Two comment checks follow, one with 1 and cell L13 and one with 2 and cell J16. They
            ' must both pass for PreTest to reach the base call.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 2, "J16")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If


            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_PreTest_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exp
        Finally
            ' Libère la mémoire
            ' -----------------
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' The base PreTest is reached only when every check returned Ok.
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Fonction de test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oCustomProperties As Object = Nothing
        Dim oCptCustomProperties As Object = Nothing

        ' The ByRef result is replaced with a new Result before anything else, so the caller
        ' receives a fresh object even when an exception is thrown later.
        result = New Interfaces.AssignedUnit.Result()
        ' The workbook graded is whatever Excel reports as active at this moment. This is read
        ' before the Try, so a failure on this line is not wrapped with the Test error number.
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' On récupère les propriétés de doc.
            oCustomProperties = oWorkBook.GetType().InvokeMember("CustomDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, oWorkBook, New Object() {})

            ' CustomDocumentProperties and its Count are read by late-bound InvokeMember calls
            ' because the collection is handled only as Object here.
            oCptCustomProperties = oCustomProperties.GetType().InvokeMember("Count", Reflection.BindingFlags.GetProperty, Nothing, oCustomProperties, New Object() {})

            'on compte les propriétés de doc.
            If CInt(oCptCustomProperties) = 0 Then
                ' Having no custom properties at all scores 0 with message A, and the name and
                ' type checks are skipped.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie que l'on retrouve bien le nom de propriété (propriété tg)
            If Not NameCustomProperty(oCptCustomProperties, oCustomProperties) Then
                ' If the properties exist but none has the expected name, the score is 0 with
                ' message B.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on vérifie que l'on retrouve bien le type de propriété (valeur entière)
            If Not TypeCustomProperty(oCptCustomProperties, oCustomProperties) Then
                ' If a property with the expected name exists but none of those has Type equal to
                ' 2, the score is 0 with message C.
                result.Score = 0
                result.Message = CType(Me.Resources, ResourceManager).GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Résultat 100
            ' --------------------------------------
            result.Score = 100
            ' Full marks are given only when all three checks pass. The outcomes are
            ' all-or-nothing: 0 or 100.
            result.Message = Me.Resources.HtmlWellDone

            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Failures inside the two private checks arrive here already wrapped with their own
            ' numbers and pass through the first Catch unchanged. Only other failures get the Test
            ' number.
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_Test_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exp
        Finally
            ' Libère la mémoire
            ' -----------------
            oWorkBook = Nothing
            oCustomProperties = Nothing
            oCptCustomProperties = Nothing
        End Try

        ' Every graded outcome, whether the score is 0 or 100, returns an Ok state. The score
        ' travels in result, not in the ReadyState.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Fonction de post Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Erreur lors du Pré-test ?
            ' -------------------------
            Dim oReadyState As AssignedUnit.ReadyState
            ' The common tasks decide whether TestComplete goes on. Any non-Ok state stops the
            ' normal close-and-restore sequence.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On laisse le temps de faire certaines opérations permettant le recover
                ' ferme tous les fichiers possibles
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' L'application est en mode édition 
            ' ---------------------------------
            ' On vérifie si l'application est prête et si l'utilisateur à utiliser la bonne méthode
            ' ------------------------------------------------------------------------------------
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode check used in PreTest must pass before files are closed.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' On ferme tout
            ' -------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            ' The result of CloseWorkingFile is not checked, while a non-Ok state from
            ' CloseOtherFiles stops the method before the user settings are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Rétablissement des paramètres Utilisateurs
            ' ------------------------------------------
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Paths.SourceFilePath, pioUserParameters)

            ' Ferme tous les fichiers possibles
            ' ---------------------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' RestoreParamUser has just been given pioUserParameters, the value saved in PreInit.
            ' The final sweep then closes any files still open in the working and template
            ' folders.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_TestComplete_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only after settings are restored and the final close
        ' succeeded.
        Return MyBase.TestComplete()

    End Function


#Region "Procedures privées"

    ''' <summary>
    ''' Vérifie que l'on retrouve bien le nom de propriété Personnalisée
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function NameCustomProperty(ByVal oCount As Object, ByVal oCustomProperties As Object) As Boolean
        ' Both holders are Objects because every value is fetched through reflection on COM
        ' objects.
        Dim orow As Object = Nothing
        Dim sCustomPropName As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "NameCustomProperty")

        Try

            ' Boucle sur les propriétés de document. pour trouver 
            ' la propriété Personnalisée name = typetg
            ' ----------------------------------------
            For incr As Integer = 1 To CInt(oCount)
                ' Items are read by index from 1 to Count. When Count is 0, the loop body never
                ' runs and the function returns False.
                orow = oCustomProperties.GetType().InvokeMember("Item", Reflection.BindingFlags.GetProperty, _
                               Nothing, oCustomProperties, New Object() {incr})

                ' propriété Personnalisée
                ' -----------------------
                sCustomPropName = orow.GetType().InvokeMember("Name", Reflection.BindingFlags.GetProperty, _
                           Nothing, orow, New Object() {})

                ' Names are compared after ToLower on both sides, so case does not matter. For
                ' example, a property named "Ab" matches a resource value of "aB". The first match
                ' returns True, and the rest are not read.
                If (sCustomPropName.ToString().ToLower() = CType(Me.Resources, ResourceManager).GetStringValue("Var_CustomProperty").ToLower) Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "NameCustomProperty", "True")
                    Return True
                End If
            Next

            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "NameCustomProperty")
            Throw
        Catch ex As System.Exception
            ' A failure while reading Item or Name is wrapped with this function's own error
            ' number. Test then rethrows it unchanged.
            Dim exp As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction NameCustomProperty du point : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_NameCustomProperty_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "NameCustomProperty")
            Throw exp
        Finally
            ' Libère la mémoire
            ' -----------------
            orow = Nothing
            sCustomPropName = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "NameCustomProperty", "False")
        ' False means that, of the Count items read, none matched the resource name.
        Return False

    End Function


    ''' <summary>
    ''' Vérifie que l'on retrouve bien le type de propriété Personnalisée
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TypeCustomProperty(ByVal oCount As Object, ByVal oCustomProperties As Object) As Boolean

        Dim orow As Object = Nothing
        Dim sCustomPropName As Object = Nothing
        Dim iType As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TypeCustomProperty")

        Try

            ' Boucle sur les propriétés de document. pour trouver 
            ' la propriété Personnalisée name = typetg
            ' ----------------------------------------
            For incr As Integer = 1 To CInt(oCount)
                ' The loop repeats the name search from NameCustomProperty because the type has to
                ' be read from the matching item itself.
                orow = oCustomProperties.GetType().InvokeMember("Item", Reflection.BindingFlags.GetProperty, _
                               Nothing, oCustomProperties, New Object() {incr})

                ' propriété Personnalisée
                ' -----------------------
                sCustomPropName = orow.GetType().InvokeMember("Name", Reflection.BindingFlags.GetProperty, _
                           Nothing, orow, New Object() {})

                If (sCustomPropName.ToString().ToLower() = CType(Me.Resources, ResourceManager).GetStringValue("Var_CustomProperty").ToLower) Then
                    ' Type de propriété 
                    ' -----------------
                    iType = orow.GetType().InvokeMember("Type", Reflection.BindingFlags.GetProperty, _
                             Nothing, orow, New Object() {})
                    ' Every item with a matching name is examined. For example, if two items match
                    ' and the first has a Type other than 2 while the second has 2, the function
                    ' returns True at the second.
                    If CInt(iType) = 2 Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TypeCustomProperty", "True")
                        Return True
                    End If
                End If
            Next

            ' Gestion de l'exception
            ' ----------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TypeCustomProperty")
            Throw
        Catch ex As System.Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction TypeCustomProperty du point : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = CInt(enuExceptionNumber.AU4x4811_TypeCustomProperty_Error)
            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TypeCustomProperty")
            Throw exp
        Finally
            ' Libère la mémoire
            ' -----------------
            orow = Nothing
            sCustomPropName = Nothing
            iType = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TypeCustomProperty", "False")
        ' False is also returned when the name matches but no matching item has Type 2, which is
        ' what leads Test to message C.
        Return False

    End Function

#End Region

#Region "Types"

    ''' <summary>
    ''' TExcepionNumber of the class
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' CInt of a member is stored in ErrorNumber whenever a phase or private check wraps an
        ''' unexpected exception. Each phase uses its own member, so the number identifies where the
        ''' failure happened.
        ''' </summary>
        AU4x4811_PreInit_Error = 2005694
        AU4x4811_Init_Error = 2005695
        AU4x4811_InitComplete_Error = 2005696
        AU4x4811_PreTest_Error = 2005697
        AU4x4811_Test_Error = 2005698
        AU4x4811_TestComplete_Error = 2005699
        AU4x4811_NameCustomProperty_Error = 2005832
        AU4x4811_TypeCustomProperty_Error = 2005833
    End Enum

#End Region

End Class
