' Runs one graded Excel exercise through the lifecycle of an assigned unit. PreInit validates the
' application and saves the user's settings. Init copies the exercise workbook into the working
' folder and opens it maximized, and InitComplete saves it. Test grades a second workbook by its
' sheet count and cell comments, and TestComplete closes files and restores the settings saved in
' PreInit. Each step rethrows a WindowsApplicationException unchanged and wraps any other
' exception with its own number from enuExceptionNumber. Each step closes its trace before
' leaving.
#Region "Imports"

Imports System.IO
Imports Jalralor.Editions.Common
Imports Jalralor.Editions.Mediaplus.Client
Imports Jalralor.Editions.Mediaplus.Client.Plugin
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.V1
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

#End Region

''' <summary>
''' Each lifecycle override does its local work first and ends by returning the matching
''' Base.V1.AssignedUnit.Manager result, so the base step runs only when the local steps neither
''' returned early nor threw.
''' </summary>
Friend Class AU4x4808
    Inherits Base.V1.AssignedUnit.Manager


#Region "Membres Privés"

    ''' <summary>Variable locale contenant les paramètres Windows de l'utilisateur.</summary>
    Private pioUserParameters As Tools.UserParameters

    ''' <summary>Variable de date d'origine avant Save.</summary>
    Private dDateBegin As DateTime

#End Region

#Region "Properties"

    ''' <summary>Identifiant unique de l'unité affectée.</summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' A parameterless Guid constructor gives the same value on every call, so every read
            ' of this property returns equal Guids.
            Dim g As New Guid()
            Return g
        End Get
    End Property

    ''' <summary>Instance des chemins.</summary>
    Protected Property Paths() As Component.Paths
        Get
            ' The inherited pioPaths is cast on each read; elsewhere Paths(Resources) passes
            ' Resources to the default indexed member of the returned object, and that result is
            ' the working folder the exercise files are copied into and graded from.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes Publiques"

    ''' <summary>Prétraitement du point (méthode appelée avant l'initialisation).</summary>
    ''' <returns>Valeurs possibles : 
    ''' ReadyState.Yes | ReadyState.None, si aucune erreur n'est survenue.
    ''' ReadyState.No | ReadyState.Message, si une erreur est survenue. 
    ''' La propriété Message contient à ce moment là le message à afficher à l'utilisateur.
    ''' </returns>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path below, including the early return and both catch blocks, calls FinTrace,
        ' so each DebutTrace is matched once.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Etape 1 : 
            Dim FuncReadyState As Plugin.Base.AssignedUnit.ReadyState
            ' Order matters: if the application check is not Ok, its state is returned as is, and
            ' CommonTasks, the settings save and the base PreInit are all skipped.
            FuncReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If FuncReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return FuncReadyState
            End If

            ' Etape 2 : 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Etape 3 :
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrowing with a bare Throw keeps the original stack and error number of exceptions
            ' that are already application exceptions.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped, logged through Trace and given number 2005670, so
            ' callers always receive a WindowsApplicationException from this step.
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_PreInit_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when all three steps succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Initialisation de l'unité affectée.</summary>
    ''' <returns>Valeurs possibles : 
    ''' ReadyState.Yes | ReadyState.None, si aucune erreur n'est survenue.
    ''' ReadyState.No | ReadyState.Message, si une erreur est survenue. La propriété Message contient à ce moment là le message à afficher à l'utilisateur.</returns>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them whatever path is
        ' taken.
        Dim FileInfos As Plugin.Base.Component.FileInfos
        Dim wbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim FolderInfos As Plugin.Base.Component.FolderInfos
        Try
            ' Etape 1 : Copier les fichiers requis
            FolderInfos = New Plugin.Base.Component.FolderInfos()
            ' The files come from the source folder and are copied into the working folder
            ' returned by Paths(Resources).
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)

            ' The copy can rename the file: it is read under File_SourceName_1 and written under
            ' File_DestinationName_1.
            FileInfos = New Plugin.Base.Component.FileInfos(CType(Resources, Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)

            ' The copy must finish before the open below, which builds its path from the same
            ' destination folder and File_DestinationName_1.
            Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            ' Etape 2 : ouvrir le fichier classeur
            wbWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(FolderInfos.DestinationFolder, CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))
            ' Activating first makes ActiveWindow in step 3 refer to this workbook's window.
            wbWorkBook.Activate()

            ' This setting is application-wide, so it affects every workbook open in the Excel
            ' instance, not only this one.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            ' Etape 3 : modifier les propriétés de la fenetre à OBJET
            If Not wbWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Etape 4 : sauvegarder la version ouverte dans le dossier apprenant et réinitialiser l'informations des tolérances
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, Path.GetFullPath(Path.Combine(CType(Paths, Interfaces.V1.Component.Paths).PersonalFolder, Resources.JalralorExerciseFolder)))
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_Init_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppEx
        Finally
            ' Only the references are cleared; the workbook itself stays open in Excel for the
            ' learner to work in.
            wbWorkBook = Nothing
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>Post-initialisation de l'unité affectée.</summary>
    ''' <returns>Valeurs possibles : ReadyState.Yes | ReadyState.None, si aucune erreur n'est survenue.
    ''' ReadyState.No | ReadyState.Message, si une erreur est survenue. La propriété Message contient à ce moment là le message à afficher à l'utilisateur.</returns>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' The save is skipped when no workbook is open, because ActiveWorkbook has nothing to
            ' refer to then; otherwise it saves whichever workbook is active, which is the copied
            ' one unless focus changed after Init.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If

            ' The path is rebuilt from the same folder and File_DestinationName_1 used by Init, so
            ' it points at the copied workbook.
            dDateBegin = System.IO.File.GetCreationTime(Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))))

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_InitComplete_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>Prétraitement de la vérification de l'unité affectée.</summary>
    ''' <returns>Valeurs possibles : ReadyState.Yes | ReadyState.None, si aucune erreur n'est survenue.
    ''' ReadyState.No | ReadyState.Message, si une erreur est survenue. La propriété Message contient à ce moment là le message à afficher à l'utilisateur.</returns>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim FunctionReadyState As Plugin.Base.AssignedUnit.ReadyState
        Dim wbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Etape 1 : 
            FunctionReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' A non-Ok state from the common checks is returned unchanged, and the base PreTest is
            ' skipped.
            If FunctionReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return FunctionReadyState
            End If

            ' Etape 2 :
            My.Component.ApplicationManager.Activate()

            ' The edit-mode check runs only after the application has been activated; a non-Ok
            ' state is returned as is.
            FunctionReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If FunctionReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return FunctionReadyState
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_PreTest_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppEx
        Finally
            wbWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>Vérification de l'unité affectée.</summary>
    ''' <returns>Valeurs possibles : ReadyState.Yes | ReadyState.None, si aucune erreur n'est survenue.
    ''' ReadyState.No | ReadyState.Message, si une erreur est survenue. La propriété Message contient à ce moment là le message à afficher à l'utilisateur.</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim wbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' A new Result is made on every call, so the caller never sees a score left from an
        ' earlier run, even when this method throws.
        result = New Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A missing File_DestinationName_2 in the working folder is a failed exercise, not a
        ' failed run: the score is 0 with Html_Response_A, and the returned state is still Ok.
        Try
            ' Etape 1 : 
            If Not IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2")))) Then

                result.Score = 0
                result.Message = CType(Resources, Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Workbooks is 1-based. Paths are compared in lower case, so an open workbook
                ' whose FullName differs only in letter case from the expected full path still
                ' matches and is reused instead of being opened a second time.
                For iWorkbook As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                    If My.Component.ApplicationManager.Application.Workbooks(iWorkbook).FullName.ToLower = Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))).ToLower Then
                        wbWorkBook = My.Component.ApplicationManager.Application.Workbooks(iWorkbook)
                        Exit For
                    End If
                Next

                ' And evaluates both operands, so the file is checked again even when a workbook
                ' was found; the file is opened only when it exists and no open workbook matched.
                If wbWorkBook Is Nothing And IO.File.Exists(Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2")))) Then
                    wbWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Path.GetFullPath(Path.Combine(Paths(Resources), CType(Resources, Base.V1.ResourceManager).GetStringValue("File_DestinationName_2"))))
                End If

                ' At this point wbWorkBook is either the matching open workbook or the one just
                ' opened.
                wbWorkBook.Activate()
            End If


            ' Etape 2 : verifier fichier
            If Not Me.ResultConvertOK(wbWorkBook) Then
                ' A workbook that fails the structure and comment check scores 0 with the same
                ' response as a missing file.
                result.Score = 0
                result.Message = CType(Resources, Base.V1.ResourceManager).GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tous les tests sont passés, unité réussie
            result.Score = 100
            ' Score 100 is set only after both checks have passed.
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_Test_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppEx
        Finally
            wbWorkBook = Nothing
        End Try

        ' The Ok state is returned directly here and the base Test is not called.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>Post-traitement de la vérification de l'unité affectée.</summary>
    ''' <returns>Valeurs possibles : ReadyState.Yes | ReadyState.None, si aucune erreur n'est survenue.
    ''' ReadyState.No | ReadyState.Message, si une erreur est survenue. La propriété Message contient à ce moment là le message à afficher à l'utilisateur.</returns>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim FunctionReadyState As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Etape 1 : Fermer les documents
            FunctionReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Handling depends on the state. With None, every file in the working and template
            ' folders is closed; if that closing is not Ok, its state is returned, otherwise the
            ' None state is returned. Any other non-Ok state is returned at once without closing
            ' anything.
            If FunctionReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If FunctionReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim result As Plugin.Base.AssignedUnit.ReadyState
                    result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return FunctionReadyState
            End If


            ' Etape 2 : vérifier que le classeur n'est pas en mode édition
            FunctionReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Closing is not attempted while this check reports a non-Ok state; that state goes
            ' back to the caller.
            If FunctionReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return FunctionReadyState
            End If

            ' Etape 3 : fermer le classeur en cours
            My.Component.TestComplete.CloseWorkingFile(Resources, 2)

            ' Etape 4 : fermer les autres fichiers s'ils sont ouverts
            FunctionReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok result here stops the step before the user's settings are restored.
            If FunctionReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return FunctionReadyState
            End If


            ' Etape 5 : restituer les parametres windows de l'utilisateur
            ' Etape 6 : Fermer les documents
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)
            ' The settings saved in PreInit are restored first; then every file in the working and
            ' template folders is closed, and a non-Ok result from that closing is returned in
            ' place of the base result.
            FunctionReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If FunctionReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return FunctionReadyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_TestComplete_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step and the restore ran without an early return.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes Privées"

    ''' <summary>
    ''' Returns True only when the workbook has exactly three sheets and the comments on sheet 1
    ''' cell L13, sheet 2 cell E4 and sheet 3 cell J10 all equal the Comment_General resource
    ''' string. Example: three sheets with two matching comments and one different gives False; four
    ''' sheets gives False before any comment is read.
    ''' </summary>
    Private Function ResultConvertOK(ByVal oWorkbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ResultConvertOK")

        Try
            ' The sheet count is checked first, so the indexes 1 to 3 below always exist when they
            ' are read.
            If oWorkbook.Sheets.Count <> 3 Then
                Return False
            End If

            ' NoteText returns the text of a cell's comment. Or evaluates all three comparisons,
            ' so all three cells are always read, and a mismatch in any one of them gives False.
            If CType(oWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("L13").NoteText <> CType(Resources, Base.V1.ResourceManager).GetStringValue("Comment_General") Or _
                CType(oWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet).Range("E4").NoteText <> CType(Resources, Base.V1.ResourceManager).GetStringValue("Comment_General") Or _
                CType(oWorkbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet).Range("J10").NoteText <> CType(Resources, Base.V1.ResourceManager).GetStringValue("Comment_General") Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK", "False")
                Return False
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK")
            Throw
        Catch ex As Exception
            ' A failure while reading sheets or cells, such as a cast error, is wrapped with
            ' number 2005676.
            Dim AppEx As New Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultConvertOK du point : " & Me.GetType.ToString(), ex)
            AppEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4808_ResultConvertOK_Error)
            Trace.TraceError("Error : " & AppEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK")
            Throw AppEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ResultConvertOK", "True")
        Return True
    End Function

#End Region

#Region "Enumérations"

    ''' <summary>
    ''' Seven consecutive numbers, one for each method's catch block, so a logged error number shows
    ''' which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4808_PreInit_Error = 2005670
        AU4x4808_Init_Error = 2005671
        AU4x4808_InitComplete_Error = 2005672
        AU4x4808_PreTest_Error = 2005673
        AU4x4808_Test_Error = 2005674
        AU4x4808_TestComplete_Error = 2005675
        AU4x4808_ResultConvertOK_Error = 2005676
    End Enum

#End Region

End Class
