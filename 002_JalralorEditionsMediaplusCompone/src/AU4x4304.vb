' Grades an Excel exercise in which the range K4:K18 on the first sheet of a copied workbook must
' carry one particular conditional format. The class overrides the base manager's phases, and they
' run in this order: PreInit saves the user parameters, Init copies and opens the exercise file,
' InitComplete saves it, PreTest checks the application state, Test scores the range, and
' TestComplete closes files and restores the parameters. Each phase returns early with the first
' non-Ok ready state it meets, and otherwise defers to the base implementation. Test runs a fixed
' chain of private predicates, and the first one that fails sets a zero score and picks the
' feedback message.
Imports System.IO
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.My.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component

Imports AssignedUnit = Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports OExcel = Microsoft.Office.Interop.Excel

''' <summary>
''' Every phase and every grading predicate keeps the same error contract. A
''' WindowsApplicationException is rethrown unchanged so that its error number survives. Any other
''' exception is wrapped in a WindowsApplicationException that carries this class's own number from
''' enuExceptionNumber, written with Trace.TraceError, and then thrown.
''' </summary>
Friend Class AU4x4304
    Inherits V1.AssignedUnit.Manager


    ''' <summary>
    ''' Only the first member has an explicit value, so the others count up by one in declaration
    ''' order. Init_Error is therefore 2005112 and CorrectFormat_Error is 2005123, which means
    ''' inserting a member shifts every number after it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU4x4304_PreInit_Error = 2005111
        AU4x4304_Init_Error
        AU4x4304_InitComplete_Error
        AU4x4304_PreTest_Error
        AU4x4304_Test_Error
        AU4x4304_TestComplete_Error
        AU4x4304_CheckEmptyCell_Error
        AU4x4304_NoFormatCondition_Error
        AU4x4304_ManyFormatCondition_Error
        AU4x4304_TypeFormatCondition_Error
        AU4x4304_UniformFormatCondition_Error
        AU4x4304_CorrectCondition_Error
        AU4x4304_CorrectFormat_Error
    End Enum

    ''' <summary>
    ''' Set in PreInit and read back in TestComplete to restore the user's settings, so PreInit must
    ''' have completed before TestComplete is run on the same instance.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#Region "Propriétés"

    ''' <summary>
    ''' Guid de l'unité assignée
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid

            Return oGuid
        End Get
    End Property

    ''' <summary>
    ''' Gestion des chemins des fichiers 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Narrows the base-class path object to this component's Paths type; DirectCast throws
            ' if the stored object is of another type.
            Return DirectCast(Me.pioPaths, [Component].Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Effectue les vérifications de la phase de pré-initialisation.
    ''' Et La sauvegarde des paramètres utilisateur.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim sNameMethod As String

        sNameMethod = "PreInit"
        Call TraceHelp.DebutTrace(Me.GetType.ToString, sNameMethod)
        ' The steps run in this order: validate the application, run the common checks, then save
        ' the user parameters into pioUserParameters. A non-Ok result from the application check
        ' returns immediately, so no parameters are saved and MyBase.PreInit is not reached.
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'Vérifie la version de l'application
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok is passed back to the caller as is, and the base PreInit is
            ' skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Effectue les vérifications communes à tous les points
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde des paramètres utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)


        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_PreInit_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw WindowsAppEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
        ' The base PreInit is reached only when every check above passed without throwing.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    '''  Effectue les actions de la phase d'initialisation 
    '''   - Création du dossier cible
    '''   - Copie les fichiers sources dans le dossier "Mes Documents\Office 2007 Pas à Pas Microsoft "
    '''   - Renommage des fichiers (supprimer le mot "Source")
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim sNameMethod As String

        sNameMethod = "Init"
        Call TraceHelp.DebutTrace(Me.GetType.ToString, sNameMethod)
        Dim oFilesInfos As FileInfos
        Dim oFoldersInfos As FolderInfos
        Dim oWorkBook As OExcel.Workbook = Nothing
        Try
            ' Describes a one-file copy from the source folder to the destination folder returned
            ' by Paths(Resources). PreTest and TestComplete rebuild that same destination path, so
            ' the resource keys and the folder must stay consistent across the three methods.
            oFoldersInfos = New FolderInfos()
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)

            oFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)

            ' Copies the file first; the workbook is then opened by its full destination path
            ' built from the same File_DestinationName_1 resource, so the open only succeeds if
            ' this copy produced that file.
            FileSystem.FileCopy(oFoldersInfos)
            'Ouvre les fichiers

            oWorkBook = ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFoldersInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            
            ' Makes the opened workbook the active one, since the ActiveWindow call below works on
            ' whichever workbook is active.
            oWorkBook.Activate() 'Permet d'activer le classeur
            ' Hides the comment indicators for the whole Excel application, not only for this
            ' workbook.
            ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

            If oWorkBook IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' The last argument is the full path of the exercise folder under the personal folder,
            ' combined from Paths.PersonalFolder and Resources.JalralorExerciseFolder.
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_Init_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw WindowsAppEx
        Finally
            ' Clears the local references on every exit path, including when an exception was
            ' thrown.
            oWorkBook = Nothing
            oFilesInfos = Nothing
            oFoldersInfos = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Effectue les actions de la phase d'initialisation complémentaire 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim sNameMethod As String

        sNameMethod = "InitComplete"
        Call TraceHelp.DebutTrace(Me.GetType.ToString, sNameMethod)


        'Sauvegarde le classeur actif si il y en a un
        Try
            ' Saves whichever workbook is active, not necessarily the exercise file; the Count
            ' check keeps ActiveWorkbook from being used when no workbook is open.
            If ApplicationManager.Application.Workbooks.Count > 0 Then
                ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_InitComplete_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw WindowsAppEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Vérifie que l'application ainsi que le fichier sont dans l'état requis pour faire le test.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim sNameMethod As String

        sNameMethod = "PreTest"
        Call TraceHelp.DebutTrace(Me.GetType.ToString, sNameMethod)

        Dim oWorkBook As OExcel.Workbook = Nothing

        ' Each check runs only if every earlier one returned Ok, and the first failing state is
        ' returned to the caller. The order matters because the later checks use oWorkBook, which
        ' is passed into GetWorkBook together with the destination path that Init used.
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            Dim oRange As Object(,)

            'Vérifie les points communs
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Common checks come first; a failure here returns before the application is
            ' activated.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Vérifie que l'application est toujours active
            ApplicationManager.Activate()


            'Vérifie que l'application n'est pas en mode "Modification"
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Récupère le classeur actif
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, System.IO.Path.GetFullPath(System.IO.Path.Combine((Paths(Resources)), Resources.GetStringValue("File_DestinationName_1"))))
            ' After this call, oWorkBook is the object that the hidden-window, active-workbook,
            ' sheet-count, sheet-name, cell and comment checks all receive.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Vérifie que la fenetre du classeur n'est pahs cachée
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Vérifie que le classeur actif est bien celui de l'exercice    
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If


            'Vérifie que le classeur contient le bon nombre de feuilles  
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Vérifie que la feuille contient le nom de feuille indiqué  
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, 0)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            ' Builds a one-row, two-column array whose first column holds the sheet index 1 and
            ' whose second holds the address "K4:K18". That is the same sheet and range that Test
            ' later grades.
            oRange = New Object(0, 1) {}
            oRange(0, 0) = 1
            oRange(0, 1) = "K4:K18"

            'Vérifie que la cellule contient le nom de la cellule indiqué  
            oReadyState = My.Component.PreTest.IsValidCell(Resources, oWorkBook, oRange)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

            'Vérifie que le commentaire est bien située en bas à droite
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, 1, "N22")
            ' Checks the comment on sheet 1 against the cell address N22.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_PreTest_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
            Throw WindowsAppEx
        Finally
            ' Only the local reference is cleared; whatever GetWorkBook opened or activated stays
            ' in that state.
            oWorkBook = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, sNameMethod)
        ' Reached only when every check returned Ok, so the base PreTest decides the final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Vérifie la mise en forme conditionnelle de la plage
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState


        Dim oRange As Microsoft.Office.Interop.Excel.Range
        Dim oFeuilleActive As Microsoft.Office.Interop.Excel.Worksheet
        Dim oWorkBook As OExcel.Workbook = Nothing
        oFeuilleActive = Nothing
        oRange = Nothing

        ' The result is always replaced with a new instance, even when an exception follows, so
        ' the caller never receives its own object back.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Grades whichever workbook is active. PreTest is what checks that the active workbook is
        ' the exercise file, so calling Test without PreTest may grade a different workbook.
        oWorkBook = ApplicationManager.Application.ActiveWorkbook()

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            oFeuilleActive = oWorkBook.Sheets(1)
            ' K4:K18 spans 15 cells in one column; every predicate below enumerates these same
            ' cells.
            oRange = oFeuilleActive.Range("K4:K18")

            ' The order of the checks below is required, not cosmetic. UniformFormatCondition,
            ' CorrectCondition and CorrectFormat all read FormatConditions.Item(1) from every
            ' cell, and TypeFormatCondition reads item 1 through late binding. Those reads are
            ' only certain to find a condition after NoFormatCondition and ManyFormatCondition
            ' have shown that each cell has exactly one.
            If CheckEmptyCell(oRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' Example: if K4 to K17 each have one condition but K18 has none, this returns
                ' True and the answer is Html_Response_B with score 0.
                If NoFormatCondition(oRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' A cell with two or more conditions fails here, before any item-1 read can
                ' silently ignore its extra conditions.
                If ManyFormatCondition(oRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                If Not TypeFormatCondition(oRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Runs before CorrectCondition, so a range whose cells disagree with each other
                ' gets Html_Response_C instead of the generic wrong-condition message.
                If Not UniformFormatCondition(oRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Shares Html_Response_E with the type check above, so the message alone cannot
                ' tell which of the two failed.
                If Not CorrectCondition(oRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Reached only when every cell already has one condition with the expected
                ' operator and formula, so this check tests only the font, fill and borders.
                If Not CorrectFormat(oRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


                ' A full score requires passing all seven checks; there is no partial credit, and
                ' every failure scores 0.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_Test_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WindowsAppEx
        Finally
            oWorkBook = Nothing
            oFeuilleActive = Nothing
            oRange = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Every graded outcome, passing or failing, returns Ok; the grade is reported only through
        ' result, and the base Test is never called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As AssignedUnit.ReadyState

            'Effectue les vérifications communes 
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common checks fail, the method returns their state. When that state is None,
            ' it first closes the files in the destination and template folders, and if that close
            ' fails, the close's state is returned instead.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme les fichiers s'ils étaient déjà ouverts
                    Dim ocloseFilesInJalralorFoldersReadyState As AssignedUnit.ReadyState
                    ocloseFilesInJalralorFoldersReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ocloseFilesInJalralorFoldersReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ocloseFilesInJalralorFoldersReadyState
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Vérifie si le classeur n'est pas en  mode "édition de cellule"    
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' An active cell edit stops the closing sequence before any file is closed or any
            ' parameter restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Ferme le classeur actif
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Ferme les autres classeurs n'étant pas dans l'ensemble "FilesInJalralorFolder"  
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The steps from here on run in a fixed order: the working file (index 1) is closed,
            ' then the other workbooks are closed, then the user parameters saved in PreInit are
            ' restored, and finally the files in the destination and template folders are closed.
            ' A non-Ok result from CloseOtherFiles returns before the parameters are restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Ferme les fichiers s'ils étaient déjà ouverts    
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final close reuses the Paths(Resources) destination that Init copied into, so
            ' the copied exercise file is among the files it targets.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_TestComplete_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Vérifie si il ya de cellule vide
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckEmptyCell(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "CheckEmptyCell")
        Dim oCellule As OExcel.Range = Nothing
        Try
            For Each oCellule In oRange
                ' Stops at the first empty cell. Example: if K4:K18 all hold numbers except K9,
                ' the loop returns True on reaching K9 and the cells after it are not checked.
                If oCellule.Value Is Nothing Then
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell", "True")
                    Return True
                End If
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckEmptyCell du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_CheckEmptyCell_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "CheckEmptyCell", "False")
        ' False means all 15 cells held a value; an empty range would also return False, because
        ' the loop never runs.
        Return False
    End Function

    ''' <summary>
    ''' Vérifie si la cellule n'a pas de mise en forme conditionnelle
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function NoFormatCondition(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "NoFormatCondition")
        Dim oCellule As OExcel.Range = Nothing
        Dim oFormatConditions As OExcel.FormatConditions = Nothing
        Try
            For Each oCellule In oRange
                oFormatConditions = oCellule.FormatConditions
                ' True as soon as any one cell has zero conditions, not only when the whole range
                ' is unformatted.
                If oFormatConditions.Count = 0 Then
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition", "True")
                    Return True
                End If
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NoFormatCondition du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_NoFormatCondition_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
            oFormatConditions = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "NoFormatCondition", "False")
        Return False
    End Function
    ''' <summary>
    ''' vérifie si il y a plusieurs format condition dans la cellule
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ManyFormatCondition(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "ManyFormatCondition")
        Dim oCellule As OExcel.Range = Nothing
        Dim oFormatConditions As OExcel.FormatConditions = Nothing
        Try
            For Each oCellule In oRange
                oFormatConditions = oCellule.FormatConditions
                ' True as soon as any cell has more than one condition; cells with none are not
                ' reported here, because NoFormatCondition already ran.
                If oFormatConditions.Count > 1 Then
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition", "True")
                    Return True
                End If
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ManyFormatCondition du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_ManyFormatCondition_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
            oFormatConditions = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "ManyFormatCondition", "False")
        Return False
    End Function

    ''' <summary>
    ''' Vérifie si les types de mise en forme conditon sont les mêmes 
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TypeFormatCondition(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TypeFormatCondition")
        Dim oCellule As OExcel.Range = Nothing
        Dim oFormatConditions As OExcel.FormatConditions = Nothing
        Dim oformatCondition As Object = Nothing
        Dim iType As Microsoft.Office.Interop.Excel.XlFormatConditionType
        oformatCondition = Nothing

        Try
            For Each oCellule In oRange
                oFormatConditions = oCellule.FormatConditions
                ' Reads FormatConditions item 1 through reflection (late binding), so the result
                ' is an untyped object. The Type property is then read from that object the same
                ' way.
                oformatCondition = oFormatConditions.GetType().InvokeMember("Item", System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.GetProperty, Nothing, oFormatConditions, New Object() {1})
                iType = oformatCondition.GetType().InvokeMember("Type", System.Reflection.BindingFlags.GetProperty, Nothing, oformatCondition, New Object() {})
                ' Any cell whose first condition's Type differs from 1 ends the scan with False;
                ' True needs all 15 cells to match.
                If iType <> 1 Then
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition", "False")
                    Return False
                End If
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TypeFormatCondition du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_TypeFormatCondition_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
            oFormatConditions = Nothing
            oformatCondition = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "TypeFormatCondition", "True")
        Return True
    End Function
    ''' <summary>
    ''' Vérifie si la mise en forme est uniforme 
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UniformFormatCondition(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "UniformFormatCondition")
        Dim oCellule As OExcel.Range = Nothing
        ' Holds the formula of the K4 reference cell; the comparisons below use it for every other
        ' cell.
        Dim sFormule As String = ""
        ' Holds K4's operator. If K4 is never enumerated, it keeps its default of 0 and sFormule
        ' stays empty, and every comparison runs against those defaults.
        Dim iOperator As Integer
        Try
            For Each oCellule In oRange
                Dim oformatCondition1 As OExcel.FormatCondition = oCellule.FormatConditions.Item(1)
                'Vérifie la premiere cellule 
                If (oCellule.Address() = "$K$4") Then
                    ' K4 is the first cell of K4:K18 that the loop reaches, and Address() gives
                    ' the absolute form "$K$4", so the reference is recorded before any
                    ' comparison.
                    iOperator = oformatCondition1.Operator
                    sFormule = oformatCondition1.Formula1.ToString()
                Else
                    Dim fNewCondition As Boolean = True
                    Dim fNewFormula As Boolean = True

                    ' Example: if K4 has operator 5 with Formula1 "=130" and K7 has operator 5
                    ' with "=120", the operator matches but the formula does not, so fNewFormula
                    ' becomes False and the method returns False.
                    If oformatCondition1.Operator <> iOperator Then
                        fNewCondition = False
                    End If
                    If oformatCondition1.Formula1 <> sFormule Then
                        fNewFormula = False
                    End If
                    ' Either mismatch is enough to fail, so both the operator and the formula have
                    ' to equal K4's in every later cell.
                    If Not fNewCondition Or Not fNewFormula Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition", "False")
                        Return False
                    End If
                End If
                oformatCondition1 = Nothing
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction UniformFormatCondition du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_UniformFormatCondition_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "UniformFormatCondition", "True")
        Return True
    End Function
    ''' <summary>
    ''' Verifie si les condition sont correct 
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CorrectCondition(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "CorrectCondition")
        Dim oCellule As OExcel.Range = Nothing
        Try
            For Each oCellule In oRange
                ' Item(1) is the only condition in each cell, since ManyFormatCondition has
                ' already run.
                Dim oformatCondition1 As OExcel.FormatCondition = oCellule.FormatConditions.Item(1)
                'Vérifie les condition 
                If oformatCondition1.Operator <> 5 Or oformatCondition1.Formula1() <> "=130" Then
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition", "False")
                    Return False
                End If
                oformatCondition1 = Nothing
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectCondition du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_CorrectCondition_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectCondition", "True")
        Return True
    End Function
    ''' <summary>
    ''' Verifie si la mise en forme est correct 
    ''' </summary>
    ''' <param name="oRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CorrectFormat(ByVal oRange As OExcel.Range) As Boolean
        Call TraceHelp.DebutTrace(Me.GetType.ToString, "CorrectFormat")
        Dim oCellule As OExcel.Range = Nothing
        Dim border As Microsoft.Office.Interop.Excel.Border = Nothing

        Try
            For Each oCellule In oRange
                ' Each cell's single condition must meet every font and fill test below. The font
                ' ColorIndex must be 9 and the font Color &H6009C, both via CInt.
                ' Interior.PatternColorIndex and Interior.TintAndShade must be DBNull, and
                ' Interior.Color must be 0. Because Or evaluates every operand, a DBNull from a
                ' CInt operand raises a cast error, which the generic catch wraps as
                ' CorrectFormat_Error.
                Dim oformatCondition1 As OExcel.FormatCondition = oCellule.FormatConditions.Item(1)
                'Mise en forme 
                If CInt(oformatCondition1.Font.ColorIndex) <> 9 Or CInt(oformatCondition1.Font.Color) <> &H6009C Or Not IsDBNull(oformatCondition1.Interior.PatternColorIndex) Or CInt(oformatCondition1.Interior.Color) <> 0 Or Not IsDBNull(oformatCondition1.Interior.TintAndShade) Then
                    Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectFormat", "False")
                    Return False
                End If
                'Bordure de la condition 
                For Each border In oformatCondition1.Borders
                    border = border
                    ' Applies to every border in the condition's Borders collection, so a single
                    ' border whose LineStyle, TintAndShade or Weight is not DBNull, or whose Color
                    ' is not 0, fails the whole range. A DBNull Color makes CInt throw, which is
                    ' wrapped the same way as above.
                    If Not IsDBNull(border.LineStyle) Or Not IsDBNull(border.TintAndShade) Or Not IsDBNull(border.Weight) Or CInt(border.Color) <> 0 Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectFormat", "False")
                        Return False
                    End If
                Next border
                oformatCondition1 = Nothing
            Next oCellule
        Catch ex As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectFormat")
            Throw
        Catch ex As Exception
            Dim WindowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectFormat du point : " + Me.GetType.ToString, ex)
            WindowsAppEx.ErrorNumber = enuExceptionNumber.AU4x4304_CorrectFormat_Error
            Trace.TraceError("Error : " + WindowsAppEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectFormat")
            Throw WindowsAppEx
        Finally
            oCellule = Nothing
            border = Nothing
        End Try
        Call TraceHelp.FinTrace(Me.GetType.ToString, "CorrectFormat", "True")
        ' True only after every cell and every border passed, which lets Test award the full
        ' score.
        Return True
    End Function

#End Region

End Class
