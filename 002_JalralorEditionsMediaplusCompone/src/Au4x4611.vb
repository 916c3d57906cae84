''' <summary>
''' Runs one Excel pivot-table exercise through a fixed sequence of phases: PreInit, Init,
''' InitComplete, PreTest, Test and TestComplete. PreInit checks the host application and saves the
''' user's Excel settings in pioUserParameters, which TestComplete hands back to RestoreParamUser,
''' so PreInit has to run first for the restore to get the saved values. Init copies the template
''' into the working folder and opens that copy, InitComplete saves it, and PreTest checks in turn
''' that the edit mode, workbook, sheets and comment are as expected before Test grades the pivot
''' table on the second sheet. Test writes a score of 0 or 100 and a message key into the Result.
''' Every phase opens a trace with DebutTrace, closes it with FinTrace on each exit path, and wraps
''' unexpected exceptions in a WindowsApplicationException that carries a number from
''' enuExceptionNumber.
''' </summary>
Friend Class AU4x4611
    Inherits Client.Plugin.Base.V1.AssignedUnit.Manager

#Region " Déclaration des variables "
' Permet d'initialiser les classes executables
'################################################
' Objet de paramétres de la session
Private pioUserParameters As Tools.UserParameters
#End Region


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Guid de la classe 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get

            Return New System.Guid()

        End Get

    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet d'affecter l'objet Paths
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Gére la lisibilité de la fonction 
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the inherited pioPaths field to Component.Paths so the callers here can reach
            ' SourceFilePath, Item(Resources) and TemplateFolder. CType throws if the stored
            ' object is of another type. Because the property is Shadows, code that reaches it
            ' through the base type gets the base property, not this one.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes straight into the inherited field, so this property and the base class share
            ' one Paths object.
            Me.pioPaths = Value
        End Set
    End Property


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Prise en charge de l'initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each DebutTrace here is paired with a FinTrace on every way out: the early return, both
        ' Catch blocks and the normal end.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState


            ' Vérifie que le projet tourne pour la bonne application
            '-------------------------------------------------------
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than OK goes back to the caller unchanged. The common tasks, the
            ' settings save and MyBase.PreInit are then skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If


            ' Effectue les taches communes entre toutes les Assigned Units
            '-------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

