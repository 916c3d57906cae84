' Runs one Excel exercise through the base manager's staged lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the Office application and saves
' the user's settings into pioUserParameters. Init copies the exercise workbook into the working
' folder and opens it, and InitComplete saves it. PreTest runs a chain of checks, and the first
' one that is not Ok decides the returned state. Test scores the size of a named text box against
' expected resource values. TestComplete closes the files and restores the settings that PreInit
' saved, so both stages must run on the same instance.
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.Component
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Jalralor.Editions.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Mediaplus.Components.Office.V2007.Excel.AssignedUnits.Tools

Imports Wd_2007 = Microsoft.Office.Interop.Word
Imports Xl_2007 = Microsoft.Office.Interop.Excel

''' <summary>
''' Each override logs a start trace and an end trace on every exit path. It rethrows
''' WindowsApplicationException unchanged and wraps any other exception with the error number
''' reserved for that stage.
''' </summary>
Friend Class AU4x4416
    Inherits Global.Jalralor.Editions.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

#Region "Enumerations"
    ''' <summary>
    ''' Enumération des numéros d'erreur situés dans la reserve de numérotation
    ''' Reserve = De 2005311 à 2005320
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' The catch blocks below assign these values as literal numbers rather than through the
        ''' enum, so renumbering an entry here means editing the matching ErrorNumber assignment as
        ''' well.
        ''' </summary>
        AU4x4416_PreInit_Error = 2005311
        AU4x4416_Init_Error = 2005312
        AU4x4416_InitComplete_Error = 2005313
        AU4x4416_PreTest_Error = 2005314
        AU4x4416_Test_Error = 2005315
        AU4x4416_TestComplete_Error = 2005316

    End Enum


#End Region

#Region "Variables"

    ''' <summary>
    ''' Set in PreInit and read back in TestComplete by RestoreParamUser; it stays Nothing if
    ''' PreInit returned early or failed, and that Nothing is what TestComplete then passes on.
    ''' </summary>
    Private pioUserParameters As Tools.UserParameters

#End Region

#Region "Constructor"

#End Region

#Region "Property"

    ''' <summary>
    ''' Guid de l'unité affectée 
    ''' </summary>
    ''' <value></value>
    ''' <returns>l'identifiant unique de l'unité affectée</returns>
    ''' <remarks></remarks>
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim oGuid As System.Guid
            Return oGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so that callers here get the inherited pioPaths field cast to
    ''' Component.Paths; the setter writes to that same base field.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes de la classe de base AUM"

    ''' <summary>
    ''' A non-Ok state from IsValidApplication is returned as is, which skips both the settings save
    ''' and MyBase.PreInit; only a full success reaches the base call.
    ''' </summary>
    Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const cstrMethodName As String = NameOf(PreInit)

        TraceHelp.DebutTrace(Me.GetType.ToString, cstrMethodName)

        Try

            'Vérification de la version de l'office valide
            Dim oRet As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Any state other than Ok counts as a refusal here, including a None state.
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)
                Return oRet
            End If

            'Execution des taches communes a toutes les unités affectées
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'Sauvegarde de l'environnement de travail de l'utilisateur
            pioUserParameters = My.Component.PreInit.SaveParamUser(Resources, Paths.SourceFilePath)

        Catch ex As WindowsApplicationException

            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and is passed on without extra logging.
            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw

        Catch ex As Exception

            ' The original exception becomes the inner exception, so its stack trace stays
            ' available in the logged ToString output.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = 2005311
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

        ' The base result is returned only after the settings were saved, so any later stage can
        ' rely on pioUserParameters having been filled.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file to the user's working folder under a new name and opens that copy,
    ''' not the source. It then hands the source path and the exercise folder under PersonalFolder
    ''' to FinalTasks.
    ''' </summary>
    Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Const cstrMethodName As String = NameOf(Init)

        TraceHelp.DebutTrace(Me.GetType.ToString, cstrMethodName)

        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oWkbSource As Xl_2007.Workbook = Nothing

        Try
            ' One FileInfos entry pairs the File_SourceName_1 key with the File_DestinationName_1
            ' key. FileCopy works through FileInfosList, so more files would each need their own
            ' entry.
            oFolderInfos = New FolderInfos

            'Récupération des chemins
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The destination folder is the value Paths gives for Resources. PreTest and
            ' TestComplete rebuild the same path the same way, so these three places must stay in
            ' step.
            oFolderInfos.DestinationFolder = Paths(Resources)

            'Chargement des éléments
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copie des fichiers vers le dossier de travail de l'utilisateur
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du fichier 
            oWkbSource = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.GetFullPath(System.IO.Path.Combine(oFolderInfos.DestinationFolder, Resources.GetStringValue("File_DestinationName_1"))))
            ' Activating the copy makes it the ActiveWorkbook, which InitComplete saves and Test
            ' reads.
            oWkbSource.Activate()

            ' DisplayCommentIndicator is an application-wide Excel setting, not a workbook
            ' setting.
            My.Component.ApplicationManager.Application.DisplayCommentIndicator = False


            If Not oWkbSource Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl_2007.XlWindowState.xlMaximized
            End If

            'Execution des taches communes a toutes les unités affectées pour supprimer les fichiers
            My.Component.Init.FinalTasks(Resources, Paths.SourceFilePath, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths.PersonalFolder, Resources.JalralorExerciseFolder)))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = 2005312
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)
            Throw oEx

        Finally

            ' Only the local references are cleared here; the workbook itself stays open in Excel
            ' for the learner.
            oWkbSource = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Saves whichever workbook is active after Init, provided at least one is open. With zero
    ''' workbooks the save is skipped rather than letting ActiveWorkbook fail.
    ''' </summary>
    Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Const cstrMethodName As String = NameOf(InitComplete)

        TraceHelp.DebutTrace(Me.GetType.ToString, cstrMethodName)

        Try
            ' Workbooks.Count guards the save but does not confirm that the active workbook is the
            ' exercise copy.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = 2005313
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)


        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns a ReadyState, and the method stops at the first one that is not Ok.
    ''' Reordering the checks therefore changes which message the learner sees when several
    ''' conditions fail at once.
    ''' </summary>
    Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Const cstrMethodName As String = NameOf(PreTest)

        TraceHelp.DebutTrace(Me.GetType.ToString, cstrMethodName)

        ' Filled ByRef by GetWorkBook from the full path of the working copy. The later checks
        ' (active workbook, sheet count, sheet names, comment, text box) all inspect this
        ' reference, so GetWorkBook must run before them.
        Dim oWkbActive As Xl_2007.Workbook = Nothing
        Dim oRet As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            'Vérifie si le fichier Jalralor est ouvert et Si son path correspond bien au chemin indiqué dans le document d'instructions
            'Vérifie si un fichier avec le même nom existe dans un autre dossier
            'Stocke le chemin d'accès complet de l'exo dans Desti
            oRet = My.Component.PreTest.CommonTasks(Resources)

            ' CommonTasks goes first, and its state is returned before the application windows are
            ' brought forward by Activate.
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Mise en avant d'Editions Jalralor et Mediaplus dans l'ordre Z
            My.Component.ApplicationManager.Activate()

            'Test si le document est en mode edition
            oRet = My.Component.PreTest.IsInEditMode(Resources)

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Verifie que le fichier de travail est charge dans Jalralor
            oRet = My.Component.PreTest.GetWorkBook(Resources, oWkbActive, System.IO.Path.GetFullPath(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_1"))))

            ' If the working copy cannot be found, oWkbActive is not used, because the method
            ' returns here.
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Verifie que le fichier de travail n'est pas charge 2 fois dans Jalralor
            oRet = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Verifie que le fichier de travail est le document actif
            oRet = My.Component.PreTest.IsWorkBookActive(Resources, oWkbActive)

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Vérifier si il n'y a qu'une seul feuille dans le classeur
            oRet = My.Component.PreTest.IsSheetNumberOK(Resources, oWkbActive)

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Vérifier que le nom des feuilles du classeurs correspond au datas
            oRet = My.Component.PreTest.IsSheetsNameOK(Resources, oWkbActive, 0)

            ' The checks that follow pass 1 as the sheet index, 1 being the first sheet in Excel's
            ' Sheets collection, and I9 as the cell holding the comment.
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Test pour verifier que les commentaires modifies par l'apprenant sont enregcorrect
            oRet = My.Component.PreTest.IsCommentOK(Resources, oWkbActive, 1, "I9")

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Test si les textbox existent
            oRet = My.Component.PreTest.IsTextBoxOK(Resources, oWkbActive, 1)

            ' The text-box check runs last, so Test can read the shape only after every earlier
            ' condition held.
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = 2005314
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw oEx

        Finally
            oWkbActive = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

        ' MyBase.PreTest is reached only when all the checks above returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' The returned ReadyState is Ok whenever the measurement ran, whether or not the answer is
    ''' right; the outcome lives in result.Score, 0 or 100, and in result.Message.
    ''' </summary>
    Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Const cstrMethodName As String = NameOf(Test)
        Dim oWkbActive As Xl_2007.Workbook = Nothing
        Dim oWksheet As Xl_2007.Worksheet = Nothing
        Dim oTextBox As Xl_2007.Shape = Nothing
        Dim oCommon As New Tools.Common

        ' result is replaced before anything else, so the caller gets a fresh Result even when an
        ' exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' Read before the Try, so a failure on this line escapes without the 2005315 wrapping and
        ' without the end trace.
        oWkbActive = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, cstrMethodName)

        Try

            oWksheet = oWkbActive.Sheets(1)

            ' If no shape carries the Var_NameTextBox name, Shapes.Item raises. The Catch below
            ' then wraps that as a Test error instead of returning a score of 0.
            oTextBox = oWksheet.Shapes.Item(Resources.GetStringValue("Var_NameTextBox"))

            Dim strHeight As String
            Dim strWidth As String

            ' When MeasurementUnit equals 1 the Var_ keys are used, otherwise the Var1_ keys, so
            ' each setting has its own pair of expected sizes in the resources.
            If My.Component.ApplicationManager.Application.MeasurementUnit = 1 Then

                strHeight = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_HeightTextBox"))
                strWidth = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var_WidthTextBox"))

            Else

                strHeight = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var1_HeightTextBox"))
                strWidth = oCommon.convertDecimalSeparator(Resources.GetStringValue("Var1_WidthTextBox"))

            End If

            ' The check compares text, not numbers. Math.Round(56.694, 2) gives 56.69, and
            ' ToString writes it in the current culture, for example "56.69" or "56,69". A
            ' trailing zero is dropped: 56.7 becomes "56.7", not "56.70". The expected value,
            ' after convertDecimalSeparator, must match that text character for character.
            If Math.Round(oTextBox.Height, 2).ToString() <> strHeight Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName, "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Width is checked only when the height matched, so a box wrong in both sizes gets the
            ' Html_Response_A message.
            If Math.Round(oTextBox.Width, 2).ToString() <> strWidth Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName, "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when both rounded sizes match their expected text.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = 2005315
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw oEx

        Finally

            ' Only the interop references are released; the workbook stays open for TestComplete
            ' to close.
            oWkbActive = Nothing
            oWksheet = Nothing
            oTextBox = Nothing
            oCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the exercise and restores the user's environment in this order: the working file,
    ''' then the other files, then the settings saved in PreInit, and finally a check that the
    ''' exercise folders hold no open file.
    ''' </summary>
    Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Const cstrMethodName As String = NameOf(TestComplete)

        TraceHelp.DebutTrace(Me.GetType.ToString, cstrMethodName)

        Try
            'Verifie si 1 document est ouvert 
            Dim oRet As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks first tries the folder-closing step. If that step
                ' fails, its own state is returned; if it succeeds, the original None state is
                ' returned anyway, so the base method is not reached on this path.
                If oRet.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' The working folder and TemplateFolder, both taken for Resources, are the two
                    ' folders covered by this step.
                    Dim oRet2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If oRet2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                        Return oRet2
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Test si le document est en mode edition
            oRet = My.Component.PreTest.IsInEditMode(Resources)

            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Cette condition permet de fermer le classeur de travail : false si c'est un nouveau classeur
            Const cFILE_NUMBER As Integer = 1
            ' The result of CloseWorkingFile is ignored, so the method goes on to CloseOtherFiles
            ' even if the working file stayed open.
            My.Component.TestComplete.CloseWorkingFile(Resources, cFILE_NUMBER)

            'Execute des traitements (save classeur normal, ...) avant la supression du fichier jalralor

            oRet = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

            'Restauration de l'environnement de l'utilisateur    
            My.Component.TestComplete.RestoreParamUser(Resources, Paths.SourceFilePath, pioUserParameters)

            'Verifie que les fichiers Jalralor sont bien fermes 
            oRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' This second folder check runs after the settings are restored, so a non-Ok return
            ' here leaves the restored settings in place.
            If oRet.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

                Return oRet
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = 2005316
            Trace.TraceError("Error : " & oEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

            Throw oEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, cstrMethodName)

        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
