' This class checks one spreadsheet exercise. It runs through the stages PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each overriding the base manager. PreInit saves
' the user's settings, and Init copies the exercise file into the working folder and opens a blank
' Excel workbook. Test then grades the open workbooks against values read from resources, and
' TestComplete closes everything and puts the saved settings back. Two fields carry state between
' stages: the saved parameters go from PreInit to TestComplete, and the blank workbook's name goes
' from Init to TestComplete. Every stage wraps unexpected exceptions with its own error number.
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces

Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

''' <summary>
''' Unité affectée 4.x.4.103
''' </summary>
Friend Class AU4x4103
    Inherits Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Constantes privées "

#End Region

#Region " Attributs privés "

    ''' <summary>
    ''' Filled by SaveParamUser in PreInit and handed back to RestoreParamUser in TestComplete, so
    ''' TestComplete depends on PreInit having reached that step.
    ''' </summary>
    Private pioUserParameters As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set in Init to the name of the blank workbook it creates. TestComplete uses this name to
    ''' close that workbook, and the field stays empty until Init gets that far.
    ''' </summary>
    Private sInitFileName As String = "" ' Nom du flux initial ouvert à l'init.

#End Region

#Region " Propriétés privées "

#End Region

#Region " Enumerations privées "

#End Region

#Region " Enumerations publiques "

    ''' <summary>
    ''' Each stage's catch-all sets one of these on the wrapped exception's ErrorNumber. That way a
    ''' logged error shows which stage failed, and the values stay inside the range given in the
    ''' comment below.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        'Unit 4.x.4.103 - 2004800 à 2004999
        AU4x4103_PreInit_Error = 2004815
        AU4x4103_Init_Error = 2004816
        AU4x4103_InitComplete_Error = 2004818
        AU4x4103_PreTest_Error = 2004819
        AU4x4103_Test_Error = 2004820
        AU4x4103_TestComplete_Error = 2004821
    End Enum

#End Region

#Region " Propritetes publiques "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region " Accesseurs "
#End Region
#End Region

#Region " Propriétés protégées "

    ''' <summary>
    ''' Shadows the base property so that callers here get the Excel component's Paths type, stored
    ''' in pioPaths. Code in this class uses its SourceFilePath, PersonalFolder and TemplateFolder,
    ''' and its indexer takes the resources and returns the working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region " Traitements privés "

#End Region

#Region " Traitements publics "


#End Region

#Region " Traitements protégés "

#End Region

#Region " Constructeurs "
#End Region

#Region " Traitements communs "

    ''' <summary>Tâches de pré - initialisation de la classe </summary>
    Public Overrides Function PreInit() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cMsgProcedureName As String = "PreInit"
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, cMsgProcedureName)
        Try
            'Test si l'application superviseur est valide
            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid host application ends PreInit here with that state. CommonTasks,
            ' SaveParamUser and the base PreInit are then skipped, and pioUserParameters stays
            ' unset.
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

            'Exécute les tâches communes pour toutes les unités affectées
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName)

            'Sauvegarde du profil utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Me.Resources, Me.Paths.SourceFilePath)

        Catch oWEx As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number. It is rethrown with a bare Throw, which keeps the stack trace, after the
            ' trace started by DebutTrace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw
        Catch oEx As Exception
            ' Any other failure is wrapped with this stage's number, logged through
            ' Trace.TraceError, and its trace closed, so every exit path ends the trace once.
            Dim obj As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oEx)
            obj.ErrorNumber = enuExceptionNumber.AU4x4103_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & obj.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw obj
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
        ' The base PreInit decides the final state only after all the unit's own steps have
        ' succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>Tâches d'initialisation</summary>
    Public Overrides Function Init() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cMsgProcedureName As String = "Init"
        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, cMsgProcedureName)

        Try

            'Création de l'object fichier
            objFolderInfos = New FolderInfos
            ' The destination is the working folder from the Paths indexer. Test later compares
            ' the saved workbook's Path against this same folder.
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Ajout d'un fichier à la liste des fichiers
            'à copier dans le répertoire de l'utilisation
            objFileInfos = New FileInfos(CType(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_SourceName_1"), CType(Me.Resources, Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("File_DestinationName_1"))
            ' Only one source/destination pair is copied. The destination name
            ' File_DestinationName_1 is also the name Test looks for among the open workbooks.
            objFolderInfos.FileInfosList.Add(objFileInfos)

            'Copie des fichiers dans le répertoire
            'recherche dans le répertoire de travail
            Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            'Ouvre un nouveau fichier
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Add
            ' The generated name of the new blank workbook is stored so that TestComplete can
            ' close exactly that workbook later.
            sInitFileName = objWorkBook.Name
            ' Activating the workbook makes its window the ActiveWindow, which the maximize step
            ' below acts on. DisplayCommentIndicator is an application-wide Excel setting, and
            ' xlNoIndicator hides both comments and their markers.
            objWorkBook.Activate()
            'Positionne la visibilité des commentaires
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            If Not objWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Exécute les tâches finales de l'initialisation
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Me.Paths.PersonalFolder, Me.Resources.JalralorExerciseFolder)))

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw
        Catch oEx As Exception
            Dim obj As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            obj.ErrorNumber = enuExceptionNumber.AU4x4103_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & obj.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw obj
        Finally
            'Libère la mémoire
            objWorkBook = Nothing
            ' The Finally block runs on success and on throw, and clears only these local
            ' references. The workbook itself stays open in Excel.
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
        Return MyBase.Init()
    End Function

    ''' <summary>Tâches de finalisation de l'initialisation de la classe</summary>
    Public Overrides Function InitComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cMsgProcedureName As String = "InitComplete"
        TraceHelp.DebutTrace(Me.GetType.ToString, cMsgProcedureName)
        Try

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw
        Catch oEx As Exception
            Dim obj As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oEx)
            obj.ErrorNumber = enuExceptionNumber.AU4x4103_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & obj.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw obj
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
        ' No unit-specific work runs in this stage, so the result comes from the base
        ' InitComplete, with the usual wrapping of any exception.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>Tâches de pré-test de la classe </summary>
    Public Overrides Function PreTest() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cMsgProcedureName As String = "PreTest"

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, cMsgProcedureName)

        Try

            'Tâches communes pour toutes les unités affectées
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' The three checks run in a fixed order, and each one returns its non-Ok state at
            ' once. For example, if CommonTasks fails, Activate is never called and the edit-mode
            ' and hidden-workbook checks never run.
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

            'Active l'application s'elle est invisible mais en cours
            My.Component.ApplicationManager.Activate()

            'Test si l'application Excel est active
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

            'Test si il y a au moins un flux Excel
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, "")
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw
        Catch oEx As Exception
            Dim obj As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oEx)
            obj.ErrorNumber = enuExceptionNumber.AU4x4103_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & obj.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw obj
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
        ' The base PreTest is reached only when all three checks have returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>Tâches de test de la classe </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim bFileExist As Boolean = False
        ' Starts at 1 so that the loop below builds the resource keys Name_Sheet_1, Name_Sheet_2
        ' and so on, in sheet order.
        Dim iNumWorkSheet As Integer = 1
        Dim bSheetNameExist As Boolean = True
        Const cMsgProcedureName As String = "Test"

        ' A new Result replaces whatever the caller passed in before any check runs. The caller
        ' therefore always receives a fresh object, even when an exception follows.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, cMsgProcedureName)

        Try

            ' Only the tail of each workbook name is compared, case-insensitively, with the
            ' destination name. For example, if Var_File_Name_Length is 8 and the destination name
            ' is "exo.xlsx", a workbook named "Copy exo.xlsx" matches. After Exit For, objWorkBook
            ' still holds the matched workbook for the checks below. If the length resource is not
            ' an integer, CInt throws and the error is reported under the Test error number.
            For Each objWorkBook In My.Component.ApplicationManager.Application.Workbooks
                If Right(objWorkBook.Name, CInt(Me.Resources.GetStringValue("Var_File_Name_Length"))).ToLower = Me.Resources.GetStringValue("File_DestinationName_1").ToLower Then
                    bFileExist = True
                    Exit For
                End If
            Next

            ' Grading is a chain of checks. Each failure sets Score to 0 and a response message
            ' taken from resources, then returns an Ok ReadyState. A wrong answer is therefore a
            ' normal result, not an error, and the trace end records which response key was given.
            If bFileExist Then
                'Le flux existe
                'Test si le répertoire dans lequel est enregistré le flux est celui d'aprentissage
                If objWorkBook.Path().ToLower <> Me.Paths(Me.Resources).ToLower Then
                    ' The folder where the matched workbook is saved must equal the working folder
                    ' used by Init, ignoring case. Otherwise the answer gets response B.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_B")
                    Return New ReadyState(EnuReadyState.Ok)
                End If

                'Test si le répertoire dans lequel est enregistré le flux est celui d'aprentissage
                If objWorkBook.FullName.ToLower <> Me.Paths(Me.Resources).ToLower Then
                    ' Mauvais flux d'enregistrée
                    If Right(My.Component.ApplicationManager.Application.ActiveWorkbook.Name, CInt(Me.Resources.GetStringValue("Var_File_Name_Length"))).ToLower <> Me.Resources.GetStringValue("File_DestinationName_1").ToLower Then
                        ' Response C is given only when the active workbook's name does not end
                        ' with the destination name, meaning some other workbook is in front.
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_C")
                        Return New ReadyState(EnuReadyState.Ok)
                    End If
                End If

            Else
                ' Le flux n'existe pas 
                result.Score = 0
                ' No open workbook name ended with the destination name, so the answer gets
                ' response A.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_A")
                Return New ReadyState(EnuReadyState.Ok)

            End If

            'Test sur le nombre de feuille
            If objWorkBook.Sheets.Count <> CInt(Me.Resources.GetStringValue("Total_Sheets")) Then
                ' The sheet count must equal Total_Sheets exactly. More sheets or fewer sheets
                ' both give response D.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_D")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' Sheets are compared in order, ignoring case, with Name_Sheet_1, Name_Sheet_2 and so
            ' on, and the loop stops at the first mismatch. Because the count was already checked,
            ' exactly Total_Sheets keys are looked up when every name matches.
            For Each objWorkSheet In objWorkBook.Sheets
                'Test sur le nom de la premiere et seconde feuille
                If objWorkSheet.Name.ToLower <> Me.Resources.GetStringValue("Name_Sheet_" & iNumWorkSheet).ToLower Then
                    bSheetNameExist = False
                    Exit For
                End If
                iNumWorkSheet += 1
            Next

            If bSheetNameExist = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_D")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            'Test que la cellule D11 de la feuille 1 contient un note
            objWorkSheet = CType(objWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' NoteText returns the text of the cell's comment. Unlike the sheet names, it must
            ' equal Comment_General exactly, including case. Sheets are indexed from 1.
            If objWorkSheet.Range("D11").NoteText <> Me.Resources.GetStringValue("Comment_General") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_D")
                Return New ReadyState(EnuReadyState.Ok)
            End If


            'Test que la cellule D11 de la feuille 2 contient un note
            objWorkSheet = CType(objWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)
            ' The second sheet must carry the same comment text in D11, and any difference also
            ' gives response D.
            If objWorkSheet.Range("D11").NoteText <> Me.Resources.GetStringValue("Comment_General") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Html_Response_D")
                Return New ReadyState(EnuReadyState.Ok)
            End If

            ' Full marks are given only when every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw
        Catch oEx As Exception
            Dim obj As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oEx)
            obj.ErrorNumber = enuExceptionNumber.AU4x4103_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & obj.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw obj
        Finally
            'Libération de la mémoire
            objWorkBook = Nothing
            ' Clears the local references on every exit path. No workbook is closed by this block.
            objWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName, "Ok")
        ' Ok is returned whatever the score, because the grade travels in result. The base Test is
        ' not called, and the trace is ended with the marker "Ok".
        Return New ReadyState(EnuReadyState.Ok)
    End Function

    ''' <summary>Tâches de finalisation du test de la classe</summary>
    Public Overrides Function TestComplete() As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cMsgProcedureName As String = "TestComplete"
        Dim objReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, cMsgProcedureName)
        Try

            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks reports None, every file in the working and template folders is
            ' closed first. A non-Ok result from that closing is returned in place of the original
            ' state. Any other non-Ok state is returned without closing anything.
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                If objReadyState.ReadyState = EnuReadyState.None Then
                    Dim objCloseReadyState As Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If objCloseReadyState.ReadyState <> EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                        Return objCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

            'Test si l'application Excel est active
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Checking for edit mode again here stops the cleanup before any workbook is closed.
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

            ' Closes the blank workbook that Init opened, found by the name saved in
            ' sInitFileName.
            My.Component.TestComplete.CloseFileName(sInitFileName)

            'Ferme le fichier de travail 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            'Ferme tout autre fichier qui aurait pu être ouvert
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Files are closed in this order: the blank workbook, then the working file, then any
            ' other files. If CloseOtherFiles fails, TestComplete returns here, and
            ' RestoreParamUser and the final folder sweep do not run.
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

            'Restore le profil utilisateur 
            My.Component.TestComplete.RestoreParamUser(Me.Resources, Me.Paths.SourceFilePath, pioUserParameters)

            'Ferme tous les fichiers qui ont été ouverts
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' A last sweep of the working and template folders, done after the user's settings
            ' have been restored.
            If objReadyState.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
                Return objReadyState
            End If

        Catch oWEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw
        Catch oEx As Exception
            Dim obj As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oEx)
            obj.ErrorNumber = enuExceptionNumber.AU4x4103_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & obj.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
            Throw obj
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, cMsgProcedureName)
        ' The base TestComplete is reached only after every close step and the restore have
        ' succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