' Keeps the user's settings for TestComplete to restore. If an earlier step returns or throws, the
' field stays Nothing.
pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)
 
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and stack, because Throw rethrows it as is. Only the trace is closed here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, with the original as the inner exception, and tagged
            ' with this phase's number so the failing phase can be told from the log.
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_PreInit_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit supplies the final state, and it is reached only when the application
        ' check returned OK and no step threw.
        Return MyBase.PreInit()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Prise en charge de l'initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFilesInfos As Client.Plugin.Base.Component.FileInfos
        Dim oFoldersInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oObjWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Prépare l'environnement
            '------------------------
            oFoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The template is read from the source path and copied into the per-resource working
            ' folder. Test and PreTest later look for the file in that same working folder.
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths.Item(Resources)

            ' One source/destination pair is built from the keys File_SourceName_1 and
            ' File_DestinationName_1. The destination key is used again to open the copy and, in
            ' PreTest, to find it.
            oFilesInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)

            ' Copie le fichier template dans le dossier de travail de l'utilisateur
            '----------------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            ' Ouvre le fichier dans le dossier de travail (pas le template)
            '--------------------------------------------------------------
            oObjWb = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the copy makes it the ActiveWorkbook, which InitComplete saves and Test
            ' reads.
            oObjWb.Activate()
            ' Turns off Excel's comment indicators for the whole application. That setting belongs
            ' to the user-level settings saved in PreInit.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator
            ' Agrandit la fenêtre de l'application
            If Not oObjWb Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            ' PersonalFolder is reached by casting Paths to the interface type. It is then
            ' combined with the exercise folder name and made absolute before it is passed to
            ' FinalTasks.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(CType(Paths, Client.Plugin.Interfaces.V1.Component.Paths).PersonalFolder, Resources.JalralorExerciseFolder)))


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_Init_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Clearing these references only drops the managed handles. The workbook stays open in
            ' Excel for the later phases.
            oObjWb = Nothing
            oFilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de finaliser l'initialisation d'un exercice
    ''' </summary>
    ''' <returns>Un enum de la class ReadyState qui représente le statut de la méthode</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Sauvegarde le fichier de travail
            '---------------------------------
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                ' Saves whatever workbook is active. After Init that is the working copy, unless
                ' the user has switched. The Count test stops ActiveWorkbook from being used when
                ' no workbook is open.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If


        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_InitComplete_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Prise en charge de l'initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The checks run in a fixed order and stop at the first state that is not OK. That state
        ' is returned, so the user sees only the first problem found.
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oObjWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Effectue les taches communes entre toutes les Assigned Units
            '-------------------------------------------------------------
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' When the common tasks fail, the window is not activated and no workbook check runs.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie si la fenêtre de l'application est bien active.
            My.Component.ApplicationManager.Activate()

            ' Vérifie que l'utilisateur est bien en mode édition
            '---------------------------------------------------
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check runs after Activate, so it applies to the application window
            ' that was just brought forward.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie si le classeur "Calc_Client_1" est toujours présent               
            '---------------------------------------------------------------------------
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oObjWb, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.Item(Resources), Resources.GetStringValue("File_DestinationName_1"))))
            ' oObjWb starts as Nothing. Every later check and the Sheets.Item(2) call use it, so
            ' they depend on GetWorkBook having found the working copy by its full path.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Or le classeur ne se trouve pas masqué
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Checks that the working copy is not hidden, using the file name alone rather than
            ' the full path.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie si le classeur "Calc_Client_1" de l'utilisateur est actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oObjWb)
            ' Test reads ActiveWorkbook instead of opening by path, so this check is what makes
            ' that read land on the working copy.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie si le classeur contient le bon nombre de feuille
            '---------------------------------------------------------
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oObjWb)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie si les feuilles contiennent les bonnes valeurs
            '-------------------------------------------------------
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oObjWb, 0)
            ' The sheet-name check is given 0 as its extra argument, passed through unchanged.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie que la feuille active en cours
            '---------------------------------------
            oReadyState = My.Component.PreTest.IsSheetActive(Resources, oObjWb.Sheets.Item(2))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Vérifie que la présence des commentaires
            '-----------------------------------------
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oObjWb, 1, "K79")
            ' The sheet argument 1 and the address "K79" are passed through unchanged to the
            ' comment check.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_PreTest_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        Finally
            ' Only the local reference is cleared. The workbook stays open for Test.
            oObjWb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Prise en charge des tests de la classe
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' A new Result replaces whatever the caller passed in, so no score or message from an
        ' earlier call can remain.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' ------------------------------------------------------------------------
        '
        ' 1 / Déclaration des variables
        '
        ' ------------------------------------------------------------------------
        Dim objWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWSh As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objPivotTables As Microsoft.Office.Interop.Excel.PivotTables = Nothing
        Dim objPivotTable As Microsoft.Office.Interop.Excel.PivotTable = Nothing

        objWb = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Reads the second sheet of the active workbook, the same sheet whose activation PreTest
        ' checked.
        objWSh = objWb.Sheets.Item(2)
        objPivotTables = objWSh.PivotTables()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' vérifie que la feuille active contient la table au brut
            If objPivotTables.Count = 0 Then

                ' A failed answer still returns state OK. The ReadyState only reports that grading
                ' ran, and the Result carries the grade.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' vérifie que le tableau au brut est unique
            If objPivotTables.Count > 1 Then

                ' With two or more tables the answer is rejected before any table is examined, and
                ' message A is returned whichever table might be correct.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' At this point the count is exactly 1, so Item(1) is the only table on the sheet.
            objPivotTable = objPivotTables.Item(1)

            ' Vérifie que la table au brut et créée sur la plage de cellules
            If objPivotTable.SourceData.ToString <> Resources.GetStringValue("Var_PivotSource1") And objPivotTable.SourceData.ToString <> Resources.GetStringValue("Var_PivotSource2") Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If


            ' Vérifie que le champ ligne
            If isCorrectRowField(objPivotTable) = False Then

                ' The row-field check comes after the source check, so a table that is wrong in
                ' both ways reports only message C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

                ' Vérifie que le champ colonne
            If isCorrectColumnField(objPivotTable) = False Then

                ' Each failed check returns at once, so at most one message is given per attempt.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Vérifie qu'il y a deux champs données
            If CType(objPivotTable.DataFields, Microsoft.Office.Interop.Excel.PivotFields).Count <> 2 Then

                ' The count must be exactly two. A table with one or three data fields gets
                ' message H before any field is examined.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Vérifie que le premier champ données est calculé en somme
            If CType(objPivotTable.DataFields(1), Microsoft.Office.Interop.Excel.PivotField).Function <> Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlSum Then

                ' DataFields(1) is the first data field in pivot order. Its function is checked
                ' before its source, so a wrong function hides a wrong source.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Vérifie que le premier champ données correspond à la consigne
            If CType(objPivotTable.DataFields(1), Microsoft.Office.Interop.Excel.PivotField).SourceName <> Resources.GetStringValue("Var_PivotResult") Then

                ' SourceName is the name of the source column the field summarises, compared
                ' against the key Var_PivotResult.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If


            ' Vérifie que le deuxième champ données est calculé en maximum
            If CType(objPivotTable.DataFields(2), Microsoft.Office.Interop.Excel.PivotField).Function <> Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlMax Then

                ' The second data field must use Max, while the first must use Sum, so swapping
                ' their order fails here or at the Sum check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Vérifie que le deuxième champ données correspond à la consigne
            If CType(objPivotTable.DataFields(2), Microsoft.Office.Interop.Excel.PivotField).SourceName <> Resources.GetStringValue("Var_PivotResult") Then

                ' Both data fields are compared against the same key Var_PivotResult, so a passing
                ' table summarises one source column twice, once with Sum and once with Max.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_J")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
            End If

            ' Notes de l'exercice
            result.Score = 100
            ' A score of 100 is reached only when every check above has passed. Test gives no
            ' partial marks, only 0 or 100.
            result.Message = Resources.HtmlWellDone

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_Test_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        Finally
            ' The Finally also runs on each early Return inside the Try, so the references are
            ' cleared on every path through the block.
            objWb = Nothing
            objWSh = Nothing
            objPivotTables = Nothing
            objPivotTable = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns its own OK state here instead of calling the base
        ' method. This line is reached only when all checks pass.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK)
    End Function


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Prise en charge de l'initialisation de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Vérifie que les ports COM sont OK
            '----------------------------------
            Dim oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                ' Cas du serveur COM occupé
                ' Ce cas de figure correspond au cas ou le robot test n'a pas réussi à contacter le serveur COM
                ' Donc pas la peine de fermer les fichiers dans le serveur.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState
                    ' When the state is exactly None, the files in the working and template
                    ' folders are closed anyway. If that close fails, its state is returned.
                    ' Otherwise the original None state is returned.
                    oReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Both None and any other state that is not OK end here, so the user's Excel
                ' settings are not restored on this path.
                Return oReadyState
            End If
            ' Vérifie que l'utilisateur est bien en mode édition
            '---------------------------------------------------
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit-mode check as in PreTest is run before any file is closed.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' Closes the working file, with 1 passed as an argument. Its result is not checked, so
            ' the sequence goes on whatever it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Ferme les autres fichiers ouverts
            '----------------------------------
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Other open files are closed before the settings are restored. If this fails,
            ' RestoreParamUser and the final close are skipped.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            ' Restaure les paramètres utilisateur d'Excel
            '--------------------------------------------
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            ' Ferme les fichiers
            '-------------------
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Item(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The last step closes the files in both the working folder and the template folder,
            ' after RestoreParamUser was given the settings saved in PreInit.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.OK Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_TestComplete_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de détermine si le champ sélectionner est Row
    ''' </summary>
    ''' <param name="opivottable">Page contenant le tableau croisé dynamique</param>
    ''' <returns>La valeur de la fonction</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Private Function isCorrectRowField(ByVal opivottable As Microsoft.Office.Interop.Excel.PivotTable) As Boolean
        ' Walks RowFields and returns True at the first field whose Name equals Var_PivotRow, so
        ' extra row fields are allowed. For example, fields [Region, Var_PivotRow] return True on
        ' the second pass, and an empty collection falls through to False.
        Dim ofields As Microsoft.Office.Interop.Excel.PivotField = Nothing
        Dim ocollfields As Microsoft.Office.Interop.Excel.PivotFields = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectRowField")
        Try

            ocollfields = opivottable.RowFields

            For Each ofields In ocollfields

                ' Name is compared here, while the data fields in Test are compared by SourceName,
                ' so a renamed row field does not match.
                If ofields.Name = Resources.GetStringValue("Var_PivotRow") Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectRowField", "True")
                    Return True
                End If

            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectRowField")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isCorrectRowField de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_isCorrectRowField_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectRowField")
            Throw oEx
        Finally
            ' Runs on the Return True path as well, so the references are cleared whichever way
            ' the loop ends.
            ofields = Nothing
            ocollfields = Nothing
        End Try

        ' Reached only when no row field matched, and the trace records "False" so that outcome
        ' can be seen in the log.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectRowField", "False")
        Return False

    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de détermine si le champ sélectionner est Column
    ''' </summary>
    ''' <param name="opivottable">Page contenant le tableau croisé dynamique</param>
    ''' <returns>La valeur de la fonction</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------
    Private Function isCorrectColumnField(ByVal opivottable As Microsoft.Office.Interop.Excel.PivotTable) As Boolean

        Dim ofields As Microsoft.Office.Interop.Excel.PivotField = Nothing
        Dim ocollfields As Microsoft.Office.Interop.Excel.PivotFields = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectColumnField")
        Try

            ' Mirrors isCorrectRowField over ColumnFields with the key Var_PivotColumn. Any column
            ' field with that Name is enough, whatever other column fields there are.
            ocollfields = opivottable.ColumnFields

            For Each ofields In ocollfields

                If ofields.Name = Resources.GetStringValue("Var_PivotColumn") Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectColumnField", "True")
                    Return True
                End If

            Next

        Catch ex As Jalralor.Editions.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectColumnField")
            Throw
        Catch ex As Exception
            Dim oEx = New Jalralor.Editions.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isCorrectColumnField de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = CInt(enuExceptionNumber.AU4x4611_isCorrectColumnField_Error)
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectColumnField")
            Throw oEx
        Finally
            ofields = Nothing
            ocollfields = Nothing
        End Try

        ' Reached only when the loop found no matching column field, or when there were no column
        ' fields at all.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectColumnField", "False")
        Return False

    End Function


#Region "enuExceptionNumber"
''' <summary>
''' Only the first member has a set value. Each following member is one more than the one before, so
''' Init is PreInit's value plus 1 and isCorrectColumnField is plus 7. These values go into
''' ErrorNumber, so inserting or reordering members shifts every number after that point.
''' </summary>
Friend Enum enuExceptionNumber
' Pas d'enum au 1er enregistrement
' Ajouter AU4x4611_ + Num du RG à chaque ajout
' Ajout Une ligne chaque à fois qu'une exception est créée
AU4x4611_PreInit_Error = 2005494
AU4x4611_Init_Error
AU4x4611_InitComplete_Error
AU4x4611_PreTest_Error
AU4x4611_Test_Error
AU4x4611_TestComplete_Error
        ''' <summary>
        ''' New members are added at the end so that the numbers already in use keep their values.
        ''' </summary>
        AU4x4611_isCorrectRowField_Error
        AU4x4611_isCorrectColumnField_Error

End Enum
#End Region

End Class
